/*
 * Abstract base for event actions whose subclasses implement Run. All instances share one static
 * Controller and its HS interface, and EventName asks HS for the name of EventRef each time it is
 * read.
 */
using HomeSeer.PluginSdk;
using HSPI_ZWavePlus.ZWave;

using System.Threading.Tasks;

namespace HSPI_ZWavePlus.Events
{
    abstract class EventActionBase
    {
        protected static Controller _controller = Controller.GetInstance();
        protected static IHsController _hs = _controller.HS;

        public int ActionId { get; set; }
        public int EventRef { get; set; }

        public string EventName {
            get { return _hs.GetEventNameByRef(EventRef); }
        }
        public EEventActionType ActionType { get; set; }
        public string HomeId { get; set; }
        public int DevOrFeatRef { get; set; }

        public abstract Task<bool> Run();
    }
}

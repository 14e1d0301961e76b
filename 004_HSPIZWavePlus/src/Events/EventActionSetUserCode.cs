/*
 * Stores a user code and optional alias in slot UserId on the device that the event names. Only
 * device refs are accepted.
 */
using System.Threading.Tasks;

namespace HSPI_ZWavePlus.Events
{
    class EventActionSetUserCode : EventActionBase
    {
        public string UserCode { get; set; }
        public int UserId { get; set; }
        public string Alias { get; set; }

        public override async Task<bool> Run()
        {
            if (_hs.IsRefDevice(DevOrFeatRef))
            {
                var dev = _controller.GetDeviceMappingByDeviceRef(DevOrFeatRef);
                if (dev != null)
                {
                    // An empty alias is passed as null rather than as an empty string.
                    return await dev.SetUserCode(UserId, UserCode, string.IsNullOrEmpty(Alias) ? null : Alias);
                }

                Logger.LogError($"Event Action Error: Event {EventName} cannot Set User Code because the device specified ({DevOrFeatRef}) was not found.");
            }
            else
            {
                Logger.LogError($"Event Action Error: Event {EventName} cannot Set User Code because the ref specified ({DevOrFeatRef}) is not a device ref.");
            }
            return false;
        }
    }
}

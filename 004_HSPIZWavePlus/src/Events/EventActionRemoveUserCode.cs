/*
 * Clears the user code in slot UserId on the device that the event names. Feature refs and unknown
 * devices are logged and make the action return false.
 */
using System.Threading.Tasks;

namespace HSPI_ZWavePlus.Events
{
    class EventActionRemoveUserCode : EventActionBase
    {
        public int UserId { get; set; }

        public override async Task<bool> Run()
        {
            if (_hs.IsRefDevice(DevOrFeatRef))
            {
                var dev = _controller.GetDeviceMappingByDeviceRef(DevOrFeatRef);
                if (dev != null)
                {
                    return await dev.ClearUserCode(UserId);
                }

                Logger.LogError($"Event Action Error: Event {EventName} cannot Remove User Code because the device specified ({DevOrFeatRef}) was not found.");
            }
            else
            {
                Logger.LogError($"Event Action Error: Event {EventName} cannot Remove User Code because the ref specified ({DevOrFeatRef}) is not a device ref.");
            }
            return false;
        }
    }
}

/*
 * Writes one raw configuration parameter to the device that the event names. If Size is not 1, 2
 * or 4, a byte size is chosen from Value. After a successful write the parameter is polled back.
 */
using System.Threading.Tasks;
using ZWaveJS.NET.Enums;

namespace HSPI_ZWavePlus.Events
{
    class EventActionSetConfiguration : EventActionBase
    {
        public int Parameter { get; set; }
        public int Value { get; set; }
        public int Size { get; set; }

        public override async Task<bool> Run()
        {
            if (_hs.IsRefDevice(DevOrFeatRef))
            {
                var device = _controller.GetDeviceMappingByDeviceRef(DevOrFeatRef);
                if (device != null)
                {
                    switch (Size)
                    {
                        case 1:
                        case 2:
                        case 4:
                            break;
                        default:
                            // Each range covers both signed and unsigned values of that width.
                            // Value 200 gives size 1, -200 gives 2, and 70000 gives 4. The chosen
                            // Size is stored back on the property.
                            if ((Value >= sbyte.MinValue) && (Value <= byte.MaxValue))
                            {
                                Size = 1;
                            }
                            else if ((Value >= short.MinValue) && (Value <= ushort.MaxValue))
                            {
                                Size = 2;
                            }
                            else
                            {
                                Size = 4;
                            }
                            break;
                    }

                    // Only negative values are sent as signed, so 200 in one byte goes out as
                    // unsigned.
                    var result = await device.SetRawConfigParameterValue(Parameter, Value, Size, Value < 0 ? ConfigValueFormat.SignedInteger : ConfigValueFormat.UnsignedInteger);
                    if (result)
                    {
                        // Ask for the value so we don't have to wait for node to notify us
                        await device.PollConfigParameterValue(Parameter);
                    }
                    return result;
                }

                Logger.LogError($"Event Action Error: Event {EventName} cannot Set Configuration Parameter because the device specified to set the config value to ({DevOrFeatRef}) was not found.");
            }
            else
            {
                Logger.LogError($"Event Action Error: Event {EventName} cannot Set Configuration Parameter because the ref specified ({DevOrFeatRef}) is not a device ref.");
            }
            return false;
        }
    }
}

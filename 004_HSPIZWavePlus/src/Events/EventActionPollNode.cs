/*
 * Polls a whole device or a single feature, depending on which kind of HomeSeer ref the event
 * names. Returns false, after logging, when the target cannot be resolved.
 */
using System;
using System.Threading.Tasks;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.Util;

namespace HSPI_ZWavePlus.Events
{
	class EventActionPollNode : EventActionBase
	{
		public override async Task<bool> Run()
		{
			if (_hs.IsRefDevice(DevOrFeatRef))
			{
				var dev = _controller.GetDeviceMappingByDeviceRef(DevOrFeatRef);
				if (dev != null)
				{
					return await dev.PollDevice();
				}

				Logger.LogError($"Event Action Error: Event {EventName} cannot POLL NODE because the device specified to be polled ({DevOrFeatRef}) was not found.");
			}
			else
			{
				// Any ref that is not a device is treated as a feature. It is polled through its
				// parent mapping, and a parent ref of 0 or less means none was found.
				var parentRef = Utils.GetParentRef(DevOrFeatRef);
				if (parentRef > 0)
				{
					var dev = _controller.GetDeviceMappingByDeviceRef(parentRef);
					if (dev != null)
					{
						return await dev.PollFeature(DevOrFeatRef);
					}

					Logger.LogError($"Event Action Error: Event {EventName} cannot POLL NODE because the parent device {parentRef} for feature {DevOrFeatRef} was not found.");
				}
				else
				{
					Logger.LogError($"Event Action Error: Event {EventName} cannot POLL NODE because no parent device was found for the feature specified to be polled ({DevOrFeatRef}).");
				}
			}
			return false;
		}
	}
}

using System;
using System.Threading.Tasks;
using HSPI_ZWavePlus.ZWave;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.Util {
    /// <summary>
    /// Adds a timeout to a driver command task and wraps whatever comes back in a ZWaveJsCmdResult,
    /// so callers get a failed result instead of waiting without end.
    /// </summary>
    internal static class TaskUtils {
	    public static async Task<ZWaveJsCmdResult> WaitCmdAsync(this Task<CMDResult> task, TimeSpan timeout) {
		    // TimeSpan.Zero disables the limit and awaits the command however long it takes.
		    if (timeout == TimeSpan.Zero) {
			    return new ZWaveJsCmdResult(await task);
		    }

		    bool didCompleteBeforeTimeout = await Task.WhenAny(task, Task.Delay(timeout)) == task;
		    
		    if (didCompleteBeforeTimeout) {
			    return new ZWaveJsCmdResult(task.Result);
		    } else {
			    string errorCode = "HS.ZWP.ERR.001";
			    string msg = $"Timeout occured. No response received from the driver after {timeout.TotalSeconds} seconds. If the device is asleep, it needs to be woken up for the command to be processed.";
			    return new ZWaveJsCmdResult(errorCode, msg, false);
		    }
	    }
    }
}

/*
 * Checks two rules. Notification types are looked up by id or by name, and an id with no entry
 * gives null. Waiting on a command that never completes ends in an unsuccessful result that
 * carries an error code.
 */
using System;
using System.Threading.Tasks;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using Xunit;

namespace HSPI_ZWavePlus.Tests
{
    /// <summary>The rules the mappings rest on, grouped.</summary>
    public class MappingRuleTests
    {
        [Fact]
        public void Notification_types_come_from_the_resource()
        {
            Assert.Equal("Access Control", NotificationTypes.Get(6).Name);
            Assert.Equal(1, NotificationTypes.GetIdFromName("Smoke Alarm"));
            Assert.Equal("Door state", NotificationTypes.GetVariableNameFromEventId("Access Control", 0x16));
            Assert.Null(NotificationTypes.Get(0x7e));
        }

        [Fact]
        public void A_command_without_an_answer_times_out_with_an_error_code()
        {
            // Nothing ever completes this source, so WaitCmdAsync can only return through its 50
            // ms timeout.
            var never = new TaskCompletionSource<ZWaveJS.NET.CMDResult>().Task;
            var res = never.WaitCmdAsync(TimeSpan.FromMilliseconds(50)).GetAwaiter().GetResult();
            Assert.False(res.Success);
            Assert.Equal("HS.ZWP.ERR.001", res.ErrorCode);
        }
    }
}

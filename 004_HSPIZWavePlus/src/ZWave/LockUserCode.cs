/*
 * Holds one lock user code slot: its Id, code text, alias and status.
 */
namespace HSPI_ZWavePlus.ZWave {
    internal class LockUserCode {

        public int Id { get; set; }
        public string Code { get; set; }
        public string Alias { get; set; }

        public EUserCodeStatus Status { get; set; }

        public LockUserCode(int id) {
            Id = id;
            // A new slot starts as Unknown (-1) with an empty, not null, code.
            Status = EUserCodeStatus.Unknown;
            Code = "";
        }

        public enum EUserCodeStatus {
            Unknown = -1,
            Available = 0,
            Enabled = 1,
            Disabled = 2
        }

    }
}

using ZWaveJS.NET;

namespace HSPI_ZWavePlus.ZWave {
    /// <summary>
    /// Groups one association group on a source with all of its destinations; the array is kept as
    /// passed, not copied.
    /// </summary>
    internal class ZWaveAssociation {

        /// <summary>
        /// The source of the association
        /// </summary>
        public AssociationAddress Source { get; internal set; }

        /// <summary>
        /// The ID of the group
        /// </summary>
        public int GroupId { get; internal set; }

        /// <summary>
        /// The definition of the group
        /// </summary>
        public AssociationGroup Group { get; internal set; }

        /// <summary>
        /// The destinations of the association
        /// </summary>
        public AssociationAddress[] Destinations { get; internal set; }

        public ZWaveAssociation(AssociationAddress source, int groupId, AssociationGroup group,
            AssociationAddress[] destinations) {
            Source = source;
            GroupId = groupId;
            Group = group;
            Destinations = destinations;
        }
    }
}

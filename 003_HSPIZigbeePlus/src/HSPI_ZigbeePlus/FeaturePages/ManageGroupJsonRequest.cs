using HomeSeer.PluginSdk.Features;
using System.Collections.Generic;

namespace HSPI_ZigbeePlus.FeaturePages
{
      /// <summary>
      /// Wraps a page request that must carry group-id. The constructor throws KeyNotFoundException
      /// when it is absent, so GroupId can be read without checking.
      /// </summary>
      public class ManageGroupJsonRequest : JsonRequest
    {
        /// <summary>
        /// Key for Group ID field
        /// </summary>
        protected const string GroupIdKey = "group-id";

        /// <summary>
        /// Group ID to be managed
        /// </summary>
        public string GroupId
        {
            get => Get(GroupIdKey);
            private set => Put(GroupIdKey, value);
        }

        public ManageGroupJsonRequest(JsonRequest request) : base(request)
        {
            if (!request.Contains(GroupIdKey)) { throw new KeyNotFoundException($"{GroupIdKey} key not found in data"); }
        }
    }
}

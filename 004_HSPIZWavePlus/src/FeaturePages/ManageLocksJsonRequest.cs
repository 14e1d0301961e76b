using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using System;
using System.Collections.Generic;
using System.Linq;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Wrapper class for any JSON request from the Manage Locks Device FeaturePage.
    /// </summary>
    public class ManageLocksJsonRequest : JsonRequest
    {
        #region Protected Constant Data Members
        /// <summary>
        /// The key used to identify the Home ID value in the Json request
        /// </summary>
        protected const string HomeIdKey = "home-id";

        /// <summary>
        /// The key used to identify the Node ID value in the Json request
        /// </summary>
        protected const string NodeIdKey = "node-id";

        /// <summary>
        /// The key used to identify the Code ID value in the Json request
        /// </summary>
        protected const string CodeIdKey = "code-id";

        /// <summary>
        /// The key used to identify the Code Value value in the Json request
        /// </summary>
        protected const string CodeValueKey = "code-value";

        /// <summary>
        /// The key used to identify the Alias value in the Json request
        /// </summary>
        protected const string AliasKey = "alias";
        #endregion

        #region Public Properties

        /// <summary>
        /// The ID of the Z-Wave Controller used for the target device.
        /// </summary>
        public string HomeId
        {
            get => Get(HomeIdKey);
            private set => Put(HomeIdKey, value);
        }

        /// <summary>
        /// The Node ID of the target device.
        /// </summary>
        public string NodeId
        {
            get => Get(NodeIdKey);
            private set => Put(NodeIdKey, value);
        }

        /// <summary>
        /// The Code ID of the code targeted by the request.
        /// </summary>
        public string CodeId
        {
            // Optional key: a request without a code ID reads as an empty string, not a
            // missing-key error.
            get => Contains(CodeIdKey)
                ? Get(CodeIdKey)
                : "";
            private set => Put(CodeIdKey, value);
        }

        /// <summary>
        /// The Code Value of the code targeted by the request.
        /// </summary>
        public string CodeValue
        {
            // Optional key: create, update and delete requests may omit the value, which then
            // reads as an empty string.
            get => Contains(CodeValueKey)
                ? Get(CodeValueKey)
                : "";
            private set => Put(CodeValueKey, value);
        }

        /// <summary>
        /// The Alias of the code targeted by the request.
        /// </summary>
        public string Alias
        {
            // Optional key: an absent alias reads as an empty string, so callers never see a
            // missing-key error here.
            get => Contains(AliasKey)
                ? Get(AliasKey)
                : "";
            private set => Put(AliasKey, value);
        }

        #endregion

        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public ManageLocksJsonRequest(JsonRequest request) : base(request)
        {
            // Home ID and node ID are required for every action on this page, so construction
            // fails early and each handler's catch reports the message to the page.
            if (!Contains(HomeIdKey))
                throw new KeyNotFoundException($"{HomeIdKey} key not found in data");

            if (!Contains(NodeIdKey))
                throw new KeyNotFoundException($"{NodeIdKey} key not found in data");
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Returns the integer version of the NodeId property.
        /// </summary>
        /// <returns>Integer version of the NodeId property</returns>
        public int GetNodeId()
        {
            // Throws FormatException for non-numeric text such as "abc" and OverflowException
            // beyond the Int32 range; both reach the handler's catch.
            return Convert.ToInt32(NodeId);
        }

        /// <summary>
        /// Returns the integer version of the CodeId property.
        /// </summary>
        public int GetCodeId()
        {
            // When no code ID was sent, CodeId is "" and Convert.ToInt32 throws FormatException,
            // so create, update and delete need the key.
            return Convert.ToInt32(CodeId);
        }
        #endregion
    }
}

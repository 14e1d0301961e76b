/*
 * Reads four security class choices and a client-side authentication flag from a page request and
 * turns them into a ZWaveJS.NET InclusionGrant. The constructor requires all five keys and throws
 * KeyNotFoundException on the first missing one, in declaration order. GetInclusionGrant parses
 * each value with Convert.ToBoolean and adds the matching SecurityClass for every true flag.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class GrantSecurityClassesJsonRequest : JsonRequest
    {
        //Keys
        protected const string S2AccessControlKey = "s2ac";
        protected const string S2AuthenticatedKey = "s2au";
        protected const string S2UnauthenticatedKey = "s2un";
        protected const string S0LegacyKey = "s0";
        protected const string ClientSideAuthKey = "cs-auth";

        //Properties
        public string S2AccessControl
        {
            get => Get(S2AccessControlKey);
            private set => Put(S2AccessControlKey, value);
        }
        public string S2Authenticated
        {
            get => Get(S2AuthenticatedKey);
            private set => Put(S2AuthenticatedKey, value);
        }
        public string S2Unauthenticated
        {
            get => Get(S2UnauthenticatedKey);
            private set => Put(S2UnauthenticatedKey, value);
        }
        public string S0Legacy
        {
            get => Get(S0LegacyKey);
            private set => Put(S0LegacyKey, value);
        }
        public string ClientSideAuth
        {
            get => Get(ClientSideAuthKey);
            private set => Put(ClientSideAuthKey, value);
        }

        public GrantSecurityClassesJsonRequest(JsonRequest request) : base(request)
        {
            if (!request.Contains(S2AccessControlKey)) { throw new KeyNotFoundException($"{S2AccessControlKey} key not found in data"); }
            if (!request.Contains(S2AuthenticatedKey)) { throw new KeyNotFoundException($"{S2AuthenticatedKey} key not found in data"); }
            if (!request.Contains(S2UnauthenticatedKey)) { throw new KeyNotFoundException($"{S2UnauthenticatedKey} key not found in data"); }
            if (!request.Contains(S0LegacyKey)) { throw new KeyNotFoundException($"{S0LegacyKey} key not found in data"); }
            if (!request.Contains(ClientSideAuthKey)) { throw new KeyNotFoundException($"{ClientSideAuthKey} key not found in data"); }
        }

        /// <summary>
        /// Classes are added in a fixed order: S2 access control, S2 authenticated, S2
        /// unauthenticated, then S0 legacy. For example, s2au 'true', s0 'True' and the others
        /// 'false' gives [S2_Authenticated, S0_Legacy]. Convert.ToBoolean accepts true or false in
        /// any letter case, treats a null string as false, and throws FormatException on other text
        /// such as '1' or 'on'.
        /// </summary>
        public InclusionGrant GetInclusionGrant()
        {
            var securityClasses = new List<ZWaveJS.NET.Enums.SecurityClass>();
            if (System.Convert.ToBoolean(S2AccessControl)) { securityClasses.Add(ZWaveJS.NET.Enums.SecurityClass.S2_AccessControl); }
            if (System.Convert.ToBoolean(S2Authenticated)) { securityClasses.Add(ZWaveJS.NET.Enums.SecurityClass.S2_Authenticated); }
            if (System.Convert.ToBoolean(S2Unauthenticated)) { securityClasses.Add(ZWaveJS.NET.Enums.SecurityClass.S2_Unauthenticated); }
            if (System.Convert.ToBoolean(S0Legacy)) { securityClasses.Add(ZWaveJS.NET.Enums.SecurityClass.S0_Legacy); }

            // When no flag is true the grant carries an empty array rather than null.
            return new InclusionGrant() { securityClasses = securityClasses.ToArray(), clientSideAuth = System.Convert.ToBoolean(ClientSideAuth) };
        }
    }
}

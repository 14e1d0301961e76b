/*
 * Wraps a page JsonRequest whose one required field is file-name and exposes it as FileName.
 * Construction copies the given request and throws KeyNotFoundException naming file-name when that
 * key is missing.
 */
using HSPI_ZWavePlus.ZWave;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using System.Collections.Generic;
using System.Web;
namespace HSPI_ZWavePlus.FeaturePages
{
    public class StartBackupRestoreJsonRequest : JsonRequest
    {
        protected const string FileNameKey = "file-name";

        public string FileName
        {
            get { return base.Get(FileNameKey);  }
            private set { base.Put(FileNameKey, value); }
        }

        public StartBackupRestoreJsonRequest(JsonRequest request) : base(request)
        {
            if ( !Contains(FileNameKey) )
            {
                throw new System.Collections.Generic.KeyNotFoundException(FileNameKey + " key not found in data");
            }
        }
    }
}

/*
 * Wraps the settings page's logging request as typed getters that parse each raw string only when
 * called. Only the console log level is required at construction.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Logging;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Typed view of the settings page's logging request. Levels are ELogType names, as the page's
    /// selects list them.
    /// </summary>
    public class SaveLoggingSettingsJsonRequest : JsonRequest
    {
        protected const string LogLevelKey = "log-level";
        protected const string FileLogLevelKey = "file-log-level";
        protected const string LogToFileEnabledKey = "log-to-file";
        protected const string MaxArchiveFilesKey = "max-archive-files";
        protected const string MaxFileSizeKey = "max-file-size";

        public SaveLoggingSettingsJsonRequest(JsonRequest request) : base(request)
        {
            // Only the console level is checked here; the other keys are read and parsed only when
            // their getter runs.
            if (!Contains(LogLevelKey))
            {
                throw new KeyNotFoundException(LogLevelKey + " key not found in data");
            }
        }

        /// <summary>
        /// Enum.Parse is case-sensitive and throws on a name that is not an ELogType member, e.g.
        /// "info" instead of "Info".
        /// </summary>
        public ELogType GetLogLevel() => (ELogType)Enum.Parse(typeof(ELogType), Get(LogLevelKey));

        public ELogType GetFileLogLevel() => (ELogType)Enum.Parse(typeof(ELogType), Get(FileLogLevelKey));

        /// <summary>
        /// Convert.ToBoolean accepts "True" or "false" in any case. Convert.ToInt32 below gives 0
        /// for a null string and throws on text like "ten".
        /// </summary>
        public bool LogToFileEnabled() => Convert.ToBoolean(Get(LogToFileEnabledKey));

        public int GetMaxArchiveFiles() => Convert.ToInt32(Get(MaxArchiveFilesKey));

        public int GetMaxFileSize() => Convert.ToInt32(Get(MaxFileSizeKey));
    }
}

using NLog;
using NLog.Config;
using NLog.Targets;

namespace HSPI_ZigbeePlus
{
    /// <summary>
    /// The plugin's log, written through NLog to Logs/ZigbeePlus.log. An NLog.config beside the
    /// plugin replaces the default set up by Init.
    /// </summary>
    internal static class Logger
    {
        private static NLog.Logger _logger = LogManager.GetLogger(Controller.PLUGIN_ID);

        public static void Init()
        {
            if (LogManager.Configuration == null)
            {
                var config = new LoggingConfiguration();
                var file = new FileTarget("file")
                {
                    FileName = "Logs/" + Controller.PLUGIN_ID + ".log",
                    Layout = "${longdate} ${level:uppercase=true} ${message}"
                };
                config.AddRule(LogLevel.Debug, LogLevel.Fatal, file);
                LogManager.Configuration = config;
            }
            _logger = LogManager.GetLogger(Controller.PLUGIN_ID);
        }

        public static void Shut()
        {
            LogManager.Shutdown();
        }

        public static void LogTrace(string message) => _logger.Trace(message);
        public static void LogDebug(string message) => _logger.Debug(message);
        public static void LogInfo(string message) => _logger.Info(message);
        public static void LogInfo(string format, params object[] args) => _logger.Info(string.Format(format, args));
        public static void LogWarning(string message) => _logger.Warn(message);
        public static void LogError(string message) => _logger.Error(message);
    }
}

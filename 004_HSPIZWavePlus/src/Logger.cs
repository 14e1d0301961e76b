/*
 * Holds the plugin's logging settings in static fields, saves each change to the general section
 * of the plugin INI and rebuilds the whole NLog configuration on every change. Init must run once
 * HS is available: it loads stored values over the defaults, marks the class initialized so
 * setters start writing to the INI, and builds the first configuration. Before Init, setters
 * change only the in-memory value and the targets. The Log methods write through whichever NLog
 * logger Configure fetched last.
 */
using System;
using HomeSeer.PluginSdk.Logging;
using NLog;
using NLog.Config;
using NLog.Targets;

namespace HSPI_ZWavePlus
{
  /// <summary>
  /// The plugin's log through NLog: lines at LogLevel or above go to the console, and with
  /// LogToFileEnabled lines at FileLogLevel or above go to Logs/ZWavePlus.log, rolled over at
  /// MaxFileSizeInMB and kept for MaxArchiveFiles files. The settings are kept in the plugin INI.
  /// </summary>
  internal static class Logger
  {
    private const string INI_KEY_LOG_LEVEL = "log_level";
    private const string INI_KEY_FILE_LOG_LEVEL = "file_log_level";
    private const string INI_KEY_LOG_TO_FILE = "log_to_file";
    private const string INI_KEY_MAX_FILE_SIZE = "max_file_size_mb";
    private const string INI_KEY_MAX_ARCHIVE_FILES = "max_archive_files";

    /// <summary>
    /// Fetched again by Configure after each new configuration is assigned.
    /// </summary>
    private static NLog.Logger _logger = LogManager.GetLogger(Controller.PLUGIN_ID);
    private static bool _initialized;
    /// <summary>
    /// These defaults apply until Init runs and are also passed as the INI defaults, so a missing
    /// key keeps them.
    /// </summary>
    private static ELogType _logLevel = ELogType.Info;
    private static ELogType _fileLogLevel = ELogType.Info;
    private static bool _logToFile = true;
    private static int _maxFileSizeInMB = 10;
    private static int _maxArchiveFiles = 5;

    public static ELogType LogLevel
    {
      get => _logLevel;
      // Each setter stores the value first, then Save persists it and rebuilds the targets, so the
      // new value takes effect at once.
      set { _logLevel = value; Save(INI_KEY_LOG_LEVEL, value.ToString()); }
    }

    public static ELogType FileLogLevel
    {
      get => _fileLogLevel;
      set { _fileLogLevel = value; Save(INI_KEY_FILE_LOG_LEVEL, value.ToString()); }
    }

    public static bool LogToFileEnabled
    {
      get => _logToFile;
      set { _logToFile = value; Save(INI_KEY_LOG_TO_FILE, value.ToString()); }
    }

    public static int MaxFileSizeInMB
    {
      get => _maxFileSizeInMB;
      set { _maxFileSizeInMB = value; Save(INI_KEY_MAX_FILE_SIZE, value.ToString()); }
    }

    public static int MaxArchiveFiles
    {
      get => _maxArchiveFiles;
      set { _maxArchiveFiles = value; Save(INI_KEY_MAX_ARCHIVE_FILES, value.ToString()); }
    }

    /// <summary>
    /// Reads the settings from the plugin INI (HS must be set) and sets up the targets.
    /// </summary>
    public static void Init()
    {
      var hs = Controller.GetInstance().HS;
      if (hs != null)
      {
        string Get(string key, string def) => hs.GetINISetting(Controller.INI_SECTION_GENERAL, key, def, Controller.GetInstance().IniFile);
        // A stored value that does not parse sets the field to its type's zero value (false, 0 or
        // the enum's zero member), not to the default. A stored max_file_size_mb of 0 is later
        // lifted to 1 MB by Configure.
        Enum.TryParse(Get(INI_KEY_LOG_LEVEL, _logLevel.ToString()), out _logLevel);
        Enum.TryParse(Get(INI_KEY_FILE_LOG_LEVEL, _fileLogLevel.ToString()), out _fileLogLevel);
        bool.TryParse(Get(INI_KEY_LOG_TO_FILE, _logToFile.ToString()), out _logToFile);
        int.TryParse(Get(INI_KEY_MAX_FILE_SIZE, _maxFileSizeInMB.ToString()), out _maxFileSizeInMB);
        int.TryParse(Get(INI_KEY_MAX_ARCHIVE_FILES, _maxArchiveFiles.ToString()), out _maxArchiveFiles);
      }
      // Set before Configure runs; the values just read go through no setter, so nothing is
      // written back to the INI here.
      _initialized = true;
      Configure();
    }

    public static void Shut()
    {
      LogManager.Shutdown();
    }

    /// <summary>
    /// Writes reach the INI only after Init and while HS is set, but the rebuild runs either way.
    /// </summary>
    private static void Save(string key, string value)
    {
      var hs = Controller.GetInstance().HS;
      if (_initialized && hs != null)
      {
        hs.SaveINISetting(Controller.INI_SECTION_GENERAL, key, value, Controller.GetInstance().IniFile);
      }
      Configure();
    }

    private static void Configure()
    {
      // A fresh configuration replaces the old one, so a target left out here stops receiving
      // lines, e.g. the file when LogToFileEnabled is false.
      var config = new LoggingConfiguration();
      var console = new ConsoleTarget("console") { Layout = "${longdate} ${level:uppercase=true} ${message}" };
      // Each rule passes levels from the chosen minimum up to Fatal, so Warning sends Warn, Error
      // and Fatal to the console.
      config.AddRule(ToNLog(_logLevel), NLog.LogLevel.Fatal, console);
      if (_logToFile)
      {
        // ArchiveAboveSize is in bytes: the default 10 MB gives 10 * 1024 * 1024 = 10485760. A
        // size of 0 or less becomes 1 MB.
        var file = new FileTarget("file")
        {
          FileName = "Logs/" + Controller.PLUGIN_ID + ".log",
          Layout = "${longdate} ${level:uppercase=true} ${message}",
          ArchiveAboveSize = Math.Max(1, _maxFileSizeInMB) * 1024L * 1024L,
          MaxArchiveFiles = _maxArchiveFiles,
        };
        config.AddRule(ToNLog(_fileLogLevel), NLog.LogLevel.Fatal, file);
      }
      LogManager.Configuration = config;
      _logger = LogManager.GetLogger(Controller.PLUGIN_ID);
    }

    private static NLog.LogLevel ToNLog(ELogType level)
    {
      // Matches on the enum name, so only these six names map to an NLog level; any other ELogType
      // value maps to Off.
      switch (level.ToString())
      {
        case "Trace": return NLog.LogLevel.Trace;
        case "Debug": return NLog.LogLevel.Debug;
        case "Info": return NLog.LogLevel.Info;
        case "Warning": return NLog.LogLevel.Warn;
        case "Error": return NLog.LogLevel.Error;
        case "Fatal": return NLog.LogLevel.Fatal;
        default: return NLog.LogLevel.Off;
      }
    }

    public static void Log(string line, ELogType level)
    {
      _logger.Log(ToNLog(level), line);
    }

    public static void LogTrace(string message) => _logger.Trace(message);
    /// <summary>
    /// The format overloads call string.Format before handing the text to NLog.
    /// </summary>
    public static void LogTrace(string format, params object[] args) => _logger.Trace(string.Format(format, args));
    public static void LogDebug(string message) => _logger.Debug(message);
    public static void LogInfo(string message) => _logger.Info(message);
    public static void LogInfo(string format, params object[] args) => _logger.Info(string.Format(format, args));
    public static void LogWarning(string message) => _logger.Warn(message);
    public static void LogError(string message) => _logger.Error(message);
  }
}

// Stand-in for the plugin SDK: the host's interface, as the server implements it (its Implements clauses) and the plugins call it.
using System;
using System.Collections.Generic;

namespace HomeSeer.PluginSdk
{
    /// <summary>What a plugin may ask of the host; the host serves it to plugins over HSCF.</summary>
    public interface IHsController : IHsController_MEDIAFilename, IHsController_MEDIAVolume
    {
        /// <summary>Makes the calling plugin known to the host, which then calls it back through IPlugin.</summary>
        bool RegisterPlugin(string pluginId, string pluginName);
        void RegisterFeaturePage(string pluginId, string pageFilename, string linkText);
        void UnregisterFeaturePage(string pluginId, string pageFilename);
        void RegisterDeviceIncPage(string pluginId, string pageFilename, string linkText);
        void UnregisterDeviceIncPage(string pluginId);
        Dictionary<string, string> GetIniSection(string section, string fileName);
        Devices.HsDevice GetDeviceWithFeaturesByRef(int devRef);
        void LegacyPluginPropertySet(string plugname, string pluginstance, string prop, object value);
        void SaveINISetting(string section, string key, string Value, string FileName);
        bool TriggerEventByRef(int evRef);
        string Version();
        List<int> GetAllFeatureRefs();
        List<int> GetRefsByInterface(string interfaceName, bool deviceOnly = false);
        Dictionary<int, object> GetPropertyByInterface(string interfaceName, Devices.EProperty devProp, bool deviceOnly = false);
        string GetNameByRef(int devRef);
        bool IsFeatureValueValid(int devRef);
        object GetPropertyByRef(int devOrFeatRef, Devices.EProperty prop);
        bool IsFlagOnRef(int devOrFeatRef, Devices.EMiscFlag miscFlag);
        bool IsRefDevice(int devRef);
        Devices.HsFeature GetFeatureByRef(int featRef);
        Devices.HsFeature GetFeatureByCode(string featCode);
        Devices.HsFeature GetFeatureByAddress(string featAddress);
        Devices.HsDevice UpdateDeviceByRef(int devRef, Dictionary<Devices.EProperty, object> changes);
        Devices.HsFeature UpdateFeatureByRef(int featRef, Dictionary<Devices.EProperty, object> changes);
        void UpdatePropertyByRef(int devOrFeatRef, Devices.EProperty prop, object value);
        bool UpdateFeatureValueByRef(int devRef, double value);
        bool UpdateFeatureValueStringByRef(int devRef, string value);
        bool SendControlForFeatureByValue(int devOrFeatRef, double value);
        bool SendControlForFeatureByString(int devOrFeatRef, double controlValue, string controlString);
        bool DeleteDevice(int devRef);
        bool DeleteFeature(int featRef);
        Devices.Controls.StatusControl GetStatusControlForValue(int devRef, double value);
        Devices.Controls.StatusControl GetStatusControlForLabel(int devRef, string label);
        List<Devices.Controls.StatusControl> GetStatusControlsForRange(int devRef, double min, double max);
        int GetStatusControlCountByRef(int devRef);
        List<Devices.Controls.StatusControl> GetStatusControlsByRef(int devRef);
        Devices.Controls.StatusControlCollection GetStatusControlCollectionByRef(int devRef);
        void AddStatusControlToFeature(int devRef, Devices.Controls.StatusControl statusControl);
        bool DeleteStatusControlByValue(int devRef, double value);
        void ClearStatusControlsByRef(int devRef);
        Devices.StatusGraphic GetStatusGraphicForValue(int devRef, double value);
        List<Devices.StatusGraphic> GetStatusGraphicsForRange(int devRef, double min, double max);
        int GetStatusGraphicCountByRef(int devRef);
        List<Devices.StatusGraphic> GetStatusGraphicsByRef(int devRef);
        void AddStatusGraphicToFeature(int devRef, Devices.StatusGraphic statusGraphic);
        bool DeleteStatusGraphicByValue(int devRef, double value);
        void ClearStatusGraphicsByRef(int devRef);
        bool Energy_AddData(int dvRef, Energy.EnergyData Data);
        bool Energy_AddDataArray(int dvRef, Energy.EnergyData[] colData);
        bool Energy_SetEnergyDevice(int dvRef, Constants.enumEnergyDevice DeviceType);
        List<Energy.EnergyData> Energy_GetArchiveData(int dvRef, DateTime dteStart, DateTime dteEnd);
        List<Energy.EnergyData> Energy_GetArchiveDatas(string dvRefs, DateTime dteStart, DateTime dteEnd);
        Energy.EnergyCalcData Energy_GetCalcByName(int dvRef, string Name);
        Energy.EnergyCalcData Energy_GetCalcByIndex(int dvRef, int Index);
        Energy.EnergyGraphData Energy_GetGraphData(int ID);
        int Energy_SaveGraphData(Energy.EnergyGraphData Data);
        List<Energy.EnergyData> Energy_GetData(int dvRef, DateTime DteStart, DateTime DteEnd);
        Events.EventGroupData GetEventGroupById(int GroupRef);
        List<Events.EventGroupData> GetAllEventGroups();
        Events.EventData GetEventByRef(int eventRef);
        List<Events.EventData> GetAllEvents();
        List<Events.EventData> GetEventsByGroup(int GroupId);
        string AddDeviceActionToEvent(int evRef, Devices.Controls.ControlEvent CC);
        List<Events.TrigActInfo> GetActionsByInterface(string pluginId);
        string UpdatePlugAction(string plugName, int evRef, Events.TrigActInfo actInfo);
        string UpdatePlugTrigger(string PlugName, int evRef, Events.TrigActInfo actInfo);
        Events.TrigActInfo[] GetTriggersByInterface(string PIName);
        void TriggerFire(string Plug_Name, Events.TrigActInfo TrigInfo);
        Events.TrigActInfo[] TriggerMatches(string pluginName, int trigId, int subTrigId);
        Events.TrigActInfo[] GetTriggersByType(string pluginName, int trigId);
        void RegisterGenericEventCB(string GenericType, string pluginId);
        void UnRegisterGenericEventCB(string GenericType, string pluginId);
        void RaiseGenericEventCB(string GenericType, object[] Parms, string pluginId);
        void RegisterEventCB(Constants.HSEvent evType, string pluginId);
        void WriteLog(Logging.ELogType logType, string message, string pluginName, string color = "");
        void SpeakProxy(int speechDevice, string spokenText, bool wait, string host = "");
        bool SpeakToFile(string Text, string Voice, string FileName);
        string GetAppPath();
        bool DeleteImageFile(string targetFile);
        string ReplaceVariables(string strIn);
        void PlayWavFile(string FileName, string Host, bool Wait);
        void SetVolume(int level, string Host);
        int GetVolume(string Host);
        void ShutDown();
        void RestartSystem();
        void WindowsShutdownSystem();
        void WindowsRebootSystem();
        void WindowsLogoffSystem();
        object RunScript(string scr, bool Wait, bool SingleInstance);
        object RunScriptFunc(string scr, string func, object param, bool Wait, bool SingleInstance);
        bool IsScriptRunning(string scr);
        string DecryptString(string text, string password, string keyModifier = "");
        string CreateVar(string name);
        void DeleteVar(string name);
        object GetVar(string name);
        string SaveVar(string name, object obj);
        void SendEmail(string to, string @from, string cc, string bcc, string subject, string message, string attach);
        double APIVersion { get; }
        void ClearIniSection(string section, string FileName);
        void DeleteEventByRef(int evRef);
        int DeviceCount { get; }
        bool DoesRefExist(int dvRef);
        void DisableEventByRef(int evref);
        void EnableEventByRef(int evref);
        int EventCount { get; }
        bool EventEnabled(int evRef);
        bool EventExistsByRef(int evRef);
        string GetEventNameByRef(int evRef);
        bool IsEventLoggingEnabledByRef(int evRef);
        bool EventSetTimeTrigger(int evRef, DateTime DT);
        bool EventSetRecurringTrigger(int evRef, TimeSpan Frequency, bool Once_Per_Hour, bool Reference_To_Hour);
        DateTime GetEventTriggerTime(int evref);
        string GetEventVoiceCommand(int evref);
        int Energy_RemoveData(int dvRef, DateTime dteStart);
        string Energy_AddCalculator(int dvRef, string Name, TimeSpan Range, TimeSpan StartBack);
        string Energy_AddCalculatorEvenDay(int dvRef, string Name, TimeSpan Range, TimeSpan StartBack);
        int Energy_CalcCount(int dvRef);
        SortedList<int, string> Energy_GetGraphDataIDs();
        SortedList<int, string> Energy_GetEnergyRefs(bool GetParentRefs);
        System.Drawing.Image Energy_GetGraph(int id, string dvRefs, int width, int height, string format);
        int GetEventRefByName(string event_name);
        int GetEventRefByNameAndGroup(string event_name, string event_group);
        string GetINISetting(string section, string key, string default_val, string FileName = "");
        string GetUsers();
        bool IsLicensed();
        bool IsRegistered();
        bool MEDIAIsPlaying(string Host = "");
        void MEDIAMute(bool Mode, string Host = "");
        void MEDIAPause(string Host = "");
        void MEDIAPlay(string FileName = "", string Host = "");
        void MEDIAStop(string Host = "");
        void MEDIAUnPause(string Host = "");
        void MuteAudio(string Host = "");
        bool MuteSpeech { get; set; }
        void DeleteAfterTrigger_Set(int evRef);
        void DeleteAfterTrigger_Clear(int evRef);
        bool NoLog { get; set; }
        void PauseAudio(string Host = "");
        Constants.editions GetHSEdition();
        int CreateDevice(Devices.NewDeviceData deviceData);
        int CreateFeatureForDevice(Devices.NewFeatureData featureData);
        Devices.HsDevice GetDeviceByRef(int @ref);
        List<int> GetAllRefs();
        List<Devices.HsDevice> GetAllDevices(bool withFeatures);
        DateTime SolarNoon { get; }
        DateTime Sunrise { get; }
        DateTime Sunset { get; }
        void AddActionRunScript(int @ref, string script, string method, string parms);
    }

    /// <summary>Holds IHsController.MEDIAFilename: a property with a parameter (the speaker host), written in C# as an indexer of that name.</summary>
    public interface IHsController_MEDIAFilename
    {
        [System.Runtime.CompilerServices.IndexerName("MEDIAFilename")]
        string this[string Host = ""] { get; set; }
    }

    /// <summary>Holds IHsController.MEDIAVolume: a property with a parameter (the speaker host), written in C# as an indexer of that name.</summary>
    public interface IHsController_MEDIAVolume
    {
        [System.Runtime.CompilerServices.IndexerName("MEDIAVolume")]
        int this[string Host = ""] { get; set; }
    }
}

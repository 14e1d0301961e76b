// A host for the SDK tests: every member of IHsController, none served unless a test overrides it.
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk;
using HSCF.Communication.ScsServices.Service;

namespace HomeSeer.PluginSdk.Tests
{
    public abstract class HostBase : ScsService, IHsController
    {
        private static Exception No => new NotSupportedException();

        public virtual bool RegisterPlugin(string pluginId, string pluginName) => throw No;
        public virtual void RegisterFeaturePage(string pluginId, string pageFilename, string linkText) => throw No;
        public virtual void UnregisterFeaturePage(string pluginId, string pageFilename) => throw No;
        public virtual void RegisterDeviceIncPage(string pluginId, string pageFilename, string linkText) => throw No;
        public virtual void UnregisterDeviceIncPage(string pluginId) => throw No;
        public virtual Dictionary<string, string> GetIniSection(string section, string fileName) => throw No;
        public virtual Devices.HsDevice GetDeviceWithFeaturesByRef(int devRef) => throw No;
        public virtual void LegacyPluginPropertySet(string plugname, string pluginstance, string prop, object value) => throw No;
        public virtual void SaveINISetting(string section, string key, string Value, string FileName) => throw No;
        public virtual bool TriggerEventByRef(int evRef) => throw No;
        public virtual string Version() => throw No;
        public virtual List<int> GetAllFeatureRefs() => throw No;
        public virtual List<int> GetRefsByInterface(string interfaceName, bool deviceOnly = false) => throw No;
        public virtual Dictionary<int, object> GetPropertyByInterface(string interfaceName, Devices.EProperty devProp, bool deviceOnly = false) => throw No;
        public virtual string GetNameByRef(int devRef) => throw No;
        public virtual bool IsFeatureValueValid(int devRef) => throw No;
        public virtual object GetPropertyByRef(int devOrFeatRef, Devices.EProperty prop) => throw No;
        public virtual bool IsFlagOnRef(int devOrFeatRef, Devices.EMiscFlag miscFlag) => throw No;
        public virtual bool IsRefDevice(int devRef) => throw No;
        public virtual Devices.HsFeature GetFeatureByRef(int featRef) => throw No;
        public virtual Devices.HsFeature GetFeatureByCode(string featCode) => throw No;
        public virtual Devices.HsFeature GetFeatureByAddress(string featAddress) => throw No;
        public virtual Devices.HsDevice UpdateDeviceByRef(int devRef, Dictionary<Devices.EProperty, object> changes) => throw No;
        public virtual Devices.HsFeature UpdateFeatureByRef(int featRef, Dictionary<Devices.EProperty, object> changes) => throw No;
        public virtual void UpdatePropertyByRef(int devOrFeatRef, Devices.EProperty prop, object value) => throw No;
        public virtual bool UpdateFeatureValueByRef(int devRef, double value) => throw No;
        public virtual bool UpdateFeatureValueStringByRef(int devRef, string value) => throw No;
        public virtual bool SendControlForFeatureByValue(int devOrFeatRef, double value) => throw No;
        public virtual bool SendControlForFeatureByString(int devOrFeatRef, double controlValue, string controlString) => throw No;
        public virtual bool DeleteDevice(int devRef) => throw No;
        public virtual bool DeleteFeature(int featRef) => throw No;
        public virtual Devices.Controls.StatusControl GetStatusControlForValue(int devRef, double value) => throw No;
        public virtual Devices.Controls.StatusControl GetStatusControlForLabel(int devRef, string label) => throw No;
        public virtual List<Devices.Controls.StatusControl> GetStatusControlsForRange(int devRef, double min, double max) => throw No;
        public virtual int GetStatusControlCountByRef(int devRef) => throw No;
        public virtual List<Devices.Controls.StatusControl> GetStatusControlsByRef(int devRef) => throw No;
        public virtual Devices.Controls.StatusControlCollection GetStatusControlCollectionByRef(int devRef) => throw No;
        public virtual void AddStatusControlToFeature(int devRef, Devices.Controls.StatusControl statusControl) => throw No;
        public virtual bool DeleteStatusControlByValue(int devRef, double value) => throw No;
        public virtual void ClearStatusControlsByRef(int devRef) => throw No;
        public virtual Devices.StatusGraphic GetStatusGraphicForValue(int devRef, double value) => throw No;
        public virtual List<Devices.StatusGraphic> GetStatusGraphicsForRange(int devRef, double min, double max) => throw No;
        public virtual int GetStatusGraphicCountByRef(int devRef) => throw No;
        public virtual List<Devices.StatusGraphic> GetStatusGraphicsByRef(int devRef) => throw No;
        public virtual void AddStatusGraphicToFeature(int devRef, Devices.StatusGraphic statusGraphic) => throw No;
        public virtual bool DeleteStatusGraphicByValue(int devRef, double value) => throw No;
        public virtual void ClearStatusGraphicsByRef(int devRef) => throw No;
        public virtual bool Energy_AddData(int dvRef, Energy.EnergyData Data) => throw No;
        public virtual bool Energy_AddDataArray(int dvRef, Energy.EnergyData[] colData) => throw No;
        public virtual bool Energy_SetEnergyDevice(int dvRef, Constants.enumEnergyDevice DeviceType) => throw No;
        public virtual List<Energy.EnergyData> Energy_GetArchiveData(int dvRef, DateTime dteStart, DateTime dteEnd) => throw No;
        public virtual List<Energy.EnergyData> Energy_GetArchiveDatas(string dvRefs, DateTime dteStart, DateTime dteEnd) => throw No;
        public virtual Energy.EnergyCalcData Energy_GetCalcByName(int dvRef, string Name) => throw No;
        public virtual Energy.EnergyCalcData Energy_GetCalcByIndex(int dvRef, int Index) => throw No;
        public virtual Energy.EnergyGraphData Energy_GetGraphData(int ID) => throw No;
        public virtual int Energy_SaveGraphData(Energy.EnergyGraphData Data) => throw No;
        public virtual List<Energy.EnergyData> Energy_GetData(int dvRef, DateTime DteStart, DateTime DteEnd) => throw No;
        public virtual Events.EventGroupData GetEventGroupById(int GroupRef) => throw No;
        public virtual List<Events.EventGroupData> GetAllEventGroups() => throw No;
        public virtual Events.EventData GetEventByRef(int eventRef) => throw No;
        public virtual List<Events.EventData> GetAllEvents() => throw No;
        public virtual List<Events.EventData> GetEventsByGroup(int GroupId) => throw No;
        public virtual string AddDeviceActionToEvent(int evRef, Devices.Controls.ControlEvent CC) => throw No;
        public virtual List<Events.TrigActInfo> GetActionsByInterface(string pluginId) => throw No;
        public virtual string UpdatePlugAction(string plugName, int evRef, Events.TrigActInfo actInfo) => throw No;
        public virtual string UpdatePlugTrigger(string PlugName, int evRef, Events.TrigActInfo actInfo) => throw No;
        public virtual Events.TrigActInfo[] GetTriggersByInterface(string PIName) => throw No;
        public virtual void TriggerFire(string Plug_Name, Events.TrigActInfo TrigInfo) => throw No;
        public virtual Events.TrigActInfo[] TriggerMatches(string pluginName, int trigId, int subTrigId) => throw No;
        public virtual Events.TrigActInfo[] GetTriggersByType(string pluginName, int trigId) => throw No;
        public virtual void RegisterGenericEventCB(string GenericType, string pluginId) => throw No;
        public virtual void UnRegisterGenericEventCB(string GenericType, string pluginId) => throw No;
        public virtual void RaiseGenericEventCB(string GenericType, object[] Parms, string pluginId) => throw No;
        public virtual void RegisterEventCB(Constants.HSEvent evType, string pluginId) => throw No;
        public virtual void WriteLog(Logging.ELogType logType, string message, string pluginName, string color = "") => throw No;
        public virtual void SpeakProxy(int speechDevice, string spokenText, bool wait, string host = "") => throw No;
        public virtual bool SpeakToFile(string Text, string Voice, string FileName) => throw No;
        public virtual string GetAppPath() => throw No;
        public virtual bool DeleteImageFile(string targetFile) => throw No;
        public virtual string ReplaceVariables(string strIn) => throw No;
        public virtual void PlayWavFile(string FileName, string Host, bool Wait) => throw No;
        public virtual void SetVolume(int level, string Host) => throw No;
        public virtual int GetVolume(string Host) => throw No;
        public virtual void ShutDown() => throw No;
        public virtual void RestartSystem() => throw No;
        public virtual void WindowsShutdownSystem() => throw No;
        public virtual void WindowsRebootSystem() => throw No;
        public virtual void WindowsLogoffSystem() => throw No;
        public virtual object RunScript(string scr, bool Wait, bool SingleInstance) => throw No;
        public virtual object RunScriptFunc(string scr, string func, object param, bool Wait, bool SingleInstance) => throw No;
        public virtual bool IsScriptRunning(string scr) => throw No;
        public virtual string DecryptString(string text, string password, string keyModifier = "") => throw No;
        public virtual string CreateVar(string name) => throw No;
        public virtual void DeleteVar(string name) => throw No;
        public virtual object GetVar(string name) => throw No;
        public virtual string SaveVar(string name, object obj) => throw No;
        public virtual void SendEmail(string to, string @from, string cc, string bcc, string subject, string message, string attach) => throw No;
        public virtual double APIVersion { get => throw No; }
        public virtual void ClearIniSection(string section, string FileName) => throw No;
        public virtual void DeleteEventByRef(int evRef) => throw No;
        public virtual int DeviceCount { get => throw No; }
        public virtual bool DoesRefExist(int dvRef) => throw No;
        public virtual void DisableEventByRef(int evref) => throw No;
        public virtual void EnableEventByRef(int evref) => throw No;
        public virtual int EventCount { get => throw No; }
        public virtual bool EventEnabled(int evRef) => throw No;
        public virtual bool EventExistsByRef(int evRef) => throw No;
        public virtual string GetEventNameByRef(int evRef) => throw No;
        public virtual bool IsEventLoggingEnabledByRef(int evRef) => throw No;
        public virtual bool EventSetTimeTrigger(int evRef, DateTime DT) => throw No;
        public virtual bool EventSetRecurringTrigger(int evRef, TimeSpan Frequency, bool Once_Per_Hour, bool Reference_To_Hour) => throw No;
        public virtual DateTime GetEventTriggerTime(int evref) => throw No;
        public virtual string GetEventVoiceCommand(int evref) => throw No;
        public virtual int Energy_RemoveData(int dvRef, DateTime dteStart) => throw No;
        public virtual string Energy_AddCalculator(int dvRef, string Name, TimeSpan Range, TimeSpan StartBack) => throw No;
        public virtual string Energy_AddCalculatorEvenDay(int dvRef, string Name, TimeSpan Range, TimeSpan StartBack) => throw No;
        public virtual int Energy_CalcCount(int dvRef) => throw No;
        public virtual SortedList<int, string> Energy_GetGraphDataIDs() => throw No;
        public virtual SortedList<int, string> Energy_GetEnergyRefs(bool GetParentRefs) => throw No;
        public virtual System.Drawing.Image Energy_GetGraph(int id, string dvRefs, int width, int height, string format) => throw No;
        public virtual int GetEventRefByName(string event_name) => throw No;
        public virtual int GetEventRefByNameAndGroup(string event_name, string event_group) => throw No;
        public virtual string GetINISetting(string section, string key, string default_val, string FileName = "") => throw No;
        public virtual string GetUsers() => throw No;
        public virtual bool IsLicensed() => throw No;
        public virtual bool IsRegistered() => throw No;
        string IHsController_MEDIAFilename.this[string Host] { get => throw No; set => throw No; }
        int IHsController_MEDIAVolume.this[string Host] { get => throw No; set => throw No; }
        public virtual bool MEDIAIsPlaying(string Host = "") => throw No;
        public virtual void MEDIAMute(bool Mode, string Host = "") => throw No;
        public virtual void MEDIAPause(string Host = "") => throw No;
        public virtual void MEDIAPlay(string FileName = "", string Host = "") => throw No;
        public virtual void MEDIAStop(string Host = "") => throw No;
        public virtual void MEDIAUnPause(string Host = "") => throw No;
        public virtual void MuteAudio(string Host = "") => throw No;
        public virtual bool MuteSpeech { get => throw No; set => throw No; }
        public virtual void DeleteAfterTrigger_Set(int evRef) => throw No;
        public virtual void DeleteAfterTrigger_Clear(int evRef) => throw No;
        public virtual bool NoLog { get => throw No; set => throw No; }
        public virtual void PauseAudio(string Host = "") => throw No;
        public virtual Constants.editions GetHSEdition() => throw No;
        public virtual int CreateDevice(Devices.NewDeviceData deviceData) => throw No;
        public virtual int CreateFeatureForDevice(Devices.NewFeatureData featureData) => throw No;
        public virtual Devices.HsDevice GetDeviceByRef(int @ref) => throw No;
        public virtual List<int> GetAllRefs() => throw No;
        public virtual List<Devices.HsDevice> GetAllDevices(bool withFeatures) => throw No;
        public virtual DateTime SolarNoon { get => throw No; }
        public virtual DateTime Sunrise { get => throw No; }
        public virtual DateTime Sunset { get => throw No; }
        public virtual void AddActionRunScript(int @ref, string script, string method, string parms) => throw No;
    }
}

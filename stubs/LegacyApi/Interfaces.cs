// Stand-in for the legacy plugin API's interfaces between the host, its plugins, speaker clients and scripts.
// Members and signatures are those that the host's classes implement and its callers use.
using System;

namespace HomeSeerAPI
{
    /// <summary>The host application as plugins and scripts see it (members: the host class's Implements clauses).</summary>
    public partial interface IHSApplication : IHS, IHSApplication_DeviceInvalidValue
    {
        void AddActionRunScript(int @ref, string script, string method, string parms);
        string AddDeviceActionToEvent(int evRef, CAPI.CAPIControl CC);
        System.Collections.Generic.List<int> AddRefsToCategory(string id, System.Collections.Generic.List<int> devRefs);
        System.Collections.Generic.List<int> AddRefToCategory(string id, int devRef);
        void AddVoiceCommand(string cmd, string host = "");
        double APIVersion { get; }
        bool AppStarting(bool wait = false);
        string BackupDB();
        CAPI.CAPIControlResponse CAPIControlHandler(CAPI.CAPIControl CC);
        CAPI.CAPIControlResponse CAPIControlsHandler(CAPI.CAPIControl[] CC);
        CAPI.CAPIControl[] CAPIGetControl(int dvRef);
        CAPI.CAPIControl[] CAPIGetControlEx(int dvRef, bool SingleRangeEntry);
        CAPI.CAPIControl CAPIGetSingleControl(int dvRef, bool SingleRangeEntry, string Label, bool ExactCase, bool Contains);
        CAPI.CAPIControl CAPIGetSingleControlByUse(int dvRef, ePairControlUse UseType);
        CAPI.ICAPIStatus CAPIGetStatus(int dvRef);
        void ClearAllVoiceCommands(string host = "");
        void ClearIniSection(string section, string FileName);
        void ClearLog();
        void CloseComPort(int port);
        bool Connect(string PluginName, string InstanceName);
        void CounterDecrement(string CounterName);
        void CounterIncrement(string CounterName);
        void CounterReset(string CounterName);
        double CounterValue(string CounterName);
        string CreateCategory(string name, string image);
        int CreateEventWithNameInGroup(string name, string group);
        string CreateVar(string Name);
        bool DayLightSavings { get; }
        int DaysInMonth(DateTime inDate);
        int DebugMode { get; set; }
        string DecryptString(string sToDecrypt, string sPassword, string KeyModifier = "");
        void DelayTrigger(int secs, string evname);
        void DeleteAfterTrigger_Clear(int evRef);
        void DeleteAfterTrigger_Set(int evRef);
        void DeleteCategoryById(string id);
        bool DeleteDevice(int @ref);
        bool DeleteDevicesByInterface(string interfaceName);
        void DeleteEvent(string evname);
        void DeleteEventByRef(int evRef);
        bool DeleteImageFile(string DeleteFile);
        void DeleteIODevices(string pluginName, string pluginInstance);
        void DeleteVar(string Name);
        int DeviceCount { get; }
        DateTime DeviceDateTime(int dvRef);
        int DeviceExistsAddress(string Address, bool CaseSensitive);
        int DeviceExistsAddressFull(string Address, bool CaseSensitive);
        int DeviceExistsCode(string Code);
        bool DeviceExistsRef(int dvRef);
        DateTime DeviceLastChange(string Code);
        DateTime DeviceLastChangeRef(int dvRef);
        string DeviceName(int dvRef);
        bool DeviceNoLog(int dvRef);
        void DeviceProperty_Boolean(int dvRef, Enums.eDeviceProperty Prop, bool Value);
        void DeviceProperty_Date(int dvRef, Enums.eDeviceProperty Prop, DateTime Value);
        void DeviceProperty_DevType(int dvRef, Enums.eDeviceProperty Prop, DeviceTypeInfo_m.DeviceTypeInfo Value);
        void DeviceProperty_dvMISC(int dvRef, Enums.eDeviceProperty Prop, Enums.dvMISC Value);
        void DeviceProperty_PlugData(int dvRef, Enums.eDeviceProperty Prop, PlugExtraData.clsPlugExtraData Value);
        void DeviceProperty_StrArray(int dvRef, Enums.eDeviceProperty Prop, string[] Value);
        void DeviceProperty_String(int dvRef, Enums.eDeviceProperty Prop, string Value);
        bool DeviceScriptButton_Add(int dvRef, string Label, string ScriptFile, string ScriptFunc, string ScriptParm, ushort Row, ushort Column, ushort ColumnSpan);
        bool DeviceScriptButton_AddButton(int dvRef, string Label, double Value, string ScriptFile, string ScriptFunc, string ScriptParm, ushort Row, ushort Column, ushort ColumnSpan);
        bool DeviceScriptButton_Delete(int dvRef, string Label);
        void DeviceScriptButton_DeleteAll(int dvRef);
        bool DeviceScriptButton_DeleteButton(int dvRef, double Value);
        string[] DeviceScriptButton_List(int dvRef);
        bool DeviceScriptButton_Locate(int dvRef, double Value, ushort Row, ushort Column, ushort ColumnSpan);
        bool DeviceScriptButton_Location(int dvRef, string Label, ushort Row, ushort Column, ushort ColumnSpan);
        string DeviceString(int dvRef);
        string DeviceStringByName(string Name);
        int DeviceTime(int dvRef);
        int DeviceTimeByName(string dev_name);
        int DeviceValue(int dvRef);
        int DeviceValueByName(string devname);
        double DeviceValueByNameEx(string devname);
        double DeviceValueEx(int dvRef);
        bool DeviceVSP_AddPair(int dvRef, VSVGPairs.VSPair Pair);
        bool DeviceVSP_ChangePair(int dvRef, VSVGPairs.VSPair Existing, ePairStatusControl NewType);
        void DeviceVSP_ClearAll(int dvRef, bool TrueConfirm);
        int DeviceVSP_CountAll(int dvRef);
        int DeviceVSP_CountControl(int dvRef);
        int DeviceVSP_CountStatus(int dvRef);
        void DisableEventByRef(int evref);
        void EnableEventByRef(int evref);
        string Energy_AddCalculator(int dvRef, string Name, TimeSpan Range, TimeSpan StartBack);
        string Energy_AddCalculatorEvenDay(int dvRef, string Name, TimeSpan Range, TimeSpan StartBack);
        bool Energy_AddData(int dvRef, EnergyAPIModule.EnergyData Data);
        bool Energy_AddDataArray(int dvRef, EnergyAPIModule.EnergyData[] colData);
        int Energy_CalcCount(int dvRef);
        System.Collections.Generic.SortedList<int, string> Energy_GetEnergyRefs(bool GetParentRefs);
        System.Drawing.Image Energy_GetGraph(int id, string dvRefs, int width, int height, string format);
        System.Collections.Generic.SortedList<int, string> Energy_GetGraphDataIDs();
        int Energy_RemoveData(int dvRef, DateTime dteStart);
        bool Energy_SetEnergyDevice(int dvRef, EnergyAPIModule.enumEnergyDevice DeviceType);
        void EnterCriticalSection();
        CD_DAY_EvenOdd EvenOddDay(DateTime inDate);
        CD_DAY_EvenOdd EvenOddMonth(DateTime indate);
        strEventGroupData Event_Group_Info(int GroupRef);
        strEventGroupData[] Event_Group_Info_All();
        strEventData Event_Info(int evRef);
        strEventData[] Event_Info_All();
        strEventData[] Event_Info_Group(int GroupID);
        int EventCount { get; }
        bool EventEnabled(int evRef);
        bool EventExistsByRef(int evRef);
        string EventName(int evRef);
        bool EventNoLog(int evRef);
        bool EventSetRecurringTrigger(int evRef, TimeSpan Frequency, bool Once_Per_Hour, bool Reference_To_Hour);
        bool EventSetTimeTrigger(int evRef, DateTime DT);
        string FTP(string host, string username, string password, string command, string Path, string local_file, string remote_file);
        string FTPLastError();
        string GenCookieString(string Name, string Value, string expire = "", string path = "/");
        System.Collections.Generic.Dictionary<string, string> GetAllCategories();
        string GetAppPath();
        string GetCategoryImageById(string id);
        string GetCategoryNameById(string id);
        int GetComPortCount(int port);
        object GetComPortData(int port);
        HomeSeer.PluginSdk.Devices.HsDevice GetDeviceByAddress(string devAddress);
        object GetDeviceByRef(int @ref);
        string GetDeviceCode(string Name);
        object GetDeviceEnumerator();
        object GetDeviceEnumeratorUser(string user);
        int GetDeviceParentRefByRef(int @ref);
        int GetDeviceRef(string sAddress);
        int GetDeviceRefByName(string device_name);
        int GetEventRefByName(string event_name);
        int GetEventRefByNameAndGroup(string event_name, string event_group);
        DateTime GetEventTriggerTime(int evref);
        string GetEventVoiceCommand(int evref);
        System.Collections.Generic.List<string> GetFirstLocationList();
        string GetFirstLocationName();
        Enums.editions GetHSEdition();
        string GetINISection(string section, string FileName);
        string GetINISetting(string section, string key, string default_val, string FileName = "");
        string GetInstanceList();
        string GetIPAddress();
        string GetLastEvent();
        string GetLastRemoteIP();
        clsLastVR[] GetLastVRCollection();
        clsLastVR GetLastVRInfo(string host, string instance);
        DateTime GetLastWeekday(DateTime ForMonth);
        bool GetListenStatus(string host = "");
        string GetLocation1Name();
        string GetLocation2Name();
        System.Collections.SortedList GetLocations2List();
        System.Collections.SortedList GetLocationsList();
        LogEntry[] GetLog_Date(DateTime StartDate, DateTime EndDate);
        LogEntry[] GetLog_Date_ErrorCode(DateTime StartDate, DateTime EndDate, int ErrorCode);
        LogEntry[] GetLog_Date_Priority(DateTime StartDate, DateTime EndDate, int Priority_Start, int Priority_End, bool Show_No_Priority);
        LogEntry[] GetLog_Date_Text(DateTime StartDate, DateTime EndDate, string mType, string mEntry, bool mEntry_RegEx);
        LogEntry[] GetLog_FullFilter(DateTime StartDate, DateTime EndDate, string mType, string mEntry, bool mEntry_RegEx, int Priority_Start, int Priority_End, bool Show_No_Priority, int ErrorCode, bool ShowAllErrorCode);
        bool GetMuteStatus(string host = "");
        string GetNextVirtualCode();
        eOSType GetOSType();
        string GetOSVersion();
        string GetPageFooter(bool NoEndTags = false);
        string GetPageHeader(string pageName, string title, string extra_meta, string HSOnload, bool ExcludeNavLinks, bool NoHeader, bool HeadContentOnly = false, bool BodyContentOnly = false, bool BodyOnLoadOnly = false);
        string GetPageHeaderRaw(string pageName, string title, string extra_meta, string HSOnload, bool ExcludeNavLinks, bool NoHeader, bool HeadContentOnly = false, bool BodyContentOnly = false, bool BodyOnLoadOnly = false);
        int GetPauseStatus(string host = "");
        string GetPluginVersionById(string plugId);
        string GetPluginVersionByName(string plugName);
        string GetPlugLinks();
        void GetPreviousEventRan(ref string sEvent, ref DateTime dtEvent);
        System.Collections.Generic.List<int> GetRefsByCategoryId(string id);
        string GetScriptPath();
        System.Collections.Generic.List<string> GetSecondLocationList();
        string GetSecondLocationName();
        string GetSource();
        string GetSpeakerInstanceList();
        DateTime GetSpecialDay(DayOfWeek DOW, CD_DAY_IS_TYPE inst, DateTime ForMonth, bool GetNext);
        string GetURL(string host_str, string page, bool strip_tags, int port, bool UTF8 = false);
        object GetURLEx(string Host, string WebPage, string ElapsedTime, int Port = 80, bool Strip_Tags = false, bool ByteArray = false, string FileName = "");
        string GetURLIE(string host, bool strip_tags);
        object GetURLImage(string host_str, string page, bool strip_tags, int port, string filename = "");
        string GetURLImageEx(string host_str, string page, string filename, int port = 80);
        string GetUsers();
        object GetVar(string Name);
        string GetVoiceName(string host = "");
        int GetVolume(string host = "");
        string InstallScript(string scr_name, object param);
        int InterfaceVersion();
        bool IsApplicationRunning(string ApplicationName);
        bool IsLicensed();
        bool IsLocation1First();
        bool IsMediaPlaying(string host);
        bool IsOff(int dvRef);
        bool IsOffByName(string dev_name);
        bool IsON(int dvRef);
        bool IsOnByName(string dev_name);
        bool IsRegistered();
        bool IsScriptRunning(string scr);
        bool IsSpeakerBusy(string host = "");
        bool IsSpeakerConnected(string host = "", string instance = "");
        bool IsSpecialDay(DateTime inDate, DayOfWeek DOW, CD_DAY_IS_TYPE inst, DateTime ForMonth);
        bool IsWeekday(DateTime inDate);
        bool IsWeekend(DateTime inDate);
        void Keys(string k, string title, bool waitf);
        string LANIP();
        string LastCommandSelected { get; set; }
        string LastVoiceCommand { get; set; }
        string LastVoiceCommandHost { get; set; }
        string LastVoiceCommandInstance { get; set; }
        string LastVoiceCommandPhone { get; set; }
        string LastVoiceCommandRaw { get; set; }
        int Launch(string Name, string @params, string direc, int LaunchPri);
        int LCID();
        object LegacyPluginFunction(string plugName, string plugInstance, string procName, object[] @params);
        object LegacyPluginPropertyGet(string plugName, string plugInstance, string propName);
        void ListenForCommands(bool action, string host);
        int ListenMode(string host);
        string LogGet();
        string MailDate(int index);
        void MailDelete(short index);
        string MailFrom(int index);
        string MailFromDisplay(int index);
        int MailMsgCount();
        string MailSubject(int index);
        string MailText(int index);
        string MailTo(int index);
        string MailToDisplay(int index);
        int MailTrigger();
        void Moon(DateTime dtStart, ref DateTime NMoon, ref DateTime FMoon, ref double CurCycle, ref string Desc);
        int NewDevice(string Name);
        object NewDeviceEx(string Name);
        int NewDeviceRef(string Name);
        string OpenComPort(int port, string Config, int mode, string cb_script, string cb_func);
        string OpenComPortTerm(int port, string Config, int mode, string cb_script, string cb_func, string term);
        object PluginFunction(string plugId, string procName, object[] @params);
        object PluginFunction(string plugname, string pluginstance, string func, object[] parms);
        Enums.REGISTRATION_MODES PluginLicenseMode(string IfaceName);
        object PluginPropertyGet(string plugId, string propName);
        object PluginPropertyGet(string plugname, string pluginstance, string prop, object[] parms);
        void PluginPropertySet(string plugId, string propName, object propValue);
        void PluginPropertySet(string plugname, string pluginstance, string prop, object value);
        void PowerFailRecover();
        string RecurseFiles(string SourceDir);
        string[] RecurseFilesEx(string SourceDir);
        void RegisterDeviceIncPage(string pluginId, string pageFilename, string linkText);
        void RegisterEventCB(Enums.HSEvent evtype, string ScriptFile, string ScriptProc);
        void RegisterFeaturePage(string PluginId, string pageFilename, string LinkText);
        void RegisterHelpLink(WebPageDesc cbo);
        void RegisterLinkEx(WebPageDesc cbo);
        string RegisterPage(string pageName, string PluginName, string pluginInstance);
        void RegisterProxySpeakPlug(string pluginId);
        bool RegisterStatusChangeCB(string script, string func);
        System.Collections.Generic.List<int> RemoveRefFromCategory(string id, int devRef);
        System.Collections.Generic.List<int> RemoveRefsFromCategory(string id, System.Collections.Generic.List<int> devRefs);
        string ReplaceVariables(string StrIn);
        void RestartSystem();
        object RunScript(string Script, bool Wait, bool SingleInstance);
        object RunScriptFunc(string Script, string Proc, object Params, bool Wait, bool SingleInstance);
        void SaveEventsDevices();
        bool SaveImageFile(byte[] imageBytes, string destinationFile, bool overwriteExistingFile);
        void SaveINISetting(string section, string key, string Value, string FileName);
        string SaveVar(string Name, object obj);
        string ScheduleFile { get; set; }
        string ScriptsLoaded();
        void SendEmail(string mto, string mfrom, string mCC, string mBCC, string msubject, string message, string attach);
        int SendMessage(string message, string host, bool showballoon);
        void SendToComPort(int port, string str1);
        void SendToComPortBytes(int port, byte[] Data);
        void SetComPortRTSDTR(int port, bool rtsval, bool dtrval);
        void SetDeviceLastChange(int dvRef, DateTime change_time);
        void SetDeviceString(int dvRef, string st, bool reset);
        void SetDeviceStringByName(string devname, string strval, bool reset_lastchange);
        void SetDeviceValue(string Address, double Value);
        void SetDeviceValueByName(string devname, double Value);
        void SetDeviceValueByRef(int dvRef, double Valuenum, bool trigger);
        void SetImageForCategoryById(string id, string image);
        void SetNameForCategoryById(string id, string name);
        void SetPageContentType(string pageName, string contentType);
        void SetRefsForCategoryById(string id, System.Collections.Generic.List<int> devRefs);
        void SetRemoteTimeout(int timeout_seconds);
        void SetSecurityMode(bool mode);
        void SetSpeaker(string speaker_name, string host);
        int SetSpeakingSpeed(int Speed, string Host = "");
        int SetVoice(string VoiceName, string Host = "");
        void SetVolume(int level, string Host = "");
        void SetVRThreshold(int Level);
        void ShutDown();
        bool ShuttingDown { get; }
        DateTime SolarNoon { get; }
        void Speak(string Text, bool Wait = false, string Host = "");
        void SpeakEx(int Device, string Text, bool Wait, string Host = "");
        void SpeakProxy(int Device, string Text, bool Wait, string Host = "");
        void SpeakToFile(string Text, string Voice, string FileName);
        void StartListen(string Host);
        void StopListen(string Host);
        void StopSpeaking(string Host = "");
        DateTime SunriseDt { get; }
        DateTime SunsetDt { get; }
        string SystemUpTime();
        void TimerReset(string TimerName);
        TimeSpan TimerValue(string TimerName);
        int TriggerEvent(string Name);
        int TriggerEventAndWait(string Name);
        bool TriggerEventByRef(int evRef);
        int TriggerEventEx(int line, string Name, string voice_command);
        void UnMuteAudio(string Host = "");
        void UnPauseAudio(string Host = "");
        void UnregisterDeviceIncPage(string pluginId);
        void UnregisterFeaturePage(string pluginId, string pageFilename);
        void UnRegisterLinkEx(WebPageDesc cbo);
        void UnRegisterProxySpeakPlug(string pluginId);
        void UnRegisterStatusChangeCB(string script);
        string UnZip(string filename);
        string UnZipDest(string filename, string destination);
        string UnZipDestIgnore(string filename, string destination, bool IgnoreZipDirs);
        string UnZipEx(string filename, string destination, bool IgnoreZipDirs, bool OverWrite, string password);
        string URLAction(string url, string action, string data, string headers);
        int ValidateScriptLicense(string LicenseID, string ProductID);
        string Version();
        void WaitEvents();
        void WaitSecs(double secs);
        string WANIP();
        bool WEBCheckUserRights(int rights);
        string WEBLoggedInUser();
        int WebServerPort();
        int WebServerSSLPort();
        int WEBStatsPageViews { get; set; }
        bool WEBValidateUser(string username, string password);
        int WeekDays(DateTime dtStart, DateTime dtEnd);
        int WeekEndDays(DateTime dtStart, DateTime dtEnd);
        int WeekNumber(DateTime inDate);
        int WeekNumberEx(DateTime inDate, int WeekMode);
        int WeeksLeftInYearEx(int WeekMode);
        void WindowsLockSystem();
        void WindowsLogoffSystem();
        void WindowsRebootSystem();
        void WindowsShutdownSystem();
        bool WriteHTMLImage(System.Drawing.Image Image, string Dest, bool OverWrite);
        bool WriteHTMLImageFile(byte[] ImageFile, string Dest, bool OverWrite);
        void WriteLog(string mtype, string message);
        void WriteLogEx(string mtype, string message, string Color);
        string Zip(string WhatToZip, string zipFileName);
        string ZipEx(string WhatToZip, string zipFileName, int level, string pass, bool RemoveBase, bool Flatten);
        string ZipLevel(string WhatToZip, string zipFileName, int level, string pass);
        string ZipPass(string WhatToZip, string zipFileName, string pass);
    }

    /// <summary>The base of IHSApplication that some of the host's members name directly.</summary>
    public partial interface IHS
    {
        string HSMemoryUsed();
        int HSModules();
        int HSThreads();
        void UnRegisterHelpLinks(string plugin_name, string plugin_instance);
    }

    /// <summary>A legacy plugin as the host sees it: pages, triggers, actions, device config (and the media members the touch plugin gives).</summary>
    public partial interface IPlugInAPI : IPlugInAPI_ActionName, IPlugInAPI_Condition, IPlugInAPI_HasConditions, IPlugInAPI_SubTriggerCount, IPlugInAPI_SubTriggerName, IPlugInAPI_TriggerConfigured, IPlugInAPI_TriggerName
    {
        int AccessLevel();
        bool ActionAdvancedMode { get; set; }
        string ActionBuildUI(string sUnique, IPlugInAPI.strTrigActInfo ActInfo);
        bool ActionConfigured(IPlugInAPI.strTrigActInfo ActInfo);
        int ActionCount();
        string ActionFormatUI(IPlugInAPI.strTrigActInfo ActInfo);
        IPlugInAPI.strMultiReturn ActionProcessPostUI(System.Collections.Specialized.NameValueCollection PostData, IPlugInAPI.strTrigActInfo ActInfo);
        bool ActionReferencesDevice(IPlugInAPI.strTrigActInfo ActInfo, int dvRef);
        void AdjustVolume(int Amount, eVolumeDirection Direction = eVolumeDirection.Absolute);
        int Capabilities();
        string ConfigDevice(int @ref, string user, int userRights, bool newDevice);
        Enums.ConfigDevicePostReturn ConfigDevicePost(int @ref, string data, string user, int userRights);
        Lib_Entry_Key CurrentlyPlaying();
        Lib_Entry_Key[] CurrentPlayList();
        bool CurrentPlayListAdd(Lib_Entry_Key[] TrackKeys);
        void CurrentPlayListClear();
        int CurrentPlayListCount();
        Lib_Entry_Key[] CurrentPlayListRange(int Start, int Count);
        bool CurrentPlayListSet(Lib_Entry_Key[] TrackKeys);
        Response_Object GetMatch(Query_Object QData);
        string GetPagePlugin(string page, string user, int userRights, string queryString);
        void Halt();
        bool HandleAction(IPlugInAPI.strTrigActInfo ActInfo);
        bool HasTriggers { get; }
        string[] LibGetAlbums(string artist, string genre, ushort Lib_Type);
        string[] LibGetArtists(string album, string genre, ushort Lib_Type);
        Lib_Entry LibGetEntry(Lib_Entry_Key Key);
        string[] LibGetGenres(ushort Lib_Type);
        Lib_Entry[] LibGetLibrary();
        Lib_Entry[] LibGetLibrarybyLibType(ushort Lib_Type);
        int LibGetLibraryCount();
        int LibGetLibraryCountbyEntryType(eLib_Media_Type EntryType);
        int LibGetLibraryCountbyLibType(ushort Lib_Type);
        int LibGetLibraryCountbyType(ushort Lib_Type, eLib_Media_Type EntryType);
        Lib_Entry[] LibGetLibraryRange(int Start, int Count);
        Lib_Entry[] LibGetLibraryRangebyEntryType(int Start, int Count, eLib_Media_Type EntryType);
        Lib_Entry[] LibGetLibraryRangebyLibType(int Start, int Count, ushort LibType);
        Lib_Entry[] LibGetLibraryRangebyType(int Start, int Count, ushort LibType, eLib_Media_Type EntryType);
        Lib_Type[] LibGetLibraryTypes();
        Playlist_Entry[] LibGetPlaylists(ushort Lib_Type = 0);
        Lib_Entry[] LibGetPlaylistTracks(Playlist_Entry Playlist);
        Lib_Entry_Key[] LibGetTracks(string artist, string album, string genre, ushort Lib_Type);
        bool LibLoading { get; }
        void Mute(mute_modes Mode);
        mute_modes Muted { get; }
        string Name { get; }
        string PagePut(string data);
        string GenPage(string link);
        void Pause();
        void Play(Lib_Entry_Key Key);
        int PlayerPosition { get; }
        void PlayGenre(string GenreName, ushort Lib_Type, eLib_Media_Type EntryType);
        void PlayGenreAt(string GenreName, ushort Lib_Type, eLib_Media_Type EntryType, Lib_Entry_Key Start_Track);
        bool Playlist_Add(Playlist_Entry Playlist);
        bool Playlist_Add_Matched_Tracks(Playlist_Entry Playlist, Play_Match_Info MatchInfo);
        bool Playlist_Add_Track(Playlist_Entry Playlist, Lib_Entry_Key TrackKey);
        bool Playlist_Add_Tracks(Playlist_Entry Playlist, Lib_Entry_Key[] TrackKeys);
        bool Playlist_Delete(Playlist_Entry Playlist);
        bool Playlist_Delete_Track(Playlist_Entry Playlist, Lib_Entry_Key TrackKey);
        bool Playlist_Delete_Tracks(Playlist_Entry Playlist, Lib_Entry_Key[] TrackKeys);
        void PlayMatch(Play_Match_Info MatchInfo);
        void PlayPlaylist(Playlist_Entry Playlist);
        void PlayPlaylistAt(Playlist_Entry Playlist, Lib_Entry_Key Start_Key);
        string PostBackProc(string page, string data, string user, int userRights);
        void Repeat(repeat_modes Mode);
        repeat_modes Repeating { get; }
        SearchReturn[] Search(string SearchString, bool RegEx);
        void SelectTrack(int TrackKey, int PlaylistKey = -1);
        void SetPlugin(string plugin_name, string plugin_instance);
        void Shuffle(shuffle_modes Mode);
        shuffle_modes Shuffled { get; }
        void SkipToTrack(string TrackName);
        void SkipTracks(int SkipValue);
        bool SupportsAddDevice();
        bool SupportsConfigDevice();
        bool SupportsConfigDeviceAll();
        string TriggerBuildUI(string sUnique, IPlugInAPI.strTrigActInfo TrigInfo);
        int TriggerCount { get; }
        string TriggerFormatUI(IPlugInAPI.strTrigActInfo TrigInfo);
        IPlugInAPI.strMultiReturn TriggerProcessPostUI(System.Collections.Specialized.NameValueCollection PostData, IPlugInAPI.strTrigActInfo TrigInfoIN);
        bool TriggerReferencesDevice(IPlugInAPI.strTrigActInfo TrigInfo, int dvRef);
        bool TriggerTrue(IPlugInAPI.strTrigActInfo TrigInfo);
        int Volume { get; }
    }

    /// <summary>A legacy plugin's I/O side: start, stop, status, device control and events.</summary>
    public partial interface IHSPI
    {
        bool HSCOMPort { get; }
        void HSEvent(Enums.HSEvent EventType, object[] parms);
        string HSOwned { get; set; }
        string InitIO(string port);
        IPlugInAPI.strInterfaceStatus InterfaceStatus();
        IPlugInAPI.PollResultInfo PollDevice(int dvref);
        bool RaisesGenericCallbacks();
        void SetIOMulti(System.Collections.Generic.List<CAPI.CAPIControl> colSend);
        void ShutdownIO();
        bool SupportsMultipleInstances();
    }

    /// <summary>Everything an in-process or remote legacy plugin offers.</summary>
    public partial interface IAllRemoteAPI : IPlugInAPI, IHSPI
    {
        void SpeakIn(int device, string txt, bool w, string host);
    }

    /// <summary>The host's callback service that legacy plugins call.</summary>
    public partial interface IAppCallbackAPI
    {
        double APIVersion { get; }
        void CheckInterfaces();
        int CheckRegistrationStatus(string piname);
        void ConfigDivToUpdateAdd(string key, string value);
        void ConfigPageCommandsAdd(string key, string value);
        void ConfigPropertySetAdd(string key, string value);
        IPlugInAPI.strTrigActInfo[] GetActions(string PIName);
        IPlugInAPI.strTrigActInfo[] GetActionsInst(string Plug_Name, string Plug_Inst);
        IPlugInAPI.strTrigActInfo[] GetTriggers(string PIName);
        IPlugInAPI.strTrigActInfo[] GetTriggersInst(string Plug_Name, string Plug_Inst);
        IPlugInAPI.strInterfaceStatus InterfaceStatus(string Id);
        IPlugInAPI.strInterfaceStatus InterfaceStatus(string Name, string InstanceName);
        void RaiseGenericEventCB(string GenericType, object[] Parms, string PIName, string PIInstance);
        void RegisterConfigLink(WebPageDesc cbo);
        void RegisterEventCB(Enums.HSEvent evtype, string PIName, string PIInstance);
        void RegisterEventCBByID(Enums.HSEvent evtype, string ID);
        void RegisterGenericEventCB(string GenericType, string PIName, string PIInstance);
        void RegisterLink(WebPageDesc cbo);
        void RegisterProxySpeakPlug(string PIName, string PIInstance);
        void TriggerFire(string Plug_Name, IPlugInAPI.strTrigActInfo TrigInfo);
        IPlugInAPI.strTrigActInfo[] TriggerMatches(string Plug_Name, int TrigID, int SubTrig);
        IPlugInAPI.strTrigActInfo[] TriggerMatchesInst(string Plug_Name, string Plug_Inst, int TrigID, int SubTrig);
        void UnRegisterAllLinks(string PIName);
        void UnRegisterGenericEventCB(string GenericType, string PIName, string PIInstance);
        void UnRegisterProxySpeakPlug(string PIName, string PIInstance);
    }

    /// <summary>A speaker client as the host sees it.</summary>
    public partial interface IFromSpeaker
    {
        bool Disconnect();
        int GetListenMode();
        bool GetListenStatus();
        bool GetMuteStatus();
        short GetPauseStatus();
        string GetVoiceName();
        int GetVolume();
        bool IsBusy();
        string MEDIAFunction(media_operation_values operation, string p);
        int MEDIAPlay(string filename, int fsize);
        void MuteAudio();
        void PauseAudio();
        void PlayWaveFile(string fname, int fsize);
        int SendMessage(string message, bool showballoon);
        int SetListenMode(int mode);
        void SetSpeaker(string speaker_name);
        int SetSpeakingSpeed(int speed);
        short SetVoice(string voice);
        void SetVolume(int vol);
        void SetVRState(string state);
        void SpeakText(string speaktxt, bool wait);
        void SpeakToFile(string txt, string fname, string voice = "");
        void StartListen();
        void StopListen();
        void StopSpeaking();
        void UnMuteAudio();
        void UnPauseAudio();
        void VRChanged();
    }

    /// <summary>The host's speech service that speaker clients call.</summary>
    public partial interface ISpeechAPI
    {
        string Connect(string hostname, string instance, string ipaddr, string user, string pw);
        string CreateGrammar(string host, string instance, string AttentionWord, string YesWord, string NoWord, string IgnoreWord);
        string GetAttentionMenu(string host, string instance);
        string GetCommandMenu(string host, string instance);
        DateTime GetFileDate(string fname);
        string GetFilePart(string fname, int start, int fsize);
        Microsoft.VisualBasic.Collection GetHostsList(string host_instance);
        int GetListenMode(string host_instance);
        bool GetListenStatus(string host_instance);
        bool GetMuteStatus(string host_instance);
        int GetPauseStatus(string host_instance);
        Microsoft.VisualBasic.Collection GetRemoteHost(string host, string instance);
        string GetVoiceName(string host_instance);
        int GetVolume(string host_instance);
        bool IsHostConnected(string host, string instance);
        string MEDIAFunction(media_operation_values operation, string p = "", string host_instance = "");
        void MEDIAPlay(string filename, string host_instance);
        void MuteAudio(string host_instance);
        void PauseAudio(string host_instance);
        string Recognize(string raw_phrase, string parsed_phrase, int id, string host, string instance);
        string RecognizeRaw(string phrase, string host, string instance);
        void Reset_mDoIt(string host, string instance);
        void SetAttentionPhrases(string attstr, string attackstr, string ignorestr, string ignoreackstr, string host, string instance);
        void SetLastVR(string raw_phrase, string parsed_phrase, int id, string host, string instance);
        int SetListenMode(int mode, string host_instance);
        void SetSpeaker(string speaker_name, string host_instance);
        int SetSpeakingSpeed(int speed, string host_instance);
        int SetVoice(string voice, string host_instance);
        void SetVolume(int vol, string host_instance);
        void SetVRState(string state, string host_instance);
        speak_error_values Speak(string txt, bool wait, string host_Specified, speak_type_values mtype, bool showballoon, int fsize);
        void SpeakDone(string host, string instance);
        void StartListening(string host_instance);
        void StopListening(string host_instance);
        void StopSpeaking(string host_instance);
        void UnMuteAudio(string host_instance);
        void UnPauseAudio(string host_instance);
        void WaveDone(string host, string instance);
        string ConnectLocal(string hostname, string instance, string ipaddr, string user, string pw, IFromSpeaker hostapi);
        void DisconnectLocal(long client_id);
    }

    /// <summary>Holds IHSApplication.DeviceInvalidValue: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IHSApplication_DeviceInvalidValue
    {
        /// <summary>
        /// C# code reaches this as hs[dvRef] or hs[dvRef] = value. Against the library's VB
        /// property it calls get_DeviceInvalidValue(dvRef) and set_DeviceInvalidValue(dvRef, value)
        /// instead, because C# sees a VB property with parameters only through its accessor
        /// methods. IndexerName gives this indexer's compiled accessors those same names.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("DeviceInvalidValue")]
        bool this[int dvRef] { get; set; }
    }

    /// <summary>Holds IPlugInAPI.ActionName: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IPlugInAPI_ActionName
    {
        /// <summary>
        /// With the library, C# code gets an action's name by calling get_ActionName(n). Here the
        /// name comes from an indexer on this interface. IPlugInAPI also inherits int-keyed
        /// indexers from IPlugInAPI_HasConditions, IPlugInAPI_SubTriggerCount and
        /// IPlugInAPI_TriggerName, so plugin[n] on an IPlugInAPI does not compile in C#. The call
        /// has to go through a cast, as in ((IPlugInAPI_ActionName)plugin)[n].
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("ActionName")]
        string this[int ActionNumber] { get; }
    }

    /// <summary>Holds IPlugInAPI.Condition: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IPlugInAPI_Condition
    {
        /// <summary>
        /// This indexer is read and written in this stub. The library's C# callers use
        /// get_Condition(info) and set_Condition(info, value) for the same thing.
        /// IPlugInAPI_TriggerConfigured also has an indexer keyed by strTrigActInfo, so on an
        /// IPlugInAPI the call needs a cast to IPlugInAPI_Condition.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("Condition")]
        bool this[IPlugInAPI.strTrigActInfo TrigInfo] { get; set; }
    }

    /// <summary>Holds IPlugInAPI.HasConditions: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IPlugInAPI_HasConditions
    {
        /// <summary>
        /// With the library this is get_HasConditions(triggerNumber). Here it is read through a
        /// cast to IPlugInAPI_HasConditions, because IPlugInAPI inherits several indexers that take
        /// a single int.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("HasConditions")]
        bool this[int TriggerNumber] { get; }
    }

    /// <summary>Holds IPlugInAPI.SubTriggerCount: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IPlugInAPI_SubTriggerCount
    {
        /// <summary>
        /// With the library this is get_SubTriggerCount(triggerNumber). Here it is read through a
        /// cast to IPlugInAPI_SubTriggerCount, because IPlugInAPI inherits several indexers that
        /// take a single int.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("SubTriggerCount")]
        int this[int TriggerNumber] { get; }
    }

    /// <summary>Holds IPlugInAPI.SubTriggerName: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IPlugInAPI_SubTriggerName
    {
        /// <summary>
        /// This is the only inherited indexer that takes two ints, so plugin[trigger, subTrigger]
        /// on an IPlugInAPI resolves to it without a cast. The library's C# callers write
        /// get_SubTriggerName(trigger, subTrigger) instead.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("SubTriggerName")]
        string this[int TriggerNumber, int SubTriggerNumber] { get; }
    }

    /// <summary>Holds IPlugInAPI.TriggerConfigured: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IPlugInAPI_TriggerConfigured
    {
        /// <summary>
        /// This indexer is read-only and shares its key type with IPlugInAPI_Condition. Callers
        /// therefore cast to IPlugInAPI_TriggerConfigured, where the library's C# callers write
        /// get_TriggerConfigured(info).
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("TriggerConfigured")]
        bool this[IPlugInAPI.strTrigActInfo TrigInfo] { get; }
    }

    /// <summary>Holds IPlugInAPI.TriggerName: a VB property with parameters, written in C# as an indexer of that name.</summary>
    public interface IPlugInAPI_TriggerName
    {
        /// <summary>
        /// With the library this is get_TriggerName(triggerNumber). Here it is read through a cast
        /// to IPlugInAPI_TriggerName, for the same int-indexer ambiguity on IPlugInAPI.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("TriggerName")]
        string this[int TriggerNumber] { get; }
    }
}

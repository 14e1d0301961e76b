' Implements the CAPI control lookups, the deletions, and a group of variable, logging, debug and
' device-query members that the host application class exposes through IHSApplication and
' IHsController. Most device members find a device by looking up "K" plus its reference in
' DeviceListSync, and treat a lookup exception the same as a missing device. Others scan a
' DV_Request enumeration of all devices and return the first match. Failures are mostly absorbed:
' lookups return Nothing, -1 or False instead of throwing, and several members swallow exceptions
' or run under On Error Resume Next. CAPI queries go through CAPIGetControl_Real, which hands the
' device to CAPICode to build its controls, and control execution is passed straight to CAPICode.
#Region "Imports"
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports Scheduler.Classes
Imports System.Web
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk
Imports SyvoNia
#End Region

Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IHsController, IHSApplication

#Region "CAPI Interface"
    ''' <summary>
    ''' Returns the first control of the device whose trimmed label matches Label, using substring
    ''' or whole-label comparison and case-sensitive or lower-cased comparison as the flags select.
    ''' For example, Label " on " with Contains True and ExactCase False compares "on" against "turn
    ''' on" and matches a control labelled "Turn On".
    ''' </summary>
    Public Function CAPIGetSingleControl(dvRef As Integer, SingleRangeEntry As Boolean, [Label] As String, ExactCase As Boolean, Contains As Boolean) As CAPI.CAPIControl Implements IHSApplication.CAPIGetSingleControl
        ' A reference below 1, or a null or blank label, returns Nothing before any device lookup
        ' is made.
        If dvRef < 1 Then Return Nothing
        If [Label] Is Nothing Then Return Nothing
        If [Label].Trim = "" Then Return Nothing
        ' SingleRangeEntry is passed through unchanged to CAPIGetControl_Real, which passes it on
        ' to CAPICode when the controls are built.
        Dim objCAPIControls() As CAPI.CAPIControl = CAPIGetControl_Real(dvRef, SingleRangeEntry)

        If objCAPIControls Is Nothing Then Return Nothing
        If objCAPIControls.Length < 1 Then Return Nothing

        ' Controls are tested in array order, so when several labels match only the earliest one
        ' is returned, and null entries are skipped.
        For Each ctrl As CAPI.CAPIControl In objCAPIControls
            If ctrl Is Nothing Then Continue For

            ' Look for match
            If Contains Then ' Careful here, faster not to chk exact each loop
                If ExactCase Then
                    If ctrl.Label.Trim.Contains([Label].Trim) Then Return ctrl
                Else
                    If ctrl.Label.Trim.ToLower.Contains([Label].Trim.ToLower) Then Return ctrl
                End If
            Else
                If ExactCase Then
                    If ctrl.Label.Trim = [Label].Trim Then Return ctrl
                Else
                    If ctrl.Label.Trim.ToLower = [Label].Trim.ToLower Then Return ctrl
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first control whose ControlUse equals UseType. The control list is always
    ''' requested with SingleRangeEntry set to True, and Nothing is returned for a reference below
    ''' 1, a missing device or no match.
    ''' </summary>
    Public Function CAPIGetSingleControlByUse(dvRef As Integer, UseType As ePairControlUse) As CAPI.CAPIControl Implements IHSApplication.CAPIGetSingleControlByUse
        If dvRef < 1 Then Return Nothing
        Dim objCAPIControls() As CAPI.CAPIControl = CAPIGetControl_Real(dvRef, True)

        If objCAPIControls Is Nothing Then Return Nothing
        If objCAPIControls.Length < 1 Then Return Nothing

        For Each ctrl As CAPI.CAPIControl In objCAPIControls
            If ctrl Is Nothing Then Continue For

            ' Look for match
            If ctrl.ControlUse = UseType Then Return ctrl
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The log line reads CC.Ref and CC.Label. If building it fails, for example when CC is
    ''' Nothing, the exception is swallowed and the call is still passed to CAPICode.
    ''' </summary>
    Public Function CAPIControlHandler(CC As CAPI.CAPIControl) As CAPI.CAPIControlResponse Implements IHSApplication.CAPIControlHandler
        Try
            SyvoNia.Global_Utils.fDEBUG_PI_CALLS("Calling CAPIControlHandler: Name: " & CC.Ref.ToString & " Label: " & CC.Label)
        Catch ex As Exception

        End Try
        Return CAPICode.CAPIControlHandler(CC)
    End Function

    ''' <summary>
    ''' The array form only logs a fixed message and then hands the whole array to the CAPICode
    ''' handler in one call.
    ''' </summary>
    Public Function CAPIControlsHandler(CC() As CAPI.CAPIControl) As CAPI.CAPIControlResponse Implements IHSApplication.CAPIControlsHandler
        Try
            SyvoNia.Global_Utils.fDEBUG_PI_CALLS("Calling CAPIControlsHandler")
        Catch ex As Exception

        End Try
        Return CAPICode.CAPIControlHandler(CC)
    End Function

    ''' <summary>
    ''' Builds the control array for a device reference. An unknown reference, or a failed lookup,
    ''' yields an empty array and not Nothing. For example, dvRef 42 is looked up under the key
    ''' "K42".
    ''' </summary>
    Friend Function CAPIGetControl_Real(ByVal dvRef As Integer, Optional ByVal SingleRangeEntry As Boolean = False) As CAPI.CAPIControl()
        Dim objFound As New List(Of CAPI.CAPIControl)

        ' get obj reference
        Dim objDev As Classes.DeviceClass
        Try
            objDev = Global_Lists.DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            objDev = Nothing
        End Try
        If objDev Is Nothing Then Return objFound.ToArray ' no dev match

        ' The empty list is replaced by the list that CAPICode returns for the device, so this
        ' method adds no filtering of its own.
        objFound = CAPICode.CAPIGetAllControls(objDev, SingleRangeEntry)

        Return objFound.ToArray

    End Function
#End Region


    ''' <summary>
    ''' Removes every conditional action group from the event and saves the event through the
    ''' database layer. A negative reference, a failed lookup or an unknown event leaves it
    ''' unchanged and returns False.
    ''' </summary>
    Public Function ClearActions(ByVal evref As Integer) As Boolean
        Dim ev As EventClass = Nothing

        Dim go As Boolean = False
        ' The return value is set to False first, so the Exit Function below returns False for
        ' every rejected input.
        ClearActions = False
        If evref < 0 Then go = True
        If go = False Then
            Try
                ev = EventManager.GetEvent(evref)
            Catch ex As Exception
                go = True
            End Try
            If ev Is Nothing Then go = True
        End If
        If go Then Exit Function
        ev.ClearAllConditionalActionGroups()
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DBSave_Event, ev, 0)
        Return True
    End Function

    ''' <summary>
    ''' Clears all voice commands.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearAllVoiceCommands(Optional ByVal host As String = "") Implements IHSApplication.ClearAllVoiceCommands
        ' Errors are ignored for the whole method. Only valid remote hosts whose custom commands
        ' are active are changed: the flag is cleared, the voice commands are rebuilt and the
        ' client starts listening again.
        On Error Resume Next
        Dim ip As String = ""
        Dim port As String = ""
        Dim vr As RemoteHost
        ' The host string is split into ip and port, and only the remote hosts that GetRemoteHost
        ' returns for those values are visited.
        gSpeech.SplitHost(host, ip, port)
        For Each vr In gSpeech.REMSpeech.GetRemoteHost(ip, port)
            If vr.valid = True Then
                If vr.vr.gCustomCommandsActive Then
                    vr.vr.gCustomCommandsActive = False
                    vr.vr.CreateVoiceCommands()
                    vr.client.StartListen()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears all key-value pairs from the specified file and section
    ''' </summary>
    ''' <param name="section">Section to clear</param>
    ''' <remarks>Called by a plug-in</remarks>
    Public Sub ClearIniSection(ByVal section As String, ByVal FileName As String) Implements IHSApplication.ClearIniSection, IHsController.ClearIniSection
        ' Names the INI file relative to the Config folder under the program path.
        Dim strIniPath As String = gExePath & "\Config\" & FileName
        Try
            ' Both paths are resolved to full form, and the clear only runs when the file lies
            ' inside the Config folder. For example, "..\other.ini" resolves to the parent folder
            ' and exits here. The trailing backslash on configDir keeps a sibling folder such as
            ' "ConfigX" from passing the prefix test.
            Dim configDir As String = Path.GetFullPath(gExePath & "\Config\")
            Dim fullPath As String = Path.GetFullPath(strIniPath)
            If Not fullPath.StartsWith(configDir, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        Catch ex As Exception
            ' If path resolution throws, for example on invalid characters, nothing is cleared.
            Exit Sub
        End Try
        Dim ini As New CiniFile
        ini.INIFile = strIniPath
        ini.ClearSection(section)
    End Sub

    ''' <summary>
    ''' Clears the device log
    ''' </summary>
    Public Sub ClearLog() Implements IHSApplication.ClearLog
        On Error Resume Next
        ' The clear is skipped when no log system exists, and any error is ignored.
        If gLogSystem Is Nothing = False Then gLogSystem.ClearLog()
    End Sub

    ''' <summary>
    ''' Closes the specified com port
    ''' </summary>
    ''' <param name="port">Com port number</param>
    ''' <remarks></remarks>
    Public Sub CloseComPort(ByVal port As Integer) Implements IHSApplication.CloseComPort
        gclsComPorts.CloseComPort(port)
    End Sub

    ''' <summary>
    ''' Creates or sets a variable
    ''' </summary>
    ''' <param name="Name">Variable name</param>
    ''' <returns>String save result</returns>
    Public Function CreateVar(ByVal Name As String) As String Implements IHSApplication.CreateVar
        ' Delegates to CreateVar_Real and returns its result string unchanged.
        CreateVar = CreateVar_Real(Name)
    End Function

    Public Sub DeleteVar(ByVal Name As String) Implements IHSApplication.DeleteVar
        DeleteVar_Real(Name)
    End Sub

    Public Function [GetVar](ByVal Name As String) As Object Implements IHSApplication.GetVar
        Return SyvoNia.Global_Utils.GetVar_Real(Name)
    End Function

    Public Function SaveVar(ByVal Name As String, ByVal obj As Object) As String Implements IHSApplication.SaveVar
        Return SyvoNia.Global_Utils.SaveVar_Real(Name, obj)
    End Function

    Public ReadOnly Property DayLightSavings() As Boolean Implements IHSApplication.DayLightSavings
        Get
            On Error Resume Next
            Return gDaylightSavings
        End Get
    End Property

    ''' <summary>
    ''' The debug mode is a bit mask. The getter returns the stored mask and the setter records each
    ''' enabled category.
    ''' </summary>
    Public Property DebugMode() As Integer Implements IHSApplication.DebugMode
        Get
            Return gDebug
        End Get
        Set(ByVal Value As Integer)
            Console.WriteLine("Setting debug mode to " & Value.ToString)
            Dim s As String = ""
            ' For each set bit, the category name is appended to s and three banner lines are
            ' written to the debug log under that bit. For example, Value 6 (2 + 4) gives s =
            ' "Events Conditions ".
            If (Value And 1) = 1 Then s &= "Scripts "
            If (Value And 1) = 1 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 1, True, False, False, False, False)
            If (Value And 1) = 1 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 1, True, False, False, False, False)
            If (Value And 1) = 1 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 1, True, False, False, False, False)
            If (Value And 2) = 2 Then s &= "Events "
            If (Value And 2) = 2 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 2, True, False, False, False, False)
            If (Value And 2) = 2 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 2, True, False, False, False, False)
            If (Value And 2) = 2 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 2, True, False, False, False, False)
            If (Value And 4) = 4 Then s &= "Conditions "
            If (Value And 4) = 4 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 4, True, False, False, False, False)
            If (Value And 4) = 4 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 4, True, False, False, False, False)
            If (Value And 4) = 4 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 4, True, False, False, False, False)
            If (Value And 8) = 8 Then s &= "Status_Change "
            If (Value And 8) = 8 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 8, True, False, False, False, False)
            If (Value And 8) = 8 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 8, True, False, False, False, False)
            If (Value And 8) = 8 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 8, True, False, False, False, False)
            If (Value And 16) = 16 Then s &= "Procedure_Trace "
            If (Value And 16) = 16 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 16, True, False, False, False, False)
            If (Value And 16) = 16 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 16, True, False, False, False, False)
            If (Value And 16) = 16 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 16, True, False, False, False, False)
            If (Value And 128) = 128 Then s &= "Plug-In_Calls "
            If (Value And 128) = 128 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 128, True, False, False, False, False)
            If (Value And 128) = 128 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 128, True, False, False, False, False)
            If (Value And 128) = 128 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 128, True, False, False, False, False)
            If (Value And 256) = 256 Then s &= "Database_Activity "
            If (Value And 256) = 256 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 256, True, False, False, False, False)
            If (Value And 256) = 256 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 256, True, False, False, False, False)
            If (Value And 256) = 256 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 256, True, False, False, False, False)
            If (Value And 512) = 512 Then s &= "Server_Activity "
            If (Value And 512) = 512 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 512, True, False, False, False, False)
            If (Value And 512) = 512 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 512, True, False, False, False, False)
            If (Value And 512) = 512 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 512, True, False, False, False, False)
            If (Value And 1024) = 1024 Then s &= "Voice Recognition "
            If (Value And 1024) = 1024 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 1024, True, False, False, False, False)
            If (Value And 1024) = 1024 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 1024, True, False, False, False, False)
            If (Value And 1024) = 1024 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 1024, True, False, False, False, False)
            If (Value And 2048) = 2048 Then s &= "JSON "
            If (Value And 2048) = 2048 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 2048, True, False, False, False, False)
            If (Value And 2048) = 2048 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 2048, True, False, False, False, False)
            If (Value And 2048) = 2048 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 2048, True, False, False, False, False)
            ' Bit 64 is tested after bit 2048, so its name appears in s after "JSON ". Bit 32 has
            ' no test here: it is stored in gDebug but adds no name or banner.
            If (Value And 64) = 64 Then s &= "THREADPOOL "
            If (Value And 64) = 64 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 64, True, False, False, False, False)
            If (Value And 64) = 64 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 64, True, False, False, False, False)
            If (Value And 64) = 64 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 64, True, False, False, False, False)
            If (Value And 4096) = 4096 Then s &= "EMAIL "
            If (Value And 4096) = 4096 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 4096, True, False, False, False, False)
            If (Value And 4096) = 4096 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 4096, True, False, False, False, False)
            If (Value And 4096) = 4096 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 4096, True, False, False, False, False)
            If (Value And 8192) = 8192 Then s &= "EMAIL "
            If (Value And 8192) = 8192 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 4096, True, False, False, False, False)
            If (Value And 8192) = 8192 Then SyvoNia.Global_Utils.WriteDebugLog("=========== STARTED ===========", 4096, True, False, False, False, False)
            If (Value And 8192) = 8192 Then SyvoNia.Global_Utils.WriteDebugLog("===============================", 4096, True, False, False, False, False)
            ' The mask is stored only after all banners are written, and the summary of the named
            ' categories is then sent to the monitor log.
            gDebug = Value
            SyvoNia.Global_Utils.WriteMon("System", "Current debug events set: " & s, "", 0, "HomeSeer", 0, True, 0, 0)
        End Set
    End Property

    ''' <summary>
    ''' Decrypts encrypted data
    ''' </summary>
    ''' <param name="sToDecrypt">Encrypted data as returned by EncryptString</param>
    ''' <param name="sPassword">Password to use for decryption</param>
    ''' <param name="KeyModifier">KeyModifier to use for decryption</param>
    ''' <returns>Decrypted data or Nothing if decryption failed</returns>
    ''' <remarks></remarks>
    Function DecryptString(sToDecrypt As String, sPassword As String, Optional KeyModifier As String = "") As String Implements IHSApplication.DecryptString
        ' Delegates to CryptoAPI.DecryptData, passing the password, the key modifier (empty by
        ' default) and an empty final argument.
        Return CryptoAPI.DecryptData(sToDecrypt, sPassword, KeyModifier, "")
    End Function

    ''' <summary>
    ''' Delays a trigger
    ''' </summary>
    ''' <param name="secs">Number of seconds to delay</param>
    ''' <param name="evname">The event name to delay</param>
    ''' <remarks>The event will be triggered in the specified number of seconds</remarks>
    Public Sub DelayTrigger(ByVal secs As Integer, ByVal evname As String) Implements IHSApplication.DelayTrigger
        ' An empty event name exits at once. Otherwise the event is found by name and its
        ' reference is passed to DelayTriggerLocal with the given seconds.
        If Global_Utils.StringIsNullOrEmpty(evname) Then Exit Sub
        Dim ev As EventClass = Nothing
        Try
            Try
                ' A failed lookup counts as an unknown event, which returns without a message.
                ' Only exceptions from the delay call itself reach the monitor log.
                ev = EventManager.GetEvent(evname)
            Catch ex As Exception
                ev = Nothing
            End Try
            If ev Is Nothing = False Then
                Trigger.DelayTriggerLocal(secs, ev.evRef)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in DelayTrigger: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the device is found and RemoveDeviceFromHomeSeer reports success. A
    ''' missing device, a False result or any exception returns False.
    ''' </summary>
    Public Function DeleteDevice(ByVal ref As Integer) As Boolean Implements IHSApplication.DeleteDevice
        Try
            Dim dv As DeviceClass = Nothing
            Try
                dv = CType(DeviceListSync.Item("K" & ref.ToString), DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then Return False
            Try
                If Global_Utils.RemoveDeviceFromHomeSeer(dv) = True Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes the event's database record first and then removes the event from EventManager. An
    ''' unknown name exits without action, and exceptions are written to the monitor log.
    ''' </summary>
    Public Sub DeleteEvent(ByVal evname As String) Implements IHSApplication.DeleteEvent
        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(evname)
            If ev Is Nothing Then
                Dim evReference As Integer
                ev = EventManager.GetEvent(evname)
                If ev Is Nothing Then Exit Sub
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DBDelete_Event, ev, ev.evRef)
                evReference = ev.evRef
                EventManager.RemoveEvent(ev.evRef)
            Else
                Dim evReference As Integer = ev.evRef
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DBDelete_Event, ev, ev.evRef)
                EventManager.RemoveEvent(ev.evRef)
            End If
        Catch ex As Exception
            WriteMon("Error", "DeleteEvent error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes by reference without looking the event up first. The database call gets Nothing for
    ''' the event, and any exception from either step is swallowed.
    ''' </summary>
    Public Sub DeleteEventByRef(ByVal evRef As Integer) Implements IHSApplication.DeleteEventByRef, IHsController.DeleteEventByRef
        Try
            AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DBDelete_Event, Nothing, evRef)
            EventManager.RemoveEvent(evRef)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes every device whose interface name and instance match the arguments after trimming,
    ''' without regard to case.
    ''' </summary>
    Public Sub DeleteIODevices(ByVal pluginName As String, ByVal pluginInstance As String) Implements IHSApplication.DeleteIODevices
        Dim dv As DeviceClass = Nothing
        Dim found As Boolean = False
        Try
            If DeviceListSync.Count = 0 Then
                Exit Sub
            End If
' After each removal, control jumps back here and starts a fresh enumeration from the first
' device. The loop therefore ends only when a full pass finds no match, or when the device list
' becomes empty.
nextt:
            Dim denum As clsDeviceEnumeration = Global_Utils.DV_Request(DeviceList_Request.All, "")
            While denum.Finished = False
                dv = denum.GetNext
                If dv Is Nothing Then
                    Continue While
                End If
                Try
                    ' Both comparisons are trimmed and lower-cased, so "MyPlugin " and "myplugin"
                    ' count as the same interface name.
                    If dv.HSInterface.Trim.ToLower = pluginName.Trim.ToLower And dv.HSInterfaceInstance.Trim.ToLower = pluginInstance.Trim.ToLower Then
                        Try
                            Global_Utils.RemoveDeviceFromHomeSeer(dv)
                        Catch ex As Exception
                            ' If a removal throws, that device is skipped and the current
                            ' enumeration carries on instead of restarting.
                            Continue While
                        End Try
                        If DeviceListSync.Count = 0 Then
                            Exit Sub
                        End If
                        GoTo nextt
                    End If
                Catch ex As Exception

                End Try
            End While
        Catch ex As Exception
            WriteMon("Error", "DeleteIODevices error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when the device count cannot be read, so callers can tell a failure from an empty
    ''' list.
    ''' </summary>
    Public ReadOnly Property DeviceCount() As Integer Implements IHSApplication.DeviceCount, IHsController.DeviceCount
        Get
            Dim Count As Integer = -1
            Try
                Count = DeviceListSync.Count
            Catch ex As Exception

            End Try
            Return Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the reference of the first device whose HSmvarAddress equals the given address after
    ''' trimming, with case compared only when CaseSensitive is set. A null or blank address, a
    ''' missing enumeration or no match returns -1.
    ''' </summary>
    Public Function DeviceExistsAddress(ByVal Address As String, ByVal CaseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddress
        Dim dv As DeviceClass = Nothing
        Dim et As clsDeviceEnumeration = Nothing
        If Address Is Nothing Then Return -1
        If Address.Trim = "" Then Return -1
        et = Global_Utils.DV_Request(DeviceList_Request.All, "")
        If et Is Nothing Then Return -1
        While et.Finished = False
            dv = et.GetNext
            If dv Is Nothing Then Continue While
            If dv.HSmvarAddress Is Nothing Then dv.HSAddress = ""
            If CaseSensitive Then
                If dv.HSmvarAddress.Trim = Address.Trim Then Return dv.HSRef
            Else
                If dv.HSmvarAddress.Trim.ToLower = Address.Trim.ToLower Then Return dv.HSRef
            End If
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Works like DeviceExistsAddress but compares the HSAddress property, and also replaces a null
    ''' HSCode with an empty string before comparing.
    ''' </summary>
    Public Function DeviceExistsAddressFull(ByVal Address As String, ByVal CaseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddressFull
        Dim dv As DeviceClass = Nothing
        Dim et As clsDeviceEnumeration = Nothing
        If Address Is Nothing Then Return -1
        If Address.Trim = "" Then Return -1
        et = Global_Utils.DV_Request(DeviceList_Request.All, "")
        If et Is Nothing Then Return -1
        While et.Finished = False
            dv = et.GetNext
            If dv Is Nothing Then Continue While
            If dv.HSmvarAddress Is Nothing Then dv.HSAddress = ""
            If dv.HSCode Is Nothing Then dv.HSCode = ""
            If CaseSensitive Then
                If dv.HSAddress.Trim = Address.Trim Then Return dv.HSRef
            Else
                If dv.HSAddress.Trim.ToLower = Address.Trim.ToLower Then Return dv.HSRef
            End If
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Returns the reference of the first device whose code matches. It first tries a
    ''' case-insensitive whole-code match, then an enumerated match: the same first letter plus an
    ''' equal positive number. For example, "A05" does not equal "a5", but both give the letter "a"
    ''' and the number 5, so they match.
    ''' </summary>
    Public Function DeviceExistsCode(ByVal Code As String) As Integer Implements IHSApplication.DeviceExistsCode
        Dim dv As DeviceClass = Nothing
        Dim et As clsDeviceEnumeration = Nothing
        If Code Is Nothing Then Return -1
        If Code.Trim = "" Then Return -1
        Dim enumtostring As String
        Dim num As Integer
        Dim trdnum As String
        Dim trdenum As String
        Try
            ' Keeps the lower-cased first character of the query as the letter to match.
            enumtostring = Code.Trim.Substring(0, 1).ToLower
        Catch ex As Exception
            enumtostring = ""
        End Try
        Try
            ' The rest of the query must convert to an integer. A one-character code such as "A",
            ' or a non-numeric rest, gives 0, which turns enumerated matching off.
            trdnum = Convert.ToInt32(Code.Trim.Substring(1).Trim)
        Catch ex As Exception
            trdnum = 0
        End Try
        et = Global_Utils.DV_Request(DeviceList_Request.All, "")
        If et Is Nothing Then Return -1
        While et.Finished = False
            dv = et.GetNext
            If dv Is Nothing Then Continue While
            ' A null device code is replaced with an empty string on the device itself before it
            ' is compared.
            If dv.HSCode Is Nothing Then dv.HSCode = ""
            If dv.HSCode.Trim.ToLower = Code.Trim.ToLower Then Return dv.HSRef
            ' Enumerated code matching
            Try
                trdenum = dv.HSCode.Trim
                If trdenum.Length > 0 Then
                    trdenum = trdenum.Substring(0, 1).ToLower
                Else
                    trdenum = ""
                End If
            Catch ex As Exception
                trdenum = ""
            End Try
            num = 0
            Try
                ' The device number is taken only when the part after the first character is
                ' numeric; otherwise it stays 0.
                If dv.HSCode.Trim <> "" Then
                    If IsNumeric(dv.HSCode.Trim.Substring(1).Trim) Then
                        num = Convert.ToInt32(dv.HSCode.Trim.Substring(1).Trim)
                    End If
                End If
            Catch ex As Exception
                num = 0
            End Try
            ' The enumerated match runs only when the query has a letter and a positive number. A
            ' device code like "a0" can therefore never match this way.
            If Not String.IsNullOrEmpty(enumtostring.Trim) AndAlso (trdnum > 0) Then
                If (enumtostring = trdenum) AndAlso (trdnum = num) Then Return dv.HSRef
            End If
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Returns true if the specified device exists
    ''' </summary>
    ''' <param name="dvRef">Device reference index integer</param>
    ''' <returns>True or False</returns>
    Public Function DeviceExistsRef(ByVal dvRef As Integer) As Boolean Implements IHSApplication.DeviceExistsRef, IHsController.DoesRefExist
        ' References below 1 are rejected at once, and a lookup exception counts as a missing
        ' device. The same method also serves IHsController.DoesRefExist.
        If dvRef < 1 Then Return False
        Dim dev As DeviceClass = Nothing
        Try
            dev = CType(DeviceListSync.Item("K" & dvRef.ToString), DeviceClass)
        Catch ex As Exception
            dev = Nothing
        End Try
        If dev Is Nothing Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The code is resolved through DeviceExistsCode, so the same whole-code or enumerated matching
    ''' applies. When no device is found, the default Date value is returned.
    ''' </summary>
    Public Function DeviceLastChange(ByVal Code As String) As Date Implements IHSApplication.DeviceLastChange
        Dim dev As DeviceClass = Nothing
        Dim Cdev As Integer = DeviceExistsCode(Code)
        If Cdev > 0 Then
            Try
                dev = CType(DeviceListSync.Item("K" & Cdev.ToString), DeviceClass)
            Catch ex As Exception
                dev = Nothing
            End Try
            If dev Is Nothing = False Then
                Return dev.HSLast_Change
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the last change time directly by reference. A reference below 1 or a missing device
    ''' returns the default Date value.
    ''' </summary>
    Public Function DeviceLastChangeRef(ByVal dvRef As Integer) As Date Implements IHSApplication.DeviceLastChangeRef
        If dvRef > 0 Then

            Dim dev As DeviceClass = Nothing
            Try
                dev = CType(DeviceListSync.Item("K" & dvRef.ToString), DeviceClass)
            Catch ex As Exception
                dev = Nothing
            End Try
            If dev Is Nothing = False Then
                Return dev.HSLast_Change
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Given a device reference index returns the device name
    ''' </summary>
    ''' <param name="dvRef">The device reference index</param>
    ''' <returns>The name of the specified device</returns>
    Public Function DeviceName(ByVal dvRef As Integer) As String Implements IHSApplication.DeviceName
        ' Delegates to the shared DeviceName helper in Global_Utils.
        Return Global_Utils.DeviceName(dvRef)
    End Function

    ''' <summary>
    ''' Sets one integer-valued property, chosen by Prop, on the device. A reference below 1, a Prop
    ''' value outside the enum or a missing device changes nothing.
    ''' </summary>
    Public Sub DeviceProperty_Int(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As Integer)
        If dvRef < 1 Then Exit Sub
        If [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) = False Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            dv = CType(DeviceListSync.Item("K" & dvRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        Select Case Prop
            Case Enums.eDeviceProperty.DeviceReference
                dv.HSRef = Value
            Case Enums.eDeviceProperty.Relationship
                dv.HSRelationship = Value
            Case Enums.eDeviceProperty.Associated_Devices_Add
                ' Value is the associated device reference to add, or in the remove case below, to
                ' remove. The clear case ignores Value.
                dv.HSAssociatedDevice_Add(Value)
            Case Enums.eDeviceProperty.Associated_Devices_Clear
                dv.HSAssociatedDevice_ClearAll()
            Case Enums.eDeviceProperty.Associated_Devices_Remove
                dv.HSAssociatedDevice_Remove(Value)
            Case Enums.eDeviceProperty.LinkedDevice
                dv.HSLinkedDevice = Value
            Case Enums.eDeviceProperty.Interface
            Case Enums.eDeviceProperty.InterfaceInstance
        End Select
    End Sub

End Class
End Namespace

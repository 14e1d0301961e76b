' Serves as the host side of the plugin interfaces, covering plugin connection, web page links,
' license status, device and feature creation, and device lookup in SDK form. Stored devices are
' always reached through DeviceListSync under the key "K" followed by the reference number. The
' creation methods build a DeviceClass with NewDeviceEx, then copy the SDK properties onto the
' stored instance. They link a parent and its features through AssociatedDevices in both
' directions and save each record with Database_Utils.DoDBConfigItem. The read methods convert
' DeviceClass records with Converters. Device-inclusion links are kept in
' Web_Server.gRegDeviceIncLinks, and ordinary feature pages go through gWebServer.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Reflection

Imports Scheduler.Classes
Imports Scheduler.Modules
Imports Scheduler.Util.Devices
Imports System.Threading
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports HomeSeer
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports SyvoNia
Imports SyvoNia.AlvoTra

Imports System.Security.Cryptography
Imports System.Diagnostics

Namespace Scheduler
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeer.PluginSdk.IHsController
    Implements HomeSeerAPI.IHSApplication


    Public Shared RemotePages As New SortedList

    ' identifies an event firing
    Public evref As Integer

    Public gLastX10 As String

    'any user added status change callback strings
    Friend Shared gStatusChangeCBScript As List(Of SyvoNia.Global_Vars2.StatusChangeItem)


    Public Event dummy As dummyEventHandler
    Private gMEDIAFilename As String

    'end added for websocket support
    Private Const MAX_DYN_COM_PORTS As Integer = 8
    ''' <summary>
    ''' Visual Basic array bounds are upper indices, so each of these per-port arrays holds
    ''' MAX_DYN_COM_PORTS + 1 slots, indices 0 through 8.
    ''' </summary>
    Private msbuf(MAX_DYN_COM_PORTS) As String
    Private mscfunc(MAX_DYN_COM_PORTS) As String
    Private mscmode(MAX_DYN_COM_PORTS) As Integer
    Private mscscript(MAX_DYN_COM_PORTS) As String
    Private mscterm(MAX_DYN_COM_PORTS) As String

#Region "Plugin Callback Queue"

    ''' <summary>
    ''' The callback queue can be written by several threads. The AutoResetEvent starts unsignalled,
    ''' so a thread waiting on it blocks until Set is called, and it resets after releasing one
    ''' waiter.
    ''' </summary>
    Public cbqueue As New ConcurrentQueue(Of Object)
    Private cbth As Thread
    Private cbev As New AutoResetEvent(False)
    Private CbQueueFullMessageDisplayed As Boolean


#End Region

#Region "Node Configuration Methods"

    ''' <summary>
    ''' Returns a section from an ini file.
    ''' </summary>
    ''' <param name="section">The name of the section to load, eg "My_Section"</param>
    ''' <param name="fileName">The name of the ini file, eg "Settings.ini"</param>
    ''' <returns>A dict with all key value pairs in the section</returns>
    ''' <remarks>This function is thread safe for reading.</remarks>
    Public Function GetIniSectionDict(section As String, fileName As String) As Dictionary(Of String, String) Implements HomeSeer.PluginSdk.IHsController.GetIniSection
        ' The ini file is always resolved under the Config folder beneath gExePath. A new CiniFile
        ' is made on each call, so callers share no reader state.
        Dim sFileNameAndPath As String = gExePath & "\Config\" & fileName
        Dim oIni = New CiniFile
        oIni.INIFile = sFileNameAndPath
        Return oIni.GetSectionDict(section)
    End Function


#End Region


#Region "FOR PLUGIN INTERFACE"

    ''' <summary>
    ''' Registers a plugin that connects to this host.
    ''' </summary>
    Public Function RegisterPlugin(PluginId As String, PluginName As String) As Boolean Implements HomeSeer.PluginSdk.IHsController.RegisterPlugin


        Try

            ' Nothing becomes an empty string so that Contains and the comparison below cannot
            ' throw, and the name-less log message is used.
            If PluginName Is Nothing Then : PluginName = "" : End If

            ' Keys in gHSPI.tifList are looked up as a name followed by ":" (see
            ' CheckRegistrationStatus). A name containing a colon is refused here, and Exit
            ' Function returns the Boolean default, False.
            If PluginName.Contains(":") Then
                WriteMon("Error", "Plugin cannot connect, plugin name cannot contain "":"". IP:" & CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Function
            End If

            ' CurrentClient is the SCS client making this remote call. Its IPlugin proxy, the
            ' client itself and its IP address are handed to gHSPI so the host can call back into
            ' the plugin.
            Dim plugin As HSCF.Communication.ScsServices.Service.IScsServiceClient = CurrentClient

            gHSPI.AddExePlugin(PluginId, plugin.GetClientProxy(Of HomeSeer.PluginSdk.IPlugin), plugin, plugin.ipaddress)

            If PluginName <> "" Then
                WriteMon("Info", "Plugin " & PluginId & " with instance " & PluginName & " has connected. IP:" & CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            Else

                WriteMon("Info", "Plugin " & PluginId & " has connected. IP:" & CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            ' This is the only path that returns True. Any exception below is logged and the
            ' function falls through returning False.
            Return True

        Catch ex As Exception
            WriteMon("Error", "When plugin attempted to connect: " & ex.Message & " IP:" & CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Function

    ''' <summary>
    ''' Registers a web page to a plug-in
    ''' </summary>
    ''' <param name="PluginId">The name of the plug-in</param>
    ''' <param name="pageFilename">The name of the page</param>
    ''' <param name="LinkText">The test to be displayed for the page link</param>
    Sub RegisterFeaturePage(PluginId As String, pageFilename As String, LinkText As String) Implements HomeSeerAPI.IHSApplication.RegisterFeaturePage, HomeSeer.PluginSdk.IHsController.RegisterFeaturePage
        Try
            ' If no holder is found for the ID, reading ph.PluginName throws, and the empty Catch
            ' drops the registration without logging.
            Dim ph As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(PluginId)
            Dim wfeature As New HomeSeerAPI.WebPageDesc
            ' The link is the plugin ID and page name joined by a slash. For example, "Plugin1"
            ' and "config.html" give "Plugin1/config.html".
            wfeature.link = PluginId & "/" & pageFilename
            wfeature.linktext = LinkText
            wfeature.PluginID = PluginId
            wfeature.plugInName = ph.PluginName

            wfeature.IsJUI = False
            wfeature.JUIPageType = 2

            gWebServer.RegisterLinkEx(wfeature)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Un-registers a web page from a plug-in
    ''' </summary>
    ''' <param name="pluginId">The name of the plug-in associated with the page</param>
    ''' <param name="pageFilename">The name of the web page</param>
    Public Sub UnregisterFeaturePage(pluginId As String, pageFilename As String) Implements HomeSeerAPI.IHSApplication.UnregisterFeaturePage, HomeSeer.PluginSdk.IHsController.UnregisterFeaturePage
        Try
            Dim ph As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(pluginId)
            ' The descriptor is rebuilt with the same link, plugin ID, plugin name and page-type
            ' values as RegisterFeaturePage. Link text is left out.
            Dim wfeature As New HomeSeerAPI.WebPageDesc
            wfeature.link = pluginId & "/" & pageFilename
            wfeature.PluginID = pluginId
            wfeature.plugInName = ph.PluginName
            wfeature.IsJUI = False
            wfeature.JUIPageType = 2
            gWebServer.UnRegisterLink(wfeature)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Registers a web page with a device create/inclusion path
    ''' </summary>
    ''' <param name="pluginId">The plug-in name associated with this page</param>
    ''' <param name="pageFilename">The name of the web page</param>
    ''' <param name="linkText">The test to be displayed for the page link</param>
    Sub RegisterDeviceIncPage(pluginId As String, pageFilename As String, linkText As String) Implements HomeSeerAPI.IHSApplication.RegisterDeviceIncPage, HomeSeer.PluginSdk.IHsController.RegisterDeviceIncPage
        Try
            Dim wfeature As New HomeSeerAPI.WebPageDesc
            wfeature.PluginID = pluginId
            wfeature.link = pluginId & "/" & pageFilename
            wfeature.linktext = linkText
            ' Unlike RegisterFeaturePage, an unknown plugin here does not stop the call.
            ' plugInName is simply left unset.
            Dim plugin As clsPlugInfo = gHSPI.GetCLSPlugin(pluginId)
            If plugin IsNot Nothing Then

                wfeature.plugInName = plugin.PluginName
            End If


            ' Each plugin keeps at most one inclusion link, so registering again replaces the
            ' earlier page.
            If Web_Server.gRegDeviceIncLinks.ContainsKey(pluginId) Then
                Web_Server.gRegDeviceIncLinks(pluginId) = wfeature
            Else
                Web_Server.gRegDeviceIncLinks.Add(pluginId, wfeature)
            End If

            ' The same page is also registered as an ordinary feature page. If that step fails, it
            ' fails silently and only the inclusion link remains.
            RegisterFeaturePage(pluginId, pageFilename, linkText)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Un-registers a web page from a plug-in
    ''' </summary>
    ''' <param name="pluginId">The name of the plug-in associated with the page</param>
    Public Sub UnregisterDeviceIncPage(pluginId As String) Implements HomeSeerAPI.IHSApplication.UnregisterDeviceIncPage, HomeSeer.PluginSdk.IHsController.UnregisterDeviceIncPage
        Try

            ' Only the inclusion link is removed. The feature page that RegisterDeviceIncPage also
            ' added stays registered until UnregisterFeaturePage is called for it.
            If Web_Server.gRegDeviceIncLinks.ContainsKey(pluginId) Then
                Web_Server.gRegDeviceIncLinks.Remove(pluginId)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Function IHsController_GetHSEdition() As HomeSeer.PluginSdk.Constants.editions Implements HomeSeer.PluginSdk.IHsController.GetHSEdition
        ' Maps the legacy edition value onto the SDK editions enum.
        Return HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(GetHSEdition())
    End Function

    Public Function GetLocationsList() As SortedList Implements HomeSeerAPI.IHSApplication.GetLocationsList
        ' SetLocationsList fills all three lists in one pass. This method returns the first list,
        ' GetLocations2List returns the second, and the third is discarded by both.
        Dim locslist As New SortedList
        Dim areaslist As New SortedList
        Dim flist As New SortedList
        ' get new full list of locations
        SetLocationsList(locslist, areaslist, flist, "Any", False)
        Return locslist
    End Function
    Public Function GetLocations2List() As SortedList Implements HomeSeerAPI.IHSApplication.GetLocations2List
        Dim locslist As New SortedList
        Dim areaslist As New SortedList
        Dim flist As New SortedList
        SetLocationsList(locslist, areaslist, flist, "Any", False)
        Return areaslist
    End Function

#End Region

    ''' <summary>
    ''' Check the registration status of a plug-in.
    ''' </summary>
    ''' <param name="piname">Name of the plug-in</param>
    ''' <returns>Registration status of plug-in, or 0 if the plug-in is not found or could not connect to the later versions of HomeSeer</returns>
    Public Function CheckRegistrationStatus(piname As String) As Integer
        ' An unknown plugin name yields 0 before any license lookup is done.
        Dim pi As clsPlugInfo = gHSPI.tifList(piname & ":")
        If pi Is Nothing Then
            CheckRegistrationStatus = 0
            Exit Function
        End If
        If pi.AccessLevel = 1 Then
            CheckRegistrationStatus = 3 'assume reg if admin
            Exit Function
        End If
        ' Status is preset to unlicensed, so if the lookup below throws, the method returns 0
        ' while RegistrationStatus already reads "Unlicensed".
        Dim reg As HomeSeerAPI.Enums.REGISTRATION_MODES = 1 'unlicensed
        pi.RegistrationStatus = "Unlicensed"

        Try
            reg = clsRegister.GetRegistrationStatus(pi.PluginName, False, False, pi.HSOwned, pi.ID)
        Catch ex As Exception
            Return 0
        End Try

        ' The mapping is: ready to register gives 4, registered gives 3, trial gives 2,
        ' unregistered gives 1. Any other mode also gives 1 and keeps the "Unlicensed" text set
        ' above.
        Select Case reg
            Case HomeSeerAPI.Enums.REGISTRATION_MODES.REG_READY_TO_REGISTER
                pi.RegistrationStatus = "Ready to License"
                Return 4
            Case HomeSeerAPI.Enums.REGISTRATION_MODES.REG_REGISTERED
                pi.RegistrationStatus = "Licensed"
                Return 3
            Case HomeSeerAPI.Enums.REGISTRATION_MODES.REG_TRIAL
                pi.RegistrationStatus = "Trial"
                Return 2
            Case HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREG
                pi.RegistrationStatus = "Unlicensed"
                Return 1
            Case Else
                Return 1
        End Select

    End Function

    Public Function CreateDevice(deviceData As HomeSeer.PluginSdk.Devices.NewDeviceData) As Integer Implements HomeSeer.PluginSdk.IHsController.CreateDevice
        ' The new record is fetched again from DeviceListSync by its ref, so every later property
        ' change lands on the stored instance that the database save reads.
        Dim device As DeviceClass = NewDeviceEx(deviceData.Device(EProperty.InterfaceInstance))
        device = DirectCast(DeviceListSync.Item("K" & device.HSRef), DeviceClass)
        device.Version = 4.0R

        ' Each property is set in its own Try, so one bad value does not stop creation.
        ' AssociatedDevices is rebuilt below from the created features, and a DisplayPriority
        ' supplied for the device is ignored.
        For Each i In deviceData.Device
            Try
                If i.Key = EProperty.AssociatedDevices Or
                    i.Key = EProperty.DisplayPriority Then
                    Continue For
                End If

                device.SetPropertyByType(i.Key, i.Value)
            Catch ex As Exception

            End Try
        Next

        ' associatedDevicesHashSet collects the new feature refs for the parent.
        ' actualDeviceHashSet holds only the parent ref and becomes every feature's
        ' AssociatedDevices.
        Dim associatedDevicesHashSet As New HashSet(Of Integer)()
        Dim actualDeviceHashSet As New HashSet(Of Integer)()
        actualDeviceHashSet.Add(device.HSRef)

        ' Priorities follow FeatureData order starting at 1, so three features get 1, 2 and 3.
        Dim counter As Integer = 1 'don't set actual device as primary status device forcefully
        For Each feature In deviceData.FeatureData

            Dim fg As DeviceClass = NewDeviceEx(feature(EProperty.InterfaceInstance))
            associatedDevicesHashSet.Add(fg.HSRef)

            fg = DirectCast(DeviceListSync.Item("K" & fg.HSRef), DeviceClass)
            fg.Version = 4.0R

            ' These two values are set before the feature's own properties are copied. If the
            ' feature data also carries AssociatedDevices or DisplayPriority, Case Else overwrites
            ' them.
            fg.SetPropertyByType(EProperty.AssociatedDevices, actualDeviceHashSet)
            fg.SetPropertyByType(EProperty.DisplayPriority, counter)

            counter += 1

            For Each i In feature

                Select Case i.Key
                    ' Status controls and graphics are attached one at a time by feature ref
                    ' instead of being set as a property.
                    Case EProperty.StatusControls
                        Dim controls As StatusControlCollection = DirectCast(i.Value, StatusControlCollection)
                        For Each Control In controls.Values
                            AddStatusControlToFeature(fg.HSRef, Control)
                        Next
                        Continue For

                    Case EProperty.StatusGraphics
                        Dim graphics As StatusGraphicCollection = DirectCast(i.Value, StatusGraphicCollection)
                        For Each graphic In graphics.Values
                            AddStatusGraphicToFeature(fg.HSRef, graphic)
                        Next
                        Continue For

                    ' Value is set both as a property and as NewDevValue. This loop has no Try, so
                    ' a value CDbl cannot convert throws out of CreateDevice after the parent and
                    ' earlier features already exist.
                    Case EProperty.Value

                        fg.SetPropertyByType(i.Key, i.Value)
                        fg.NewDevValue = CDbl(i.Value)

                    Case Else
                        fg.SetPropertyByType(i.Key, i.Value)

                End Select

            Next

            ' Each feature is saved as soon as it is built. The parent is saved last, once its
            ' AssociatedDevices list is complete.
            Database_Utils.DoDBConfigItem(DBDoWhat.DBDWSave, fg, fg.HSRef)

        Next


        device.SetPropertyByType(EProperty.AssociatedDevices, associatedDevicesHashSet)

        Database_Utils.DoDBConfigItem(DBDoWhat.DBDWSave, device, device.HSRef)


        Return device.HSRef
    End Function

    Public Function CreateFeatureForDevice(featureData As HomeSeer.PluginSdk.Devices.NewFeatureData) As Integer Implements HomeSeer.PluginSdk.IHsController.CreateFeatureForDevice

        ' The feature data must name exactly one parent ref. With zero or several, the exception
        ' is thrown before any record is created.
        Dim actualDeviceHashSet As HashSet(Of Integer) = featureData.Feature(EProperty.AssociatedDevices)

        If actualDeviceHashSet.Count <> 1 Then Throw New Exception("Cannot create feature: A feature can only be associated with one device.")

        Dim feature As DeviceClass = NewDeviceEx(featureData.Feature(EProperty.InterfaceInstance))
        feature = DirectCast(DeviceListSync.Item("K" & feature.HSRef), DeviceClass)
        feature.Version = 4.0R

        For Each i In featureData.Feature

            Select Case i.Key
                Case EProperty.StatusControls
                    Dim controls As StatusControlCollection = DirectCast(i.Value, StatusControlCollection)
                    For Each Control In controls.Values
                        AddStatusControlToFeature(feature.HSRef, Control)
                    Next
                    Continue For

                Case EProperty.StatusGraphics
                    Dim graphics As StatusGraphicCollection = DirectCast(i.Value, StatusGraphicCollection)
                    For Each graphic In graphics.Values
                        AddStatusGraphicToFeature(feature.HSRef, graphic)
                    Next
                    Continue For

                Case EProperty.Value

                    feature.SetPropertyByType(i.Key, i.Value)
                    feature.NewDevValue = CDbl(i.Value)
                    Continue For

                Case Else
                    feature.SetPropertyByType(i.Key, i.Value)
                    Continue For

            End Select

        Next

        ' The parent is linked after the feature is built. DisplayPriority is read after the add,
        ' so a parent that had 3 features gives the new one priority 4, replacing any priority
        ' supplied in the data.
        Dim actualDevice = DirectCast(DeviceListSync.Item("K" & actualDeviceHashSet.First()), DeviceClass)
        actualDevice.HSAssociatedDevice_Add(feature.HSRef)
        feature.SetPropertyByType(EProperty.DisplayPriority, actualDevice.HSAssociatedDevices_Count)

        ' Both records are saved, because the parent's association list changed as well.
        Database_Utils.DoDBConfigItem(DBDoWhat.DBDWSave, feature, feature.HSRef)
        Database_Utils.DoDBConfigItem(DBDoWhat.DBDWSave, actualDevice, actualDevice.HSRef)
        Return feature.HSRef
    End Function

    Public Function IHsController_GetDeviceByRef(ByVal ref As Integer) As HomeSeer.PluginSdk.Devices.HsDevice Implements HomeSeer.PluginSdk.IHsController.GetDeviceByRef
        Try
            Dim device As DeviceClass = Nothing

            ' A missing ref or a record that is not a DeviceClass ends in the Catch, which returns
            ' Nothing instead of throwing.
            device = DirectCast(DeviceListSync.Item("K" & ref.ToString()), DeviceClass)

            Return Converters.ToModernDevice(device)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get a reference to a device by its Address property
    ''' </summary>
    ''' <param name="devAddress">Address of the device. This is plug-in defined (can not be null), must be unique</param>
    ''' <returns>Reference to the device object, or null if not found</returns>
    Public Function GetDeviceByAddress(devAddress As String) As HomeSeer.PluginSdk.Devices.HsDevice Implements HomeSeerAPI.IHSApplication.GetDeviceByAddress
        Try
            ' Both a failed lookup and any exception return Nothing. Unlike GetDeviceByCode,
            ' nothing is logged.
            Dim device = SyvoNia.Global_Utils.GetDeviceByAddress(devAddress)
            If device Is Nothing Then Return Nothing
            Return Converters.ToModernDevice(device)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Get a reference to a device by its Code property
    ''' </summary>
    ''' <param name="devCode">Code of the device. This is plug-in defined (can not be null or empty), must be unique</param>
    ''' <returns>Reference to the device object, or null if not found</returns>
    Public Function GetDeviceByCode(devCode As String) As HomeSeer.PluginSdk.Devices.HsDevice
        Try
            Dim device = SyvoNia.Global_Utils.GetDeviceByCode(devCode)
            ' A missing code is logged only at Debug level, while exceptions are logged as errors.
            ' Both cases return Nothing.
            If device Is Nothing Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"GetDeviceByCode: No device found with code {devCode}")
                Return Nothing
            End If
            Return Converters.ToModernDevice(device)
        Catch ex As Exception
            WriteMon("Error", $"GetDeviceByCode: Error while getting device with code {devCode} : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get a reference to a device by its dev ref
    ''' </summary>
    ''' <param name="devRef">Ref of the device to get</param>
    ''' <returns>Reference to the device object</returns>
    Public Function GetDeviceWithFeaturesByRef(devRef As Integer) As HomeSeer.PluginSdk.Devices.HsDevice Implements HomeSeer.PluginSdk.IHsController.GetDeviceWithFeaturesByRef

        Try

            If PluginDebug Then WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"GetDeviceWithFeaturesByRef - devRef : {devRef}")

            ' Unlike IHsController_GetDeviceByRef, failures in this method are rethrown wrapped in
            ' a new exception instead of returning Nothing.
            Dim hsDeviceClass As DeviceClass = DirectCast(DeviceListSync.Item("K" & devRef.ToString()), DeviceClass)

            Dim device As HomeSeer.PluginSdk.Devices.HsDevice

            Try
                device = Converters.ToModernDevice(hsDeviceClass)
            Catch convex As Exception
                If PluginDebug Then WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"Exception while converting {devRef} to HsDevice : {convex.Message}")
                Throw New Exception($"Error while converting {devRef} to HsDevice : {convex.Message}", convex)
            End Try

            ' Each key is (priority, entries so far), and each value is the feature ref. Item2 is
            ' a running count, so keys are always distinct and Add cannot hit a duplicate. For
            ' features enumerated as A (priority 0), B (2) and C (1), the keys are (0,0), (2,1)
            ' and (1,2), which sorts to A, C, B.
            Dim sortedFeaturesDict As New SortedDictionary(Of Tuple(Of Integer, Integer), Integer)()

            For Each featureRef In device.AssociatedDevices
                Dim hsFeatureClass As DeviceClass

                Try
                    ' A single feature that cannot be found or converted aborts the whole call
                    ' through the rethrow below.
                    hsFeatureClass = DirectCast(DeviceListSync.Item("K" & featureRef.ToString()), DeviceClass)
                    Dim hsFeature As HomeSeer.PluginSdk.Devices.HsFeature = Converters.ToModernFeature(hsFeatureClass)


                    ' A priority of 0 is keyed by the current entry count, so unprioritized
                    ' features keep their enumeration order. Features that end up on the same
                    ' priority keep their enumeration order among themselves.
                    If hsFeature.DisplayPriority = 0 Then
                        sortedFeaturesDict.Add(Tuple.Create(sortedFeaturesDict.Count, sortedFeaturesDict.Count), hsFeature.Ref)
                    Else
                        sortedFeaturesDict.Add(Tuple.Create(CInt(hsFeature.DisplayPriority), sortedFeaturesDict.Count), hsFeature.Ref)
                    End If

                    ' Features are stored in enumeration order. The sorted order appears only in
                    ' FeatureDisplayPriority.
                    device.Features.Add(hsFeature)
                Catch featconvex As Exception
                    If PluginDebug Then WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"Exception while converting {featureRef} to HsFeature : {featconvex.Message}")
                    Throw New Exception($"Error while converting {featureRef} to HsFeature : {featconvex.Message}", featconvex)
                End Try

            Next

            ' SortedDictionary yields values ordered by key, first by priority and then by entry
            ' count.
            device.FeatureDisplayPriority = sortedFeaturesDict.Values.ToList()

            device.RevertChanges()
            If PluginDebug Then WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"GetDeviceWithFeaturesByRef - devRef : {devRef} - found {device.Name}")
            Return device
        Catch ex As Exception
            If PluginDebug Then WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"Exception while executing GetDeviceWithFeaturesByRef - devRef : {devRef} - message : {ex.Message}")
            Throw New Exception($"Exception while executing GetDeviceWithFeaturesByRef - devRef : {devRef} - message : {ex.Message}", ex)
        End Try

    End Function

    Public Function GetAllRefs() As List(Of Integer) Implements HomeSeer.PluginSdk.IHsController.GetAllRefs
        ' Features are included here. GetAllDeviceRefs skips records whose relationship is Child.
        Dim de As clsDeviceEnumeration = DirectCast(GetDeviceEnumerator, clsDeviceEnumeration)
        Dim result As New List(Of Integer)
        Do While Not de.Finished
            Dim device As DeviceClass = de.GetNext
            result.Add(device.HSRef)
        Loop
        Return result
    End Function

    Public Function GetAllDeviceRefs() As List(Of Integer)
        Dim de As clsDeviceEnumeration = DirectCast(Me.GetDeviceEnumerator, clsDeviceEnumeration)
        Dim result As New List(Of Integer)
        Do While Not de.Finished
            Dim device As DeviceClass = de.GetNext()
            If device.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then
                Continue Do
            End If
            result.Add(device.HSRef)
        Loop
        Return result
    End Function

    Public Function GetAllDevices(withFeatures As Boolean) As List(Of HomeSeer.PluginSdk.Devices.HsDevice) Implements HomeSeer.PluginSdk.IHsController.GetAllDevices

        ' reduce the amount of unwanted logging
        ' UPDATE: logging this message at the info level. It is extremely doubtful that any plugin is
        ' calling this 30x/sec in a loop lke 3.x appeared to

        Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Trace, "Plugin", "A plugin has requested a list of all of the devices in HomeSeer")


        ' A device that fails to convert is skipped, and a feature that fails is left out while
        ' its device is kept. Both cases are logged only when PluginDebug is on.
        Dim de As clsDeviceEnumeration = DirectCast(Me.GetDeviceEnumerator, clsDeviceEnumeration)


        Dim hmDevices As New List(Of HomeSeer.PluginSdk.Devices.HsDevice)()

        Do While Not de.Finished

            Dim hsDeviceOrFeatureClass As DeviceClass = de.GetNext()
            If hsDeviceOrFeatureClass.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then
                Continue Do
            End If


            Dim hmDevice As HomeSeer.PluginSdk.Devices.HsDevice
            Try
                hmDevice = Converters.ToModernDevice(hsDeviceOrFeatureClass)
            Catch ex As Exception
                If PluginDebug Then WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"Exception while converting {hsDeviceOrFeatureClass.HSRef} to HsDevice : {ex.Message}")
                Continue Do
            End Try

            ' Features are added in AssociatedDevices order. Unlike GetDeviceWithFeaturesByRef,
            ' this path does not sort them or fill FeatureDisplayPriority.
            If withFeatures Then


                For Each associatedDeviceRef In hmDevice.AssociatedDevices
                    Dim hsFeatureClass As DeviceClass

                    Try
                        hsFeatureClass = DirectCast(DeviceListSync.Item("K" & associatedDeviceRef.ToString()), DeviceClass)
                        hmDevice.Features.Add(Converters.ToModernFeature(hsFeatureClass))
                    Catch featex As Exception
                        If PluginDebug Then WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "Plugin", $"Exception while converting {associatedDeviceRef} to HsFeature : {featex.Message}")
                    End Try

                Next

            End If

            hmDevices.Add(hmDevice)

        Loop


        Return hmDevices
    End Function

End Class

End Namespace

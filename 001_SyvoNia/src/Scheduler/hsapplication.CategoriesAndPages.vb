' Connects plugins and scripts to the host's shared state through the legacy IHSApplication and
' SDK IHsController interfaces. It covers location labels, plugin calls and properties, device
' categories, web pages, logs, speech and event actions. Most SDK members are private adapters
' that call a public member or a helper routine, so the behavior lives in one place. Plugin calls
' check their arguments first, then look up a plugin holder through PluginUtil, log any failure
' with WriteMon and rethrow it as an AggregateException. Category members use the shared
' gCategories with null-conditional access, while RegisterPage and UnregisterPages share the
' RemotePages collection through one key format.
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia
Imports System.Linq
Imports HomeSeer.PluginSdk.Logging
Imports Newtonsoft.Json
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views

Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeer.PluginSdk.IHsController
    Implements IHSApplication

#Region "Proxy Plugin Execution API"
    ''' <summary>
    ''' Both proxy registration members pass an empty string as the second argument, so callers can
    ''' vary only the plugin id.
    ''' </summary>
    Public Sub RegisterProxySpeakPlug(ByVal pluginId As String) Implements IHSApplication.RegisterProxySpeakPlug
        gHSPI.RegisterProxySpeakPlug(pluginId, "")
    End Sub

    Public Sub UnRegisterProxySpeakPlug(ByVal pluginId As String) Implements IHSApplication.UnRegisterProxySpeakPlug
        gHSPI.UnRegisterProxySpeakPlug(pluginId, "")
    End Sub
#End Region

    Private Function HsController_GetAppPath() As String Implements HomeSeer.PluginSdk.IHsController.GetAppPath
        Return FixPath(gExePath)
    End Function

    Public Function SaveImageFile(ByVal imageBytes() As Byte, ByVal destinationFile As String, ByVal overwriteExistingFile As Boolean) As Boolean Implements IHSApplication.SaveImageFile
        Return WriteHTMLImageFile(imageBytes, destinationFile, overwriteExistingFile)
    End Function

    ''' <summary>
    ''' The SDK DeleteImageFile below is private and calls this public wrapper, so both entry points
    ''' reach the same DeleteImageFile routine and a change to one affects both.
    ''' </summary>
    Public Function IHsController_DeleteImageFile(ByVal targetFile As String) As Boolean
        Return DeleteImageFile(targetFile)
    End Function

    Private Function HsController_DeleteImageFile(ByVal targetFile As String) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteImageFile
        Return IHsController_DeleteImageFile(targetFile)
    End Function

    ''' <summary>
    ''' bLocationFirst sets which label counts as first. This member returns the flag as stored,
    ''' while the name and list getters below use it to swap gLocLabel and gLocLabel2.
    ''' </summary>
    Public Function IsLocation1First() As Boolean Implements IHSApplication.IsLocation1First
        IsLocation1First = bLocationFirst
    End Function

    Public Function GetLocation1Name() As String Implements IHSApplication.GetLocation1Name
        GetLocation1Name = gLocLabel
    End Function

    Public Function GetLocation2Name() As String Implements IHSApplication.GetLocation2Name
        GetLocation2Name = gLocLabel2
    End Function

    ''' <summary>
    ''' For example, with bLocationFirst False this returns gLocLabel2 and GetSecondLocationName
    ''' returns gLocLabel, so together the pair always yields both labels.
    ''' </summary>
    Public Function GetFirstLocationName() As String Implements IHSApplication.GetFirstLocationName
        If bLocationFirst Then
            Return gLocLabel
        Else
            Return gLocLabel2
        End If
    End Function

    Public Function GetSecondLocationName() As String Implements IHSApplication.GetSecondLocationName
        If bLocationFirst Then
            Return gLocLabel2
        Else
            Return gLocLabel
        End If
    End Function

    ''' <summary>
    ''' SetLocationsList fills the three SortedList objects in place, since they are reference
    ''' types. GetValueList returns values in sorted key order, and Cast(Of String) turns them into
    ''' strings as the new list is built, so a value that isn't a String throws InvalidCastException
    ''' there.
    ''' </summary>
    Public Function GetFirstLocationList() As List(Of String) Implements IHSApplication.GetFirstLocationList
        Dim lst1 As New SortedList
        Dim lst2 As New SortedList
        Dim lst3 As New SortedList
        SetLocationsList(lst1, lst2, lst3, "Any", False)

        If bLocationFirst Then
            Return New List(Of String)(lst1.GetValueList().Cast(Of String))
        Else
            Return New List(Of String)(lst2.GetValueList().Cast(Of String))

        End If
    End Function

    ''' <summary>
    ''' This mirrors GetFirstLocationList with the same fill but the lst1/lst2 choice reversed, so
    ''' for any bLocationFirst value the two methods return opposite lists.
    ''' </summary>
    Public Function GetSecondLocationList() As List(Of String) Implements IHSApplication.GetSecondLocationList
        Dim lst1 As New SortedList
        Dim lst2 As New SortedList
        Dim lst3 As New SortedList
        SetLocationsList(lst1, lst2, lst3, "Any", False)
        If bLocationFirst Then
            Return New List(Of String)(lst2.GetValueList().Cast(Of String))
        Else
            Return New List(Of String)(lst1.GetValueList().Cast(Of String))
        End If
    End Function

    ''' <summary>
    ''' A null, empty or whitespace id raises ArgumentNullException, even when the value is not
    ''' null. An id with no registered plugin raises KeyNotFoundException rather than returning an
    ''' empty version.
    ''' </summary>
    Public Function GetPluginVersionById(ByVal plugId As String) As String Implements IHSApplication.GetPluginVersionById
        If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException("plugId")

        Dim clsp = gHSPI.GetCLSPlugin(plugId)
        If clsp Is Nothing Then Throw New KeyNotFoundException($"A plugin with the ID {plugId} was not found in the list of installed plugins")

        Return clsp.PlugVersion
    End Function

    ''' <summary>
    ''' This matches GetPluginVersionById but finds the plugin through GetCLSPluginByName. Blank
    ''' names and unknown plugins throw the same exceptions.
    ''' </summary>
    Public Function GetPluginVersionByName(ByVal plugName As String) As String Implements IHSApplication.GetPluginVersionByName
        If String.IsNullOrWhiteSpace(plugName) Then Throw New ArgumentNullException("plugName")

        Dim clsp = gHSPI.GetCLSPluginByName(plugName)
        If clsp Is Nothing Then Throw New KeyNotFoundException($"A plugin with the name {plugName} was not found in the list of installed plugins")

        Return clsp.PlugVersion
    End Function

    Public Function PluginFunction(ByVal plugId As String, ByVal procName As String, ByVal params() As Object) As Object Implements IHSApplication.PluginFunction
        ' These argument checks sit outside the Try, so their ArgumentNullException reaches the
        ' caller as it is. Everything after, including the KeyNotFoundException for an unknown id,
        ' is logged and wrapped.
        If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException("plugId")
        If String.IsNullOrWhiteSpace(procName) Then Throw New ArgumentNullException("procName")


        Try
            Dim ph As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(plugId)
            If ph Is Nothing Then Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
            Return ph?.PluginFunction(procName, params)
        Catch ex As Exception
            ' params may be Nothing. If(params?.Length, 0) then reports 0 parameters instead of
            ' throwing a second exception inside the handler.
            WriteMon(ELogType.Error, plugId, $"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}")
            ' The original exception becomes InnerException, so callers that need the cause must
            ' unwrap the AggregateException.
            Throw New AggregateException($"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}", ex)
        End Try

    End Function

    Public Function LegacyPluginFunction(ByVal plugName As String, ByVal plugInstance As String, ByVal procName As String, ByVal params() As Object) As Object Implements IHSApplication.LegacyPluginFunction
        If String.IsNullOrWhiteSpace(plugName) Then Throw New ArgumentNullException("plugName")
        If String.IsNullOrWhiteSpace(procName) Then Throw New ArgumentNullException("procName")

        Try
            ' This calls the four-argument PluginFunction overload, which finds the plugin by name
            ' and instance instead of by id. A failure there is logged under plugName and wrapped
            ' again.
            Return Me.PluginFunction(plugName, plugInstance, procName, params)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugName, $"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}")
            Throw New AggregateException($"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}", ex)
        End Try
    End Function

    Public Function LegacyPluginPropertyGet(ByVal plugName As String, ByVal plugInstance As String, ByVal propName As String) As Object Implements IHSApplication.LegacyPluginPropertyGet
        Try
            ' No argument checks are made here, so blank names go straight to the four-argument
            ' PluginPropertyGet overload. Any failure comes back logged and wrapped in an
            ' AggregateException.
            Return Me.PluginPropertyGet(plugName, plugInstance, propName, Nothing)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugName, $"LegacyPluginPropertyGet: Error while getting property with the name {propName} from the plugin with name {plugName} : {ex.Message}")
            Throw New AggregateException($"LegacyPluginPropertyGet: Error while getting property with the name {propName} from the plugin with name {plugName} : {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Gets a property value from a plugin if it has a getter and the property is found
    ''' </summary>
    ''' <param name="plugId">The plugin ID</param>
    ''' <param name="propName">The name of the property</param>
    ''' <returns>The property value</returns>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="AggregateException">Thrown if there was an error retrieving the property</exception>
    Public Function PluginPropertyGet(ByVal plugId As String, ByVal propName As String) As Object Implements IHSApplication.PluginPropertyGet
        ' This follows the PluginFunction pattern: blank arguments throw unwrapped, and lookup or
        ' getter failures are logged under the plugin id and rethrown wrapped.
        If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException("plugId")
        If String.IsNullOrWhiteSpace(propName) Then Throw New ArgumentNullException("propName")

        Try
            Dim ph As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(plugId)
            If ph Is Nothing Then Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
            Return ph?.PluginPropertyGet(propName, Nothing)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugId, $"PluginPropertyGet: Error while getting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}")
            Throw New AggregateException($"PluginPropertyGet: Error while getting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Sets a property value in a plugin if it has a setter and the property is found
    ''' </summary>
    ''' <param name="plugId">The plugin ID</param>
    ''' <param name="propName">The name of the property</param>
    ''' <param name="propValue">The value to set the property to</param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="AggregateException">Thrown if there was an error setting the property</exception>
    Public Sub PluginPropertySet(ByVal plugId As String, ByVal propName As String, ByVal propValue As Object) Implements IHSApplication.PluginPropertySet
        ' Success returns nothing, so a caller learns of an unknown plugin or a failing setter
        ' only through the AggregateException raised in the handler.
        If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException("plugId")
        If String.IsNullOrWhiteSpace(propName) Then Throw New ArgumentNullException("propName")


        Try
            Dim ph As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(plugId)
            If ph Is Nothing Then Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
            If ph Is Nothing Then
                Return
            End If
            ph.PluginPropertySet(propName, propValue)
        Catch ex As Exception
            WriteMon(ELogType.Error, plugId, $"PluginPropertySet: Error while setting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}")
            Throw New AggregateException($"PluginPropertySet: Error while setting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}", ex)
        End Try
    End Sub

    Public Function IHsController_ReplaceVariables(ByVal strIn As String) As String
        Return ReplaceVariables(strIn)
    End Function

    ''' <summary>
    ''' ReplaceVariables runs along a chain: this private SDK member calls the public wrapper above,
    ''' which calls ReplaceVariables, which calls ReplacementVariables with False as its second
    ''' argument.
    ''' </summary>
    Private Function HsController_ReplaceVariables(ByVal strIn As String) As String Implements HomeSeer.PluginSdk.IHsController.ReplaceVariables
        Return IHsController_ReplaceVariables(strIn)
    End Function

    ''' <summary>
    ''' The SDK members from here through IsScriptRunning pass their arguments unchanged to the
    ''' unprefixed routines of the same name. Change behavior in those routines, not in these
    ''' adapters.
    ''' </summary>
    Private Sub HsController_PlayWavFile(ByVal FileName As String, ByVal Host As String, ByVal Wait As Boolean) Implements HomeSeer.PluginSdk.IHsController.PlayWavFile
        PlayWavFile(FileName, Host, Wait)
    End Sub

    Private Sub HsController_SetVolume(ByVal level As Integer, ByVal Host As String) Implements HomeSeer.PluginSdk.IHsController.SetVolume
        SetVolume(level, Host)
    End Sub

    ''' <summary>
    ''' The legacy name IsMediaPlaying maps onto the MEDIAIsPlaying routine, with host passed
    ''' through as given.
    ''' </summary>
    Public Function IsMediaPlaying(ByVal host As String) As Boolean Implements IHSApplication.IsMediaPlaying
        Return MEDIAIsPlaying(host)
    End Function

    Private Function HsController_GetVolume(ByVal Host As String) As Integer Implements HomeSeer.PluginSdk.IHsController.GetVolume
        Return GetVolume(Host)
    End Function

    Private Sub HsController_ShutDown() Implements HomeSeer.PluginSdk.IHsController.ShutDown
        ShutDown()
    End Sub

    Private Sub HsController_RestartSystem() Implements HomeSeer.PluginSdk.IHsController.RestartSystem
        RestartSystem()
    End Sub

    ''' <summary>
    ''' Tell the Windows OS to shut down the server
    ''' </summary>
    Private Sub HsController_WindowsShutdownSystem() Implements HomeSeer.PluginSdk.IHsController.WindowsShutdownSystem
        WindowsShutdownSystem()
    End Sub
    ''' <summary>
    ''' Tell the Windows OS to reboot the server
    ''' </summary>
    Private Sub HsController_WindowsRebootSystem() Implements HomeSeer.PluginSdk.IHsController.WindowsRebootSystem
        WindowsRebootSystem()
    End Sub

    ''' <summary>
    ''' Tell the Windows OS to log the current user off
    ''' </summary>
    Private Sub HsController_WindowsLogoffSystem() Implements HomeSeer.PluginSdk.IHsController.WindowsLogoffSystem
        WindowsLogoffSystem()
    End Sub
    Private Function HsController_RunScript(ByVal scr As String, ByVal Wait As Boolean, ByVal SingleInstance As Boolean) As Object Implements HomeSeer.PluginSdk.IHsController.RunScript
        Return RunScript(scr, Wait, SingleInstance)
    End Function

    Private Function HsController_RunScriptFunc(ByVal scr As String, ByVal func As String, ByVal param As Object, ByVal Wait As Boolean, ByVal SingleInstance As Boolean) As Object Implements HomeSeer.PluginSdk.IHsController.RunScriptFunc
        Return RunScriptFunc(scr, func, param, Wait, SingleInstance)
    End Function

    Private Function HsController_IsScriptRunning(ByVal scr As String) As Boolean Implements HomeSeer.PluginSdk.IHsController.IsScriptRunning
        Return IsScriptRunning(scr)
    End Function

    ''' <summary>
    ''' When gCategories is unset this returns an empty string. The getters below return Nothing in
    ''' that case instead.
    ''' </summary>
    Public Function CreateCategory(ByVal name As String, ByVal image As String) As String Implements IHSApplication.CreateCategory
        If (gCategories IsNot Nothing) Then
            Return gCategories.AddCategoryByName(name, image)
        Else
            Return ""
        End If
    End Function

    Public Function GetAllCategories() As Dictionary(Of String, String) Implements IHSApplication.GetAllCategories
        ' Every step uses ?., so an unset gCategories or an unknown id yields Nothing here and in
        ' the next three getters rather than throwing.
        Return gCategories?.GetAllCategoriesByID()
    End Function

    Public Function GetCategoryNameById(ByVal id As String) As String Implements IHSApplication.GetCategoryNameById
        Return gCategories?.GetCategoryByGUID(id)?.Name
    End Function

    Public Function GetCategoryImageById(ByVal id As String) As String Implements IHSApplication.GetCategoryImageById
        Return gCategories?.GetCategoryByGUID(id)?.image
    End Function

    Public Function GetRefsByCategoryId(ByVal id As String) As List(Of Integer) Implements IHSApplication.GetRefsByCategoryId
        ' ToList copies ExplicitIncludeList into a new list, so changes a caller makes to the
        ' result do not change the category's stored refs.
        Return gCategories?.GetCategoryByGUID(id)?.ExplicitIncludeList?.ToList()
    End Function

    Public Sub SetImageForCategoryById(ByVal id As String, ByVal image As String) Implements IHSApplication.SetImageForCategoryById
        ' The GUID helpers take the new value first and the id last, the reverse of this API's
        ' parameter order. Keep the swap when editing these setters.
        gCategories?.SetImageForCategoryByGUID(image, id)
    End Sub

    Public Sub SetNameForCategoryById(ByVal id As String, ByVal name As String) Implements IHSApplication.SetNameForCategoryById
        gCategories?.SetNameForCategoryByGUID(name, id)
    End Sub

    Public Sub SetRefsForCategoryById(ByVal id As String, ByVal devRefs As List(Of Integer)) Implements IHSApplication.SetRefsForCategoryById
        gCategories?.SetRefsForCategoryByGUID(devRefs, id)
    End Sub

    Public Function AddRefToCategory(ByVal id As String, ByVal devRef As Integer) As List(Of Integer) Implements IHSApplication.AddRefToCategory
        ' The device ref is added first and the list is read after, so the caller sees the refs as
        ' they stand after the change. With gCategories unset, both steps yield Nothing.
        gCategories?.AddCategoryToDeviceByGUID(devRef, id)
        Return GetRefsByCategoryId(id)
    End Function

    Public Function AddRefsToCategory(ByVal id As String, ByVal devRefs As List(Of Integer)) As List(Of Integer) Implements IHSApplication.AddRefsToCategory
        ' Any exception, including the one from a Nothing devRefs list, ends the loop and is
        ' discarded. Refs added before it stay, and the current list is still read back and
        ' returned.
        Try
            For Each devRef As Integer In devRefs
                gCategories?.AddCategoryToDeviceByGUID(devRef, id)
            Next
        Catch ex As Exception

        End Try

        Return GetRefsByCategoryId(id)
    End Function

    Public Function RemoveRefFromCategory(ByVal id As String, ByVal devRef As Integer) As List(Of Integer) Implements IHSApplication.RemoveRefFromCategory
        gCategories?.RemoveCategoryFromDeviceByGUID(devRef, id)
        Return GetRefsByCategoryId(id)
    End Function

    Public Function RemoveRefsFromCategory(ByVal id As String, ByVal devRefs As List(Of Integer)) As List(Of Integer) Implements IHSApplication.RemoveRefsFromCategory
        ' There is no Try here, so a Nothing devRefs or a failing removal reaches the caller. Each
        ' ref goes through RemoveRefFromCategory, which reads the list back, so removing three
        ' refs reads the list four times counting the final read.
        If (gCategories IsNot Nothing) Then
            For Each devRef In devRefs
                RemoveRefFromCategory(id, devRef)
            Next
        End If

        Return GetRefsByCategoryId(id)
    End Function

    Public Sub DeleteCategoryById(ByVal id As String) Implements IHSApplication.DeleteCategoryById
        gCategories?.DeleteCategoryUsingGUID(id)
    End Sub

#Region "CryptoFunctions"

    Private Function HsController_DecryptString(ByVal text As String, ByVal password As String, Optional ByVal keyModifier As String = "") As String Implements HomeSeer.PluginSdk.IHsController.DecryptString
        ' The text, password and keyModifier reach CryptoAPI.DecryptData unchanged. When the
        ' caller omits keyModifier, the optional default is used.
        Return CryptoAPI.DecryptData(text, password, keyModifier, "")
    End Function

#End Region

#Region "GlobalManagement"
    Private Function HsController_CreateVar(ByVal name As String) As String Implements HomeSeer.PluginSdk.IHsController.CreateVar
        ' The variable members in this region pass their arguments unchanged to the matching _Real
        ' routines, so both interfaces share one store of variables.
        Return CreateVar_Real(name)
    End Function

    Private Sub HsController_DeleteVar(ByVal name As String) Implements HomeSeer.PluginSdk.IHsController.DeleteVar
        DeleteVar_Real(name)


    End Sub

    Private Function HsController_GetVar(ByVal name As String) As Object Implements HomeSeer.PluginSdk.IHsController.GetVar
        Return GetVar_Real(name)


    End Function

    Private Function HsController_SaveVar(ByVal name As String, ByVal obj As Object) As String Implements HomeSeer.PluginSdk.IHsController.SaveVar
        Return SaveVar_Real(name, obj)
    End Function

#End Region

    Private Sub HsController_SendEmail(ByVal [to] As String, ByVal from As String, ByVal cc As String, ByVal bcc As String, ByVal subject As String, ByVal message As String, ByVal attach As String) Implements HomeSeer.PluginSdk.IHsController.SendEmail
        SendEmail([to], from, cc, bcc, subject, message, attach)
    End Sub

    ''' <summary>
    ''' One property implements both interfaces, so legacy and SDK callers always see the same
    ''' constant. Changing it changes what both report.
    ''' </summary>
    Public ReadOnly Property APIVersion() As Double Implements IHSApplication.APIVersion, HomeSeer.PluginSdk.IHsController.APIVersion
        Get
            Return 4
        End Get
    End Property

    ''' <summary>
    ''' Returns the highest possible HomeSeer edition license available on this system
    ''' </summary>
    Public Function GetHSEdition() As HomeSeerAPI.Enums.editions Implements IHSApplication.GetHSEdition
        Return (clsRegister.GetHSEdition())
    End Function

    Public Function Connect(ByVal PluginName As String, ByVal InstanceName As String) As Boolean Implements IHSApplication.Connect
        Try
            ' A Nothing instance is turned into an empty string first, so the Contains call and
            ' the later comparison cannot fail on Nothing.
            If InstanceName Is Nothing Then InstanceName = ""
            ' A colon is rejected because pages are registered as page:instance, as RegisterPage
            ' and UnregisterPages show, so a colon inside the instance would make those names
            ' ambiguous.
            If InstanceName.Contains(":") Then
                WriteMon("Error", "Plugin cannot connect, instance name cannot contain "":"". IP:" + Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                ' In a Boolean function Return Nothing yields False, and the same holds at the
                ' end. Callers should see a connection in the plugin list and the log, not in the
                ' return value.
                Return Nothing
            End If
            ' CurrentClient is the client making this call. Its proxy for IAllRemoteAPI, the
            ' client itself and its IP address are handed to gHSPI.AddExePlugin together.
            Dim svc As HSCF.Communication.ScsServices.Service.IScsServiceClient = Me.CurrentClient
            gHSPI.AddExePlugin(PluginName, InstanceName, svc.GetClientProxy(Of IAllRemoteAPI)(), svc, svc.ipaddress)

            If InstanceName <> "" Then
                WriteMon("Info", "Plugin " + PluginName + " with instance " + InstanceName + " has connected. IP:" + Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            Else
                WriteMon("Info", "Plugin " + PluginName + " has connected. IP:" + Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            End If

        Catch ex As Exception
            ' A failure while adding the plugin is only logged with the client IP, and the method
            ' still returns normally.
            WriteMon("Error", "When plugin attempted to connect: " & ex.Message & " IP:" + Me.CurrentClient.ipaddress.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return Nothing
    End Function

    Public Sub SetPageContentType(ByVal pageName As String, ByVal contentType As String) Implements IHSApplication.SetPageContentType
        ' An unregistered page name changes nothing, and any exception during lookup or assignment
        ' is discarded, so the caller gets no signal either way.
        Try
            Dim pb As PageBuilderAndMenu.clsPageBuilder = PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(pageName)
            If pb IsNot Nothing Then
                pb.ContentType = contentType
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The result is an empty string on success and an error text otherwise. For plugin Ab, page
    ''' Setup and instance 2, the page is named Setup:2 and stored under the key Ab, vbCr, Setup,
    ''' vbCr, 2. With no instance the key ends in a vbCr followed by nothing.
    ''' </summary>
    Public Function RegisterPage(ByVal pageName As String, ByVal PluginName As String, ByVal pluginInstance As String) As String Implements IHSApplication.RegisterPage
        Dim regPageName As String = ""
        If pluginInstance <> "" Then
            regPageName = pageName + ":" + pluginInstance
        Else
            regPageName = pageName
        End If
        Dim rp As New proxyPage(regPageName)
        rp.RemAppObj = PluginUtil.GetPlugin(PluginName, pluginInstance).GetInterface()

        Try
            ' Adding a key that already exists throws, and that is reported as a possible
            ' duplicate. The proxyPage is then not stored.
            RemotePages.Add(PluginName + vbCr + pageName + vbCr + pluginInstance, rp)
        Catch
            Return "Error, possible duplicate page being added"
        End Try

        Return ""
    End Function

    Public Shared Sub UnregisterPages(ByVal pluginName As String, ByVal pluginInstance As String)
        ' Removing from RemotePages during For Each would break the enumeration. So after each
        ' removal the code jumps to restart and scans again, and the loop ends only on a full pass
        ' that removes nothing. With k matching pages that makes k+1 passes.
        While True
            Dim md As DictionaryEntry
            For Each md In RemotePages
                ' Keys with no vbCr are skipped. The plugin name is compared ignoring case, but
                ' the instance is compared exactly.
                If CStr(md.Key).Split(vbCr).Count > 1 Then
                    If CStr(md.Key).Split(vbCr)(0).ToLower = pluginName.ToLower Then
                        Dim pageName As String = CStr(md.Key).Split(vbCr)(1)
                        Dim instance As String = ""
                        Try
                            ' A key with only two parts has no third element, and the Catch leaves
                            ' instance empty, so such a page counts as having no instance.
                            instance = CStr(md.Key).Split(vbCr)(2)
                        Catch
                        End Try
                        ' And binds tighter than Or, so this reads as (both empty) Or (instance =
                        ' pluginInstance). For example, an empty pluginInstance removes only pages
                        ' registered with no instance.
                        If pluginInstance = "" And instance = "" Or instance = pluginInstance Then
                            RemotePages.Remove(CStr(md.Key))
                            If instance <> "" Then
                                ' This rebuilds the same page:instance name RegisterPage used, so
                                ' the page builder drops the same entry that was registered.
                                PageBuilderAndMenu.clsPageBuilder.UnRegisterPage(pageName + ":" + instance)
                            Else
                                PageBuilderAndMenu.clsPageBuilder.UnRegisterPage(pageName)
                            End If
                            GoTo restart
                        End If
                    End If
                End If
            Next
            Exit Sub
restart:
        End While
    End Sub

    Public Function GetLog_Date(ByVal StartDate As Date, ByVal EndDate As Date) As HomeSeerAPI.LogEntry() Implements IHSApplication.GetLog_Date
        ' When StartDate is after EndDate this returns Nothing rather than an empty array. The
        ' other overloads pass the range on without this check.
        If StartDate > EndDate Then Return Nothing
        Return GetLogDetail_Real(StartDate, EndDate, "", "", False, -1, -1, True, -1, True).ToLegacyType
    End Function

    Public Function GetLog_Date_Text(ByVal StartDate As Date, ByVal EndDate As Date, ByVal mType As String, ByVal mEntry As String, ByVal mEntry_RegEx As Boolean) As HomeSeerAPI.LogEntry() Implements IHSApplication.GetLog_Date_Text
        ' Each overload sets the GetLogDetail_Real arguments it doesn't expose to the values
        ' GetLog_Date uses: empty type and entry, no regex, -1, -1, True, -1 and True.
        Return GetLogDetail_Real(StartDate, EndDate, mType, mEntry, mEntry_RegEx, -1, -1, True, -1, True).ToLegacyType
    End Function

    Public Function GetLog_Date_Priority(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Priority_Start As Integer, ByVal Priority_End As Integer, ByVal Show_No_Priority As Boolean) As HomeSeerAPI.LogEntry() Implements IHSApplication.GetLog_Date_Priority
        Return GetLogDetail_Real(StartDate, EndDate, "", "", False, Priority_Start, Priority_End, Show_No_Priority, -1, True).ToLegacyType
    End Function

    Public Function GetLog_Date_ErrorCode(ByVal StartDate As Date, ByVal EndDate As Date, ByVal ErrorCode As Integer) As HomeSeerAPI.LogEntry() Implements IHSApplication.GetLog_Date_ErrorCode
        ' This is the only narrow overload that passes False as the last argument, which sits
        ' where GetLog_FullFilter passes ShowAllErrorCode, with ErrorCode set by the caller.
        Return GetLogDetail_Real(StartDate, EndDate, "", "", False, -1, -1, True, ErrorCode, False).ToLegacyType
    End Function

    Public Function GetLog_FullFilter(ByVal StartDate As Date, ByVal EndDate As Date, ByVal mType As String, ByVal mEntry As String, ByVal mEntry_RegEx As Boolean, ByVal Priority_Start As Integer, ByVal Priority_End As Integer, ByVal Show_No_Priority As Boolean, ByVal ErrorCode As Integer, ByVal ShowAllErrorCode As Boolean) As HomeSeerAPI.LogEntry() Implements IHSApplication.GetLog_FullFilter
        Return GetLogDetail_Real(StartDate, EndDate, mType, mEntry, mEntry_RegEx, Priority_Start, Priority_End, Show_No_Priority, ErrorCode, ShowAllErrorCode).ToLegacyType
    End Function

    Public Function IsApplicationRunning(ByVal ApplicationName As String) As Boolean Implements IHSApplication.IsApplicationRunning
        Dim retVal As Boolean
        ' The result of IsEXERunning is returned unchanged. The If only turns it into explicit
        ' True or False.
        retVal = IsEXERunning(ApplicationName)
        If retVal = True Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsSpeakerConnected(Optional ByVal host As String = "", Optional ByVal instance As String = "") As Boolean Implements IHSApplication.IsSpeakerConnected
        ' And does not short-circuit, so RemoteHostsListCount is always called. With host and
        ' instance both empty, any remote host makes this True.
        If host = "" And instance = "" And gSpeech.REMSpeech.RemoteHostsListCount() > 0 Then
            Return True
        End If
        Dim i As Integer
        ' An empty RemoteHostsList array has UBound -1, so the loop is skipped and the method
        ' returns False. Entries match only when valid and when both hostname and instance are
        ' equal ignoring case.
        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
            If clsREMSpeech.RemoteHostsList(i).valid = True Then
                If clsREMSpeech.RemoteHostsList(i).hostname.ToUpper = host.ToUpper And clsREMSpeech.RemoteHostsList(i).instance.ToUpper = instance.ToUpper Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function GenCookieString(ByVal Name As String, ByVal Value As String, Optional ByVal expire As String = "", Optional ByVal path As String = "/") As String Implements IHSApplication.GenCookieString
        ' Cookie building is left to GenCookieString_Real, with False as its fifth argument.
        Return GenCookieString_Real(Name, Value, expire, path, False)
    End Function

    Public Function ReplaceVariables(ByVal StrIn As String) As String Implements IHSApplication.ReplaceVariables
        Return ReplacementVariables(StrIn, False)
    End Function

    Public Function AddDeviceActionToEvent(ByVal evRef As Integer, ByVal CC As HomeSeerAPI.CAPI.CAPIControl) As String Implements IHSApplication.AddDeviceActionToEvent

        ' Problems are returned as message text instead of thrown. An empty string at the end
        ' means the action was added.
        If evRef < 1 Then Return "Bad Event Reference Number"
        If CC Is Nothing Then Return "Bad CAPIControl object"
        If CC.Ref < 1 Then Return "Bad device reference ID in the CAPIControl object"

        Dim EV As EventClass = Nothing

        Try
            EV = EventManager.GetEvent(evRef)
        Catch ex As Exception
            Return "Could not retrieve event: " + ex.Message
        End Try
        If EV Is Nothing Then
            Return "Bad event reference number - could not retrieve event."
        End If

        Dim DCInEv As DeviceClass = Nothing
        Try
            ' Devices are looked up in DeviceListSync under the key "K" plus the reference, so ref
            ' 12 uses key K12. A lookup that throws and one that returns Nothing report the same
            ' message.
            DCInEv = DeviceListSync("K" + CC.Ref.ToString)
        Catch ex As Exception
            Return "Could not retrieve the device using the CAPIControl device reference ID"
        End Try
        If DCInEv Is Nothing Then
            Return "Could not retrieve the device using the CAPIControl device reference ID"
        End If

        Dim nEVA As New EvACT_DEVICE
        Dim nDevAct As New EvACT_DEVICE.clsDevAction
        Try
            nDevAct.ControlLabel = CC.Label
            nDevAct.ControlValue = CC.ControlValue
            nDevAct.dvRef = CC.Ref
            nDevAct.dvString = CC.ControlString

            nEVA.DVAdd(nDevAct)

            nEVA.evRef = evRef
            nEVA.UIMessage = "This action was added using the script command AddDeviceActionToEvent on " & Now.ToShortDateString & " at " & Now.ToLongTimeString
            ' The action joins the first conditional action group of the event. If that group is
            ' absent, indexing throws and the message below is returned.
            EV.ConditionalActions(0).Add(nEVA)
            ' The cache entry is refreshed only after the add succeeds, so a failed add leaves the
            ' cached event as it was.
            Global_UtilsHS4.functions.UpdateSingleEventCacheItem(EV.evRef)
        Catch ex As Exception
            Return "Excepting creating and adding device action to event: " + ex.Message
        End Try

        Return ""
    End Function

    Public Sub AddVoiceCommand(ByVal cmd As String, Optional ByVal host As String = "") Implements IHSApplication.AddVoiceCommand
        ' With On Error Resume Next, any failure in splitting the host, finding hosts or adding
        ' the command skips to the next statement. The caller is never told.
        On Error Resume Next
        Dim h As String = ""
        Dim i As String = ""
        ' SplitHost fills h and i from host, and GetRemoteHost then returns every remote host
        ' matching them. The command is added to each one.
        gSpeech.SplitHost(host, h, i)
        Dim col As Collection = gSpeech.REMSpeech.GetRemoteHost(h, i)
        For Each rh As RemoteHost In col
            rh.vr.AddCustomCommand(cmd)
        Next
    End Sub

    ''' <summary>
    ''' Returns the current value of the gStartingUp variable.
    ''' </summary>
    ''' <returns>True = still starting up, False = startup is complete.</returns>
    ''' <param name="wait">True = wait for startup to complete before returning, False = return immediately.</param>
    Public Function AppStarting(Optional ByVal wait As Boolean = False) As Boolean Implements IHSApplication.AppStarting
        If (wait) Then
            ' A timeout of -1 means the wait never times out, so the caller blocks until
            ' gWaitAppStartingComplete is signaled. True exits the synchronization context before
            ' waiting.
            gWaitAppStartingComplete.WaitOne(-1, True)
        End If
        Return gStartingUp
    End Function

    Public Function BackupDB() As String Implements IHSApplication.BackupDB

    End Function

    ''' <summary>
    ''' Provides the CAPI status for a given device
    ''' </summary>
    ''' <param name="dvRef">The device Reference number</param>
    Public Function CAPIGetStatus(ByVal dvRef As Integer) As HomeSeerAPI.CAPI.ICAPIStatus Implements IHSApplication.CAPIGetStatus
        Return SyvoNia.CAPICode.CAPIGetStatus(dvRef)
    End Function


    ''' <summary>
    ''' Provides the Controls related to a given device
    ''' </summary>
    ''' <param name="dvRef">The device Reference number</param>
    Public Function CAPIGetControl(ByVal dvRef As Integer) As HomeSeerAPI.CAPI.CAPIControl() Implements IHSApplication.CAPIGetControl
        Return CAPIGetControl_Real(dvRef, False)

    End Function

    ''' <summary>
    ''' CAPIGetControl is this same call with SingleRangeEntry fixed at False, so both share
    ''' CAPIGetControl_Real.
    ''' </summary>
    Public Function CAPIGetControlEx(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As HomeSeerAPI.CAPI.CAPIControl() Implements IHSApplication.CAPIGetControlEx
        Return CAPIGetControl_Real(dvRef, SingleRangeEntry)

    End Function
End Class
End Namespace

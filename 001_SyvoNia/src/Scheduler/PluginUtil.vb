' The plugin host's lists of plugin holders (running and pending) and the settings of which plugins load.
Namespace Scheduler
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Module PluginUtil
    ' running plugins, keyed "name:instance"
    Public IOobjs As New SortedList(Of String, AbstractPluginHolder)
    ' plugins started or connected but not yet initialized (CheckInterfaces moves them to IOobjs); a slot is set to Nothing when done
    Public IOobjsPending As New List(Of AbstractPluginHolder)
    Public pluginSetting As clsPluginSetting
    Public pluginSettingInstances As clsPluginSetting

    Public Function IOobjsPendingGet(ByVal id As String) As AbstractPluginHolder
        SyncLock IOobjsPending
            For Each hp As AbstractPluginHolder In IOobjsPending
                If hp IsNot Nothing AndAlso String.Equals(hp.PluginId, id, StringComparison.OrdinalIgnoreCase) Then Return hp
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function IOobjsPendingGet(ByVal name As String, ByVal instance As String) As AbstractPluginHolder
        SyncLock IOobjsPending
            For Each hp As AbstractPluginHolder In IOobjsPending
                If hp IsNot Nothing AndAlso String.Equals(hp.PluginName, name, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(hp.InstanceName, instance, StringComparison.OrdinalIgnoreCase) Then Return hp
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>A running plugin, else one still starting (a plugin registers its pages while it initializes).</summary>
    Public Function GetPluginHolderByID(ByVal id As String) As AbstractPluginHolder
        If String.IsNullOrEmpty(id) Then Return Nothing
        For Each hp As AbstractPluginHolder In IOobjs.Values.ToArray
            If hp IsNot Nothing AndAlso String.Equals(hp.PluginId, id, StringComparison.OrdinalIgnoreCase) Then Return hp
        Next
        Return IOobjsPendingGet(id)
    End Function

    Public Function GetPlugin(ByVal name As String, Optional ByVal instance As String = "") As AbstractPluginHolder
        If name Is Nothing Then Return Nothing
        If instance Is Nothing Then instance = ""
        For Each hp As AbstractPluginHolder In IOobjs.Values.ToArray
            If hp IsNot Nothing AndAlso String.Equals(hp.PluginName, name, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(hp.InstanceName, instance, StringComparison.OrdinalIgnoreCase) Then Return hp
        Next
        Return Nothing
    End Function

    ''' <summary>The links that plugins registered with the web server, as HTML anchors, one a line.</summary>
    Public Function PlugLinks() As String
        Dim sb As New System.Text.StringBuilder
        For Each rl As SyvoNia.Web_Server.RegLinks In SyvoNia.Web_Server.gRegLinks.ToArray
            If rl Is Nothing OrElse rl.wpdObj Is Nothing Then Continue For
            sb.Append("<a href=""/" & rl.wpdObj.link.TrimStart("/"c) & """>" & System.Web.HttpUtility.HtmlEncode(rl.wpdObj.linktext) & "</a><br>")
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' One plugin (and instance) set to load; the list is kept in settings.ini, [Settings] iniEntry = "name:instance,name:instance".
    ''' </summary>
    Public Class clsPluginSetting
        Public pluginName As String = ""
        Public instanceName As String = ""
        Public iniEntry As String = ""

        ''' <summary>A name that can stand in the list: not blank and without the separators "," and ":".</summary>
        Public Shared Function CheckName(ByVal name As String) As Boolean
            If String.IsNullOrEmpty(name) OrElse name.Trim = "" Then Return False
            Return Not (name.Contains(",") OrElse name.Contains(":"))
        End Function

        Public Function GetList() As String
            Return SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", iniEntry, "")
        End Function

        ''' <summary>The entries, all of them or those of one plugin.</summary>
        Public Function Load(Optional ByVal name As String = "") As List(Of clsPluginSetting)
            Dim list As New List(Of clsPluginSetting)
            For Each entry As String In GetList().Split(","c)
                If entry.Trim = "" Then Continue For
                Dim parts() As String = (entry & ":").Split(":"c)
                If name <> "" AndAlso Not String.Equals(parts(0).Trim, name, StringComparison.OrdinalIgnoreCase) Then Continue For
                list.Add(New clsPluginSetting With {.pluginName = parts(0).Trim, .instanceName = parts(1).Trim, .iniEntry = iniEntry})
            Next
            Return list
        End Function

        Private Sub Save(ByVal list As List(Of clsPluginSetting))
            SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", iniEntry, String.Join(",", list.Select(Function(p) p.pluginName & ":" & p.instanceName)))
        End Sub

        Public Function PluginSetToLoad(ByVal name As String, Optional ByVal instance As String = "") As Boolean
            If instance Is Nothing Then instance = ""
            Return Load(name).Any(Function(p) String.Equals(p.instanceName, instance.Trim, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddPlugin(ByVal name As String, ByVal instance As String)
            If instance Is Nothing Then instance = ""
            If Not CheckName(name) OrElse PluginSetToLoad(name, instance) Then Exit Sub
            Dim list As List(Of clsPluginSetting) = Load()
            list.Add(New clsPluginSetting With {.pluginName = name.Trim, .instanceName = instance.Trim})
            Save(list)
        End Sub

        Public Sub RemovePlugin(ByVal name As String, ByVal instance As String)
            If instance Is Nothing Then instance = ""
            Dim list As List(Of clsPluginSetting) = Load()
            list.RemoveAll(Function(p) String.Equals(p.pluginName, name.Trim, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(p.instanceName, instance.Trim, StringComparison.OrdinalIgnoreCase))
            Save(list)
        End Sub

        ''' <summary>True when the plugin runs, connected from elsewhere, without being set to load here.</summary>
        Public Function PluginIsLoadedRemotely(ByVal plug As Classes.clsPlugInfo) As Boolean
            If plug Is Nothing Then Return False
            Dim hp As AbstractPluginHolder = GetPlugin(plug.PluginName, plug.InstanceName)
            Return hp IsNot Nothing AndAlso hp.IsRemotePlugin
        End Function
    End Class
End Module
End Namespace

' Serves a JSON API for plugins and the log. HandleV2Query splits the request link into path
' segments and routes to getlog or getplugins. HandleV2Post passes a posted body to a plugin's
' SaveJuiSettingsPages. getplugins waits for the updater fetch to finish. It then builds Plugin
' and PageHeader objects through GetPlugin and GetPages, which read gHSPI.TifList and the shared
' gJUISettingsPages and gJUIFeaturePages dictionaries, and serializes them with Newtonsoft.Json.
' Both public handlers catch exceptions and answer with a JSON object holding a Response error
' string.
Namespace SyvoNia
Public Class clsJSONV2

  Public Shared Function HandleV2Post(ByRef state As Scheduler.StateObject, ByVal json As String) As String
    Try

      ' The link keeps its leading slash, so "/json/plugins/abc" splits into "", "json",
      ' "plugins", "abc". Index 2 is the resource and index 3 is the plugin id. A shorter link
      ' throws here, and the outer catch turns that into the bad request reply.
      Dim parts() As String = state.Link.ToLower().Split("/")

      Select Case parts(2)
        Case "plugins"
          Dim plugin_id As String = parts(3)
          Dim iplug As HomeSeer.PluginSdk.IPlugin = Nothing
          ' Any exception from the lookup or the save, including a Nothing result from
          ' GetV2PluginByID, is answered with the settings page error.
          Try
            iplug = gHSPI.GetV2PluginByID(plugin_id).GetInterface
            If iplug Is Nothing Then
              Return "{ ""Response"":""Error, plugin ID not found"" }"
            End If
            Dim ret_json As String = iplug.SaveJuiSettingsPages(json)
            Return ret_json
          Catch exn As Exception
            Return "{ ""Response"":""Error, settings page not found"" }"
          End Try
      End Select


    Catch ex As Exception
      Console.WriteLine("Error in HandleV2Post: " & ex.Message)
    End Try
    Return "{ ""Response"":""Error, bad request"" }"
  End Function

  Public Shared Function HandleV2Query(ByRef state As Scheduler.StateObject, ByVal query As String) As String
    Try
      ' Paths are lowercased before routing, so segment matching and ids passed on are lowercase.
      ' For example, "/json/Log/Count?x=1" becomes "log/count".
      Dim req As String = state.Link.ToLower().Replace("/json/", "")
      If req.IndexOf("?") > 0 Then req = req.Substring(0, req.IndexOf("?"))
      Dim parts() As String = req.Split("/")

      Select Case parts(0)
        Case "log"
          Return getlog(state, parts)
        Case "plugins"
          Return getplugins(state, parts)
      End Select

    Catch ex As Exception

    End Try
    Return "{ ""Response"":""Error, bad request"" }"
  End Function


  ''' <summary>
  ''' Only the "count" subrequest is supported. Any other or missing segment yields the log error.
  ''' </summary>
  Private Shared Function getlog(ByRef state As Scheduler.StateObject, parts() As String) As String
    Try
      If UBound(parts) > 0 Then
        If parts(1).ToLower = "count" Then
          Dim li As loginfo = New loginfo
          li.count_with_date_range = gLogSystem.GetDBLogDataMatchCountOnly()
          li.count_total = gLogSystem.GetDBLogDataMatchCount(Date.MaxValue)
          getlog = Newtonsoft.Json.JsonConvert.SerializeObject(li)
          Exit Function
        End If
      End If
    Catch ex As Exception
      Return "{ ""Response"":""Error, with log request"" }"
    End Try
    Return "{ ""Response"":""Error, with log request"" }"
  End Function
  Private Shared Function getplugins(ByRef state As Scheduler.StateObject, parts() As String) As String
    Dim i As Integer
    ' The stopwatch bounds the wait for the updater to 40 seconds, polling every 100 ms.
    Dim swt As New Stopwatch

    Try
      swt.Start()
      WebUIInterfaces.StartUpdaterProcess()
      Do
        Threading.Thread.Sleep(100)
      Loop While WebUIInterfaces.UpdaterFetchInProgress And swt.ElapsedMilliseconds < 40000

      If WebUIInterfaces.UpdaterFetchInProgress Then
        Return "{ ""Response"":""Error, updater timeout"" }"
      End If

      Dim json As String = ""
      Dim settings As New Newtonsoft.Json.JsonSerializerSettings
      settings.DateFormatHandling = Newtonsoft.Json.DateFormatHandling.MicrosoftDateFormat
      Dim id As String = ""
      Dim section As String = ""
      Dim section_id As String = ""

      ' Routing by segment count. "plugins" lists all, "plugins/id" gives one plugin,
      ' "plugins/id/pages" gives its feature page headers, and "plugins/id/settings/x" gives
      ' rendered settings. Any combination not matched falls through to the parsing error at the
      ' end.
      If UBound(parts) > 0 Then
        id = parts(1)
        If UBound(parts) > 1 Then
          section = parts(2)
          If UBound(parts) > 2 Then
            section_id = parts(3)
            Select Case section
              Case "settings", "pages"
                'return page settings here
                Dim pages_json As String = Nothing
                Dim plug As HomeSeer.PluginSdk.IPlugin = Nothing
                Try
                  ' A failed lookup leaves plug as Nothing, which is answered below as page not
                  ' found.
                  plug = gHSPI.GetV2PluginByID(id).GetInterface
                Catch exny As Exception
                  'fine
                End Try
                If section = "settings" Then
                  If Not plug Is Nothing Then
                    pages_json = plug.GetJuiSettingsPages
                    ' The plugin's settings JSON is rendered to HTML, so this reply is HTML rather
                    ' than JSON.
                    Dim fake_ret_json As String = HomeSeer.Jui.Views.SettingsCollection.FromJsonString(pages_json).ToHtml
                    Return fake_ret_json
                  End If
                ElseIf section = "pages" Then
                End If
                If pages_json Is Nothing Then Return "{ ""Response"":""Error, page not found"" }"
                Return "{ ""Response"":""Error,  page ID not found"" }"
              Case Else
            End Select
          Else
            Select Case section
              Case "pages"
                'get all pages for given plugin id here
                Dim pages As ArrayList = GetPages(id, False)
                If pages Is Nothing Then Return "{ ""Response"":""Error, page not found"" }"
                json = Newtonsoft.Json.JsonConvert.SerializeObject(pages, settings)
                Return json
              Case "settings"
                'authenticated users could change their login info if you return that here, otherwise don't
            End Select
          End If

        Else
          Dim plugs As ArrayList = New ArrayList
          For i = 0 To gHSPI.TifList.Count - 1
            Dim plug As Plugin = GetPlugin(i)
            ' id was lowercased with the link, so the comparison ignores case; entries whose info
            ' could not be read are skipped.
            If plug IsNot Nothing AndAlso String.Equals(plug.Id, id, StringComparison.OrdinalIgnoreCase) Then
              json = Newtonsoft.Json.JsonConvert.SerializeObject(plug, settings)
              Return json
            End If
          Next i
          'if here, not found
          Return "{ ""Response"":""Error, plugin ID not found"" }"
        End If
      Else
        'here, no paramaters passed, so list all plugins
        Try
          ' Plugins whose info could not be read come back from GetPlugin as Nothing and serialize
          ' as null entries in the array.
          Dim plugs As ArrayList = New ArrayList
          For i = 0 To gHSPI.TifList.Count - 1
            Dim plug As Plugin = GetPlugin(i)
            plugs.Add(plug)
          Next i
          json = Newtonsoft.Json.JsonConvert.SerializeObject(plugs, settings)
          Return json
        Catch exn As Exception
          Return "{ ""Response"":""Error, getting plugin list:" & exn.Message & """ }"
        End Try


      End If
    Catch ex As Exception

    End Try
    ' Reached when the Try throws or when a path combination matches no branch.
    Return "{ ""Response"":""Error, parsing request:"" }"

  End Function

  ''' <summary>
  ''' Collects page headers for one plugin from either the settings or the feature dictionary.
  ''' Settings keys are compared case-sensitively and feature keys ignore case, so a lowercased id
  ''' from the link can miss settings pages stored with capitals.
  ''' </summary>
  Private Shared Function GetPages(ByVal plugin_id As String, ByVal settings_only As Boolean) As ArrayList
    Dim ret As New ArrayList
    Try
      If settings_only Then
        For Each kvp As KeyValuePair(Of String, Dictionary(Of String, String)) In gJUISettingsPages
          If kvp.Key = plugin_id Then
            For Each kvp2 As KeyValuePair(Of String, String) In kvp.Value
              Dim ph As New PageHeader
              ph.Id = kvp2.Key
              ph.Type = PageType.Settings
              ph.Name = kvp2.Value
              ret.Add(ph)
            Next
          End If
        Next
      Else
        For Each kvp As KeyValuePair(Of String, Dictionary(Of String, String)) In gJUIFeaturePages
          If String.Equals(kvp.Key, plugin_id, StringComparison.OrdinalIgnoreCase) Then
            For Each kvp2 As KeyValuePair(Of String, String) In kvp.Value
              Dim ph As New PageHeader
              ph.Id = kvp2.Key
              ph.Type = PageType.Feature
              ph.Name = kvp2.Value
              ret.Add(ph)
            Next
          End If
        Next
      End If
    Catch ex As Exception
      ' Callers treat Nothing as a failed read and an empty list as no pages.
      Return Nothing
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' Builds the Plugin record for the TifList entry at index. Any exception, such as a bad index or
  ''' unreadable file version, makes the whole record Nothing.
  ''' </summary>
  Private Shared Function GetPlugin(ByVal index As Integer) As Plugin
    Try
      Dim plug As Scheduler.Classes.clsPlugInfo = Nothing
      plug = gHSPI.TifList.GetByIndex(index)
      Dim ret As New Plugin
      ret.Name = plug.PluginName
      ' The version is read from the plugin's file under the executable's path.
      ret.Version = GetVersionInfo(FixPath(Scheduler.Global_Vars2.gExePath & "\" & plug.FileName))
      If Scheduler.PluginUtil.pluginSetting.PluginSetToLoad(plug.PluginName, plug.InstanceName) Then
        ret.IsEnabled = True
      Else
        ret.IsEnabled = False
      End If
      ret.Id = plug.ID
      ' With no settings entry for this id the count stays 0.
      If gJUISettingsPages.ContainsKey(ret.Id) Then ret.SettingsPageCount = gJUISettingsPages(ret.Id).Count
      Dim settings As ArrayList = GetPages(ret.Id, True)
      Dim feature As ArrayList = GetPages(ret.Id, False)
      ' Settings headers come first, then feature headers. For example, 2 settings pages and 1
      ' feature page give Pages three entries with the settings ones first and SettingsPageCount
      ' 2.
      Dim pglist As New List(Of PageHeader)
      If Not settings Is Nothing Then
        For Each dev As PageHeader In settings
          pglist.Add(dev)
        Next
      End If
      If Not feature Is Nothing Then
        For Each dev As PageHeader In feature
          pglist.Add(dev)
        Next
      End If
      ret.Pages = pglist

      Return ret
    Catch ex As Exception
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Reply shape for the log count request. The field names are serialized as they stand.
  ''' </summary>
  Private Class loginfo
    Public count_total As Integer
    Public count_with_date_range As Integer
  End Class

  ''' <summary>
  ''' Record serialized for plugin replies. The JsonProperty names fix the lowercase keys clients
  ''' see.
  ''' </summary>
  Public Class Plugin
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property Id As String = ""

    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String = ""

    <Newtonsoft.Json.JsonProperty("version")>
    Public Property Version As String = ""

    <Newtonsoft.Json.JsonProperty("enabled")>
    Public Property IsEnabled As Boolean

    <Newtonsoft.Json.JsonProperty("settings_page_count")>
    Public Property SettingsPageCount As Integer

    <Newtonsoft.Json.JsonProperty("help_page")>
    Public Property HelpPage As String = ""

    <Newtonsoft.Json.JsonProperty("pages")>
    Public Property Pages As List(Of PageHeader)

  End Class

  ' the page kinds of PageHeader.Type
  Public Class PageType
    Public Const Settings As String = "settings"
    Public Const Feature As String = "feature"
  End Class

  ''' <summary>
  ''' One page entry in Plugin.Pages. GetPages fills Id, Name and Type, leaving Image unset.
  ''' </summary>
  Public Class PageHeader
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property Id As String

    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String

    <Newtonsoft.Json.JsonProperty("type")>
    Public Property Type As String

    <Newtonsoft.Json.JsonProperty("image")>
    Public Property Image As String

  End Class

End Class
End Namespace

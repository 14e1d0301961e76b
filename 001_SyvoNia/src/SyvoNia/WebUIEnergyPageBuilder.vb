' Serves an energy-history web page with three tabs: one to display a saved graph with statistics,
' one to edit single graph layers, and one to edit graphs that combine layers and devices. GetPage
' returns a shell whose loader fetches the page again with realpage=yes, and GetPageReal builds
' the tabs through BuildContent. Later browser events arrive in postBackProc, which updates the
' shared Graph and GraphData fields and queues rebuilt HTML fragments in divToUpdate. Slow
' requests are run in two passes: the request is stored, a wait overlay is shown, and the
' overlay's own postback replays the stored request. Images come from CreateGraph, which styles a
' pane and has GeneratePaneLayer turn the energy records from GetHistory into one series per
' layer, then saves a jpeg that the page's img tags load.
Imports Scheduler
Imports Scheduler.Classes
Imports System.Text
Imports System.Web
Imports System.Drawing
Imports HomeSeerAPI
Imports SyvoNia.AlvoTra.EnergyDatabase

Namespace SyvoNia
Class WebUIEnergyPageBuilder
	Inherits clsPageBuilder

	''' <summary>
	''' Used as the id of the page's outer div and as the section under which the display choices
	''' "PagedvRefs" and "DisplayYAxis" are kept in the config settings.
	''' </summary>
	Public Const PAGE_NAME As String = "Energy"

    ''' <summary>
    ''' The numbers match the "0" and "1" values of the rDynamic radio buttons. Static means a layer
    ''' covers fixed StartDate and EndDate values, and Dynamic means a range that GoBack and
    ''' Timespan set relative to now.
    ''' </summary>
    Enum eRadioButton
        _Static = 0
        _Dynamic = 1
    End Enum

    ''' <summary>
    ''' Stats of BuildGraphStatString, numbered as EnergyDatabase.eGraphStat (9 is the current draw).
    ''' </summary>
    Enum enumStat_Options
        LastHour = 0
        rtToday = 1
        rtYesterday = 2
        rtMonth = 4
        rtLastMonth = 5
        rtTodayPro = 7
        rtMonthPro = 8
        rtCurrent = 9
    End Enum

    ''' <summary>
    ''' Selects which enum list BuildDroplist shows. That function has cases only for Type and
    ''' Interval, and the other members name form fields.
    ''' </summary>
    Enum eData
        Name = 0
        Type = 1
        Interval = 2
        StartDate = 3
        EndDate = 4
        dvRefs = 5
    End Enum

    ''' <summary>
    ''' GeneratePaneLayer selects on these values to add a bar series, a line series or pie slices.
    ''' Any other stored type falls to its Case Else and is drawn as a candlestick series.
    ''' </summary>
    Enum eType
        Line = 0
        Bar = 1
        Pie = 2
    End Enum

    ''' <summary>
    ''' Listed in the interval droplists and read by ConvertToSeconds and SetToIntervalFirst.
    ''' GeneratePaneLayer and GetTimeInterval test the same stored numbers against eGraphInterval,
    ''' so both enums must keep the same numbering from Minutely to Yearly.
    ''' </summary>
    Enum eInterval
        Minute = 0
        Hour = 1
        Day = 2
        Week = 3
        Month = 4
        Quarter = 5
        Year = 6
    End Enum

    ''' <summary>
    ''' Numbered as DayOfWeek, with Sunday as 0, so a DayOfWeek cast to this enum gives a short day
    ''' label. The Daily axis labels test for "Su" to put the date on each Sunday.
    ''' </summary>
    Enum eWeek
        Su = 0
        M = 1
        T = 2
        W = 3
        Th = 4
        F = 5
        S = 6
    End Enum

    ''' <summary>
    ''' Each name is an hour label whose leading underscore only lets it begin with a digit. The
    ''' axis code casts an hour to this enum and strips the underscore, so hour 13 gives "_1P" and
    ''' then "1P", and midnight's "12A" is swapped for the date.
    ''' </summary>
    Enum eHour
        _12A = 0
        _1A = 1
        _2A = 2
        _3A = 3
        _4A = 4
        _5A = 5
        _6A = 6
        _7A = 7
        _8A = 8
        _9A = 9
        _10A = 10
        _11A = 11
        _12P = 12
        _1P = 13
        _2P = 14
        _3P = 15
        _4P = 16
        _5P = 17
        _6P = 18
        _7P = 19
        _8P = 20
        _9P = 21
        _10P = 22
        _11P = 23
    End Enum

    ''' <summary>
    ''' Usage plots energy and Cost multiplies each slot by its record's rate in GeneratePaneLayer.
    ''' The numbers are also the values of the rYAxis and DisplayYAxis radio buttons.
    ''' </summary>
    Enum eYAxisType
        Usage = 0
        Cost = 1
    End Enum

    ''' <summary>
    ''' Set by PostMessage when it starts the page timer. The first "timer" postback after that only
    ''' clears the flag, and the next one stops the timer and blanks the message div, so a message
    ''' stays up for at least one timer tick.
    ''' </summary>
    Private TimerEnabled As Boolean
    ''' <summary>
    ''' One file name is shared by CreateGraph, which writes the image, and BuildGraphicsArea, which
    ''' points the img tag at it. The layer preview has its own file, so a preview on the edit tab
    ''' does not replace the displayed graph.
    ''' </summary>
    Private GraphImage As String = "EnergyGraph.jpg"
    Private LayerImage As String = "GraphLayer.jpg"
    Private MobileGraphImage As String = "MobileEnergyGraph.jpg"
    Private MobileGraphPath As String = "./images/Energy/" & MobileGraphImage
    Private HTMLPath As String = "./images/Energy/"
    ''' <summary>
    ''' BuildGraphicsArea reassigns this before each img tag, choosing the layer image for the edit
    ''' area and the main image for every other area.
    ''' </summary>
    Private HTMLGraphPath As String = HTMLPath & GraphImage
    ''' <summary>
    ''' The disk folder below gExePath that matches the web path HTMLPath. CreateGraph creates it
    ''' when it is missing, and BuildGraphicsArea checks it with Dir before writing an img tag.
    ''' </summary>
    Private DirGraphPath As String = Scheduler.Global_Utils.FixPath(gExePath & "\html\images\Energy\")
    ''' <summary>
    ''' CreateGraph reassigns this to the layer or graph file just before it saves the image.
    ''' </summary>
    Private AppGraphPath As String = DirGraphPath & GraphImage
    Private MobileAppPath As String = DirGraphPath & MobileGraphImage
    ''' <summary>
    ''' The graph shown on the display tab and edited on the link tab, shared by all postbacks.
    ''' After ClearGraph its ID is 0, and the code treats only an ID above 0 as a graph that exists
    ''' in the database.
    ''' </summary>
    Public Graph As EnergyGraph
    ''' <summary>
    ''' The layer being edited on the edit tab. Text boxes and droplists post each change on their
    ''' own only while its ID is above 0; a new layer is sent with the Create and Save buttons.
    ''' </summary>
    Private GraphData As EnergyGraphData
    ''' <summary>
    ''' -1 means no choice has been made yet, and BuildGraphDataEditArea then opens the sliding tab
    ''' for a saved layer. After that 0 means closed and 1 means open, updated from the tab's open
    ''' and close postbacks.
    ''' </summary>
    Private TabOpened As Integer = -1
    ''' <summary>
    ''' Its value is added to the image URL as a "random" query parameter. The file name stays the
    ''' same between renders, so the changing URL makes the browser request the new image.
    ''' </summary>
    Private rnd As New Random
    ''' <summary>
    ''' The comma-separated device refs chosen on the display tab. The list is stored in the config
    ''' as PagedvRefs and, when not empty, replaces Graph.dvRefs whenever a graph is chosen for
    ''' display.
    ''' </summary>
    Public DisplaydvRefs As String
    ''' <summary>
    ''' The refs chosen on the link tab, kept separated by "|" while they are edited and turned into
    ''' commas only when written to Graph.dvRefs.
    ''' </summary>
    Private GraphdvRefs As String
    ''' <summary>
    ''' The device list for which mReturnData was last loaded. Stat 10 in BuildGraphStatString
    ''' reloads its data when Graph.dvRefs no longer equals it.
    ''' </summary>
    Private StatdvRefs As String = ""
    ''' <summary>
    ''' Set when the user picks a display Y axis. CreateGraph then pushes Graph.YAxis onto the first
    ''' layer and clears the flag; while it is False, CreateGraph copies the first layer's axis into
    ''' Graph instead.
    ''' </summary>
    Public YAxisChanged As Boolean
    Public DisplayYAxis As String


    ''' <summary>
    ''' One row of the energy device list built by GetEnergyDevicesRefs, with selected set when the
    ''' ref is in Graph.dvRefs.
    ''' </summary>
    Class eref
        Public name As String = ""
        Public [ref] As String = ""
        Public selected As Boolean
    End Class

    ''' <summary>
    ''' One entry of the list returned by GetGraphs, with selected set for the graph currently held
    ''' in Graph.
    ''' </summary>
    Class energy_graph
        Public name As String = ""
        Public ID As Integer
        Public selected As Boolean
    End Class

    ''' <summary>
    ''' The energy devices by ref and name from GetEnergyRefs(False). BuildDeviceDroplist loads it
    ''' only while it is empty, GetEnergyDevicesRefs reloads it on each call, and GetHistory uses it
    ''' for a layer with no device list.
    ''' </summary>
    Dim dvRefs As New SortedList(Of Integer, String)
    ''' <summary>
    ''' Every layer's ID and name for the layer selector on the link tab. It is loaded only while
    ''' empty and reused by later builds.
    ''' </summary>
    Dim GraphDataList As New SortedList(Of Integer, String)
    ''' <summary>
    ''' Comma-separated layer IDs picked for a graph that has no ID yet. The oSaveGraph postback
    ''' writes them once SaveGraph has assigned the ID.
    ''' </summary>
    Dim LayerList As String
    ''' <summary>
    ''' The ID of the graph last rendered for display. BuildDisplayGraphicsArea renders again when
    ''' Graph.ID differs, and the oTabD postback reloads this graph from the database.
    ''' </summary>
    Dim LastGraphID, LastLayerID As Integer
    ''' <summary>
    ''' The request data held while the wait overlay is shown, replayed when the overlay posts
    ''' bBlockUI.
    ''' </summary>
    Dim QueryString As String = ""
    ''' <summary>
    ''' True only while GetPageReal builds the page. Stat 10 reloads its data on a new page, and
    ''' BuildDisplayGraphicsArea does not queue a separate stats update because the whole tab is
    ''' being built.
    ''' </summary>
    Dim NewPage As Boolean
    ''' <summary>
    ''' The statistics rows from GetGraphStats, with column 0 holding usage and column 1 cost.
    ''' BuildGraphStatString reuses them until the devices change, the page is new or the graph is
    ''' older than 15 minutes.
    ''' </summary>
    Private mReturnData(,) As String = Nothing

    ''' <summary>
    ''' Passes the page name to clsPageBuilder, which uses it as PageName for every control's
    ''' postback target.
    ''' </summary>
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Renders a graph at the requested size and returns it as an Image without writing a file.
    ''' format is a comma list that replaces AdditionalParameters by position, and empty positions
    ''' keep the graph's own values: with format "a,,c" and stored parameters "p,q,r,s", the graph
    ''' is drawn with "a,q,c,s".
    ''' </summary>
    Public Function GetGraph(ByVal id As Integer, ByVal dvRefs As String, ByVal width As Integer, ByVal height As Integer, ByVal format As String) As Image
        ' An unknown ID falls back to GetGraph(-1), which the message below treats as the default
        ' graph.
        Dim tgraph As EnergyGraph = HSDBEnergy.GetGraph(id)
        Try

            If tgraph Is Nothing Then
                tgraph = HSDBEnergy.GetGraph(-1)
            End If
            If tgraph Is Nothing Then
                WriteMon("ERROR", "No default graph found.")
                Return Nothing
            End If
            tgraph.Width = width
            tgraph.Height = height

            ' Spaces are removed so "a, b" splits into the same entries as "a,b".
            format = format.Replace(" ", "")
            Dim sParams As String() = format.Split(",")
            Dim GraphParams As String() = tgraph.AdditionalParameters.Split(",")
            ' The array takes the graph's parameter count. Extra format entries are dropped, and
            ' the added entries are Nothing, which compares equal to "" in the loop and is filled
            ' from the stored parameters.
            ReDim Preserve sParams(GraphParams.GetUpperBound(0))
            For ind As Integer = 0 To sParams.GetUpperBound(0)
                If sParams(ind) = "" Then sParams(ind) = GraphParams(ind)
            Next

            format = String.Join(",", sParams)
            If format <> "" Then tgraph.AdditionalParameters = format
            ' Nothing keeps the graph's stored device list, and any other string, even an empty
            ' one, replaces it.
            If Not dvRefs Is Nothing Then tgraph.dvRefs = dvRefs
            ' With IsMobile set, CreateGraph returns the image and skips saving the jpeg.
            Dim newimage = CreateGraph(tgraph, True, False)
            Return newimage

        Catch ex As Exception
            ' The error is logged and the function ends without a return value, so the caller gets
            ' Nothing.
            WriteMon("ERROR", "Error returning graph:" & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Handles every browser event for the page in two stages. First, events that lead to a slow
    ''' render (a layer preview, choosing another layer or graph, or changing the displayed devices
    ''' or Y axis of a saved graph) are deferred: the data is stored and BuildBlockUI(True) sends a
    ''' form that shows a wait overlay and posts bBlockUI. That postback replays the stored data,
    ''' removes the overlay and falls into the dispatch below. Rebuilt fragments are queued in
    ''' divToUpdate before the base class is called.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String

        Dim parts As Collections.Specialized.NameValueCollection
        Dim BlockUI As Boolean = False

        parts = HttpUtility.ParseQueryString(Data)
        Dim part As Object = Nothing


        'Array of data values
        Dim cColl_Names As Array
        cColl_Names = [Enum].GetValues(GetType(eData))
        Dim strids As String()

        ' The replay arrives from frmBlockUI with Blocked=yes, so a request is never deferred a
        ' second time.
        If parts("Blocked") Is Nothing Then
            Select Case True
                Case parts("id") = "oMakeGraphLayer"
                    BlockUI = True
                Case parts("id") = "dlEditGraphData"
                    ' The query value is a string and VB converts it for the comparison. Choosing
                    ' the layer already loaded is handled at once without the overlay.
                    If GraphData.ID <> parts("dlEditGraphData") Then
                        BlockUI = True
                    End If
                Case parts("id") = "dlDisplayGraphData"
                    If Graph.ID <> parts("dlDisplayGraphData") Then
                        BlockUI = True
                    End If
                ' The multiselect sends its final selection, separated by "|", under
                ' "dlDisplaydvRefs.close". It is turned into commas before comparing with
                ' Graph.dvRefs, and only a saved graph with a different list needs the overlay.
                Case parts("dlDisplaydvRefs.close") <> ""
                    DisplaydvRefs = parts("dlDisplaydvRefs.close")
                    DisplaydvRefs = Replace(DisplaydvRefs, "|", ",")
                    If Graph.ID > 0 Then
                        If Graph.dvRefs <> DisplaydvRefs Then
                            BlockUI = True
                        End If
                    End If
                Case parts("DisplayYAxis") <> ""
                    If Graph.ID > 0 Then
                        If Graph.YAxis <> parts("DisplayYAxis") Then
                            BlockUI = True
                        End If
                    End If

            End Select
        End If

        ' In this branch nothing else is handled for the request. The data stays in QueryString
        ' until the overlay's postback comes back.
        If BlockUI Then
            Me.QueryString = Data
            BuildBlockUI(True, True)
        Else
            'After blockui is drawn with BlockUI = true, postback occurs to continue processing the request.
            If parts("id") = "bBlockUI" Then
                ' The stored request replaces Data, so the dispatch and the base class call below
                ' both see the original event instead of the overlay's postback.
                Data = Me.QueryString
                parts = HttpUtility.ParseQueryString(Data)
                BuildBlockUI(False, True)
            End If

            Select Case parts("id")

                Case "oTabD"
                    ' The display tab reloads the graph last rendered from the database, dropping
                    ' any unsaved changes made to Graph on the link tab.
                    Graph = HSDBEnergy.GetGraph(LastGraphID)
                    BuildDisplayTab(True)
                Case "oTabE"
                    BuildEditTab(True)
                Case "oTabL"
                    BuildLinkTab(True)

                Case "oMakeGraphLayer"
                    'Create a generic graph in the background so that images can be generated as data is populated. 
                    PopulateGraphData(parts)
                    ' Without Saving, CheckData does not ask for a name, so a layer can be
                    ' previewed before it is named. Any message is shown through PostMessage and
                    ' no preview is drawn.
                    Dim ValidateString As String = CheckData()

                    If ValidateString <> "" Then
                        PostMessage(ValidateString)
                    Else
                        ' With Rebuild set, BuildEditGraphicsArea renders GraphData into the layer
                        ' image and queues the img tag for the edit area.
                        BuildEditGraphicsArea(True)
                    End If
                Case "oSaveGraphLayer"
                    PopulateGraphData(parts)
                    ' Saving also needs a layer name.
                    Dim ValidateString As String = CheckData(True)

                    If ValidateString <> "" Then
                        PostMessage(ValidateString)
                    Else
                        ' SaveGraphData stores the returned ID in GraphData.ID and posts "Data
                        ' Saved". The droplist is rebuilt so a new layer appears in it.
                        SaveGraphData(GraphData)
                        BuildEditGraphDataDroplist(True)
                    End If

                Case "oGraphName"
                    ' The new name is written at once, and SaveGraph stores the ID the database
                    ' returns.
                    Graph.Name = parts("GraphName")
                    SaveGraph(Graph)
                Case "oSaveGraph"
                    ' The order matters: PopulateGraph reads the form, SaveGraph assigns Graph.ID,
                    ' and only then can SaveGraphLinks write the held LayerList instead of holding
                    ' it again.
                    PopulateGraph(parts)
                    SaveGraph(Graph)
                    SaveGraphLinks(LayerList)
                    BuildLinkTab(True)

                Case "PagedvRefs"
                    ' The list is also written to the config under PagedvRefs, so BuildContent
                    ' restores it the next time the page is built.
                    DisplaydvRefs = parts("PagedvRefs")
                    SaveConfigSetting(PAGE_NAME, "Settings", "PagedvRefs", DisplaydvRefs)

                Case "dlEditGraphData"
                    ' Replaces the layer in memory, so any change to the previous layer that was
                    ' not saved is lost.
                    GraphData = HSDBEnergy.GetGraphData(parts("dlEditGraphData"))
                    BuildGraphDataEditArea(True)
                Case "dlDisplayGraphData"
                    Graph = HSDBEnergy.GetGraph(parts("dlDisplayGraphData"))
                    ' A device choice saved on the display tab overrides the graph's own list for
                    ' display only; SaveGraph is not called here.
                    If DisplaydvRefs <> "" Then Graph.dvRefs = DisplaydvRefs
                    BuildDisplayGraphicsArea(True)
                    BuildDisplayYAxisRadioButtons(True)
                Case "dlLinkGraphData"
                    Graph = HSDBEnergy.GetGraph(parts("dlLinkGraphData"))
                    BuildLinkEditArea(True)

                Case "oAddGraph"
                    ' ClearGraph leaves a blank graph with ID 0, so the rebuilt link tab shows
                    ' Save and hides Delete.
                    ClearGraph()
                    BuildLinkTab(True)
                ' Starts a new layer and forces the sliding tab open, whichever header button was
                ' clicked.
                Case "oAdd1", "oAdd2"
                    ClearGraphData()
                    TabOpened = 1
                    BuildGraphDataEditArea(True)


                Case "oDeleteGraph"
                    ClearGraph()
                    ' The graph is removed by the hidden GraphID form field, not by Graph.ID,
                    ' which ClearGraph has already reset.
                    HSDBEnergy.DeleteGraph(parts("GraphID"))
                    BuildLinkTab(True)

                Case "oDeleteLayer"
                    ' After the layer is deleted its droplist is rebuilt and the edit area is
                    ' drawn closed around a blank layer.
                    ClearGraphData()
                    HSDBEnergy.DeleteGraphData(parts("GraphDataID"))
                    BuildEditGraphDataDroplist(True)
                    TabOpened = 0
                    BuildGraphDataEditArea(True)

                Case "oType"
                    ' Only the in-memory layer changes here; the other interval and range fields
                    ' below are saved on each change.
                    GraphData.Type = parts("oType")

                Case "oInterval"
                    GraphData.Interval = parts("oInterval")
                    SaveGraphData(GraphData)
                Case "otsInterval"
                    GraphData.tsInterval = parts("otsInterval")
                    SaveGraphData(GraphData)
                Case "ogbInterval"
                    GraphData.gbInterval = parts("ogbInterval")
                    SaveGraphData(GraphData)
                Case "oTimespan"
                    GraphData.Timespan = parts("Timespan")
                    SaveGraphData(GraphData)
                Case "oGoBack"
                    GraphData.GoBack = parts("GoBack")
                    SaveGraphData(GraphData)
                Case "DefaultGraph"
                    ' Only a saved graph is updated here. For a new graph the checkbox is read by
                    ' PopulateGraph, which expects the form value "on".
                    If Graph.ID <= 0 Then Exit Select
                    Select Case parts("DefaultGraph")
                        Case "checked"
                            Graph.DefaultGraph = 1
                        Case "unchecked"
                            Graph.DefaultGraph = 0
                    End Select
                    SaveGraph(Graph)

                Case "timer"
                    ' A tick right after PostMessage only clears the flag. The next tick stops the
                    ' timer and fills the message div with three non-breaking spaces, so its
                    ' height stays the same.
                    If TimerEnabled Then
                        TimerEnabled = False
                    Else
                        pageCommands.Add("stoptimer", "")
                        divToUpdate.Add("message", Replace(Space(3), " ", "&nbsp;"))
                    End If
                Case Else

                    ' Controls without a case of their own arrive here, each named by its own
                    ' field, and several blocks below can act on one request. InStr returns a
                    ' position, and any non-zero position counts as True.
                    If InStr(Data, "DisplaydvRefs") Then
                        ' On close the multiselect sends its whole selection at once, so the list
                        ' is simply replaced.
                        If parts("dlDisplaydvRefs.close") <> "" Then
                            DisplaydvRefs = parts("dlDisplaydvRefs.close")
                            DisplaydvRefs = Replace(DisplaydvRefs, "|", ",")
                            If Graph.ID > 0 Then
                                Graph.dvRefs = DisplaydvRefs
                                BuildDisplayGraphicsArea(True, True)
                            End If
                        Else
                            ' Otherwise each change arrives as "name_ref=checked" or "unchecked".
                            ' The list is wrapped in "|" so "|ref|" matches exact refs only, and
                            ' ref 12 never matches inside "|123|". For example, "12,30" becomes
                            ' "|12|30|"; checking 7 gives "|12|30|7|", unchecking 12 gives
                            ' "|30|7|", and the end of the block returns "30,7".
                            DisplaydvRefs = "|" & DisplaydvRefs.Replace(",", "|") & "|"
                            For Each part In parts
                                If InStr(Data, "DisplaydvRefs") Then
                                    ' The part after the "_" in the field name is the device ref.
                                    strids = part.ToString.Split("_")
                                    Select Case parts(part)
                                        Case "checked"
                                            If InStr(DisplaydvRefs, "|" & strids(1) & "|") = 0 Then
                                                DisplaydvRefs &= strids(1) & "|"
                                            End If
                                        Case "unchecked"
                                            If InStr(DisplaydvRefs, "|" & strids(1) & "|") <> 0 Then

                                                DisplaydvRefs = DisplaydvRefs.Replace("|" & strids(1) & "|", "|")

                                            End If
                                    End Select
                                End If
                            Next

                            ' The trailing "|" is dropped, then any leading one is trimmed and the
                            ' separators turned back into commas.
                            If Right(DisplaydvRefs, 1) = "|" Then
                                DisplaydvRefs = Left(DisplaydvRefs, DisplaydvRefs.Length - 1)
                            End If
                            DisplaydvRefs = Replace(DisplaydvRefs.Trim("|"c), "|", ",")

                        End If
                        ' Runs after both the close case and the per-item case, so any display
                        ' device change persists.
                        SaveConfigSetting(PAGE_NAME, "Settings", "PagedvRefs", DisplaydvRefs)
                    End If

                    ' The link tab's list follows the same "|ref|" scheme, but it stays separated
                    ' by "|" until it is written to Graph.dvRefs.
                    If InStr(Data, "GraphdvRefs") Then
                        If parts("dlGraphdvRefs.close") <> "" Then
                            ' The close value is kept exactly as sent, with "|" separators, and
                            ' converted below.
                            GraphdvRefs = parts("dlGraphdvRefs.close")
                        Else
                            ' A "|" on each side lets each ref be found or removed as "|ref|". Both are
                            ' stripped again after the loop.
                            If Right(GraphdvRefs, 1) <> "|" Then
                                GraphdvRefs &= "|"
                            End If
                            GraphdvRefs = "|" & GraphdvRefs

                            For Each part In parts
                                If InStr(part, "GraphdvRefs") Then
                                    strids = part.ToString.Split("_")
                                    Select Case parts(part.ToString)
                                        Case "checked"
                                            If InStr(GraphdvRefs, "|" & strids(1) & "|") = 0 Then
                                                GraphdvRefs &= strids(1) & "|"
                                            End If
                                        Case "unchecked"
                                            If InStr(GraphdvRefs, "|" & strids(1) & "|") <> 0 Then
                                                GraphdvRefs = GraphdvRefs.Replace("|" & strids(1) & "|", "|")
                                            End If
                                    End Select
                                End If
                            Next

                            If Right(GraphdvRefs, 1) = "|" Then
                                GraphdvRefs = Left(GraphdvRefs, GraphdvRefs.Length - 1)
                            End If
                            GraphdvRefs = GraphdvRefs.TrimStart("|"c)
                        End If
                        ' A graph with no ID keeps the selection only in GraphdvRefs, and
                        ' PopulateGraph copies it when the graph is first saved.
                        If Graph.ID > 0 Then
                            Graph.dvRefs = GraphdvRefs.Replace("|", ",")
                            SaveGraph(Graph)
                        End If
                    End If

                    ' The layer selector sends only the chosen IDs as a comma list. SaveGraphLinks
                    ' writes them for a saved graph or holds them for a new one.
                    If InStr(Data, "oLayers") Then
                        SaveGraphLinks(parts("oLayers").ToString)
                    End If

                    ' The static choice stores 0 and shows the date pickers; the dynamic choice
                    ' stores -1, which is True, and shows the GoBack and Timespan fields. Either
                    ' way the layer is saved at once and the "Dates" div is swapped.
                    Select Case parts("rDynamic")
                        Case "0"
                            GraphData.DynamicCalc = 0
                            SaveGraphData(GraphData)
                            BuildDateArea(False, True)
                        Case "1"
                            GraphData.DynamicCalc = -1
                            SaveGraphData(GraphData)
                            BuildDateArea(True, True)
                    End Select

                    ' The posted string is converted for the comparison with 0 and 1. The layer's
                    ' axis changes only in memory until the layer is saved.
                    Select Case parts("rYAxis")
                        Case 0
                            GraphData.YAxis = 0
                        Case 1
                            GraphData.YAxis = 1
                    End Select

                    ' The sliding tab reports when it opens or closes, and the state is kept so
                    ' that later rebuilds draw it the same way.
                    Select Case parts("GraphEdit")
                        Case "stGraphData_close"
                            TabOpened = 0
                        Case "stGraphData_open"
                            TabOpened = 1
                    End Select

                    ' For a saved graph this is reached only on the replay pass, since the first
                    ' pass defers a changed axis. YAxisChanged makes CreateGraph push this axis
                    ' onto the first layer, and bCreateGraph forces the render even when the
                    ' cached image is recent.
                    Select Case parts("DisplayYAxis")
                        Case "0", "1"
                            DisplayYAxis = parts("DisplayYAxis")
                            YAxisChanged = True
                            Graph.YAxis = DisplayYAxis
                            If DisplaydvRefs <> "" Then Graph.dvRefs = DisplaydvRefs
                            BuildDisplayGraphicsArea(True, True)
                        Case Else
                    End Select

            End Select
        End If

        Return MyBase.postBackProc(state, Data)
    End Function
    ''' <summary>
    ''' Gives the minutes in one eGraphInterval step; Weekly, for example, is 7 × 1440 = 10080.
    ''' Month, quarter and year use fixed counts, and an unmatched value returns 1.
    ''' </summary>
    Public Function GetTimeInterval(ByVal Interval As eGraphInterval) As Integer
        Dim iMinutes As Integer = 1
        Select Case Interval
            Case eGraphInterval.Minutely
                iMinutes = 1
            Case eGraphInterval.Hourly
                iMinutes = 60
            Case eGraphInterval.Daily
                iMinutes = 1440
            Case eGraphInterval.Weekly
                iMinutes = 10080
            Case eGraphInterval.Monthly
                iMinutes = 43790
            Case eGraphInterval.Quarterly
                iMinutes = 131371
            Case eGraphInterval.Yearly
                iMinutes = 525600
        End Select
        Return iMinutes
    End Function
    ''' <summary>
    ''' Copies the link tab's form into Graph. The checkbox field holds "on" only when checked, and
    ''' the devices come from GraphdvRefs with each "|" turned into a comma.
    ''' </summary>
    Public Sub PopulateGraph(ByRef parts As Collections.Specialized.NameValueCollection)
        Graph.ID = parts("GraphID")
        Graph.Name = parts("GraphName")
        Graph.DefaultGraph = IIf(parts("DefaultGraph") = "on", 1, 0)
        Graph.dvRefs = GraphdvRefs.Replace("|", ",")
    End Sub
    ''' <summary>
    ''' Copies every layer field from the form into GraphData, relying on VB's implicit conversion
    ''' of the posted strings.
    ''' </summary>
    Public Sub PopulateGraphData(ByRef parts As Collections.Specialized.NameValueCollection)
        GraphData.ID = parts("GraphDataID")
        GraphData.Name = parts("GraphDataName")
        GraphData.Type = parts("oType")
        GraphData.Interval = parts("oInterval")
        ' A date field that does not parse, including an empty picker, leaves the previous date in
        ' place.
        If IsDate(parts("StartDate")) Then GraphData.StartDate = parts("StartDate")
        If IsDate(parts("EndDate")) Then GraphData.EndDate = parts("EndDate")
        GraphData.GoBack = parts("GoBack")
        GraphData.Timespan = parts("Timespan")
        GraphData.gbInterval = parts("gbInterval")
        GraphData.tsInterval = parts("tsInterval")
        GraphData.FirstOf = parts("FirstOf")
        ' The radio sends "1" for dynamic, while its own postback stores -1. Both are non-zero,
        ' and CheckData and GeneratePaneLayer only test for zero or non-zero.
        GraphData.DynamicCalc = parts("rDynamic")
        GraphData.dvRefs = parts("dvRefs")
        GraphData.Width = parts("Width")
        GraphData.Height = parts("Height")
        GraphData.MobileWidth = parts("MobileWidth")
        GraphData.MobileHeight = parts("MobileHeight")
        GraphData.DefaultGraph = IIf(parts("DefaultGraph") = "on", 1, 0)
        GraphData.YAxis = parts("rYAxis")
    End Sub
    ''' <summary>
    ''' LayerList is set to Nothing, and SaveGraphLinks treats that as an empty list.
    ''' </summary>
    Public Sub ClearGraph()
        Graph = New EnergyGraph
        GraphdvRefs = ""
        LayerList = Nothing
    End Sub
    Public Sub ClearGraphData()
        GraphData = New EnergyGraphData
    End Sub
    ''' <summary>
    ''' Each failing check overwrites sMessage, so only the last failure in this order is reported.
    ''' For example, a save with no name and no graph type returns "A type of graph must be
    ''' selected."
    ''' </summary>
    Private Overloads Function CheckData(Optional Saving As Boolean = False) As String
        '*
        'Returns nothing if successful otherwise returns a string to display
        '*
        Dim sMessage As String = ""

        If Saving Then
            If GraphData.Name = "" Then
                sMessage = "A name must be provided."
            End If
        End If
        ' A static layer needs both dates. A dynamic layer needs a GoBack of 0 or more, both
        ' intervals chosen and a non-zero Timespan.
        If GraphData.DynamicCalc = 0 Then
            If Not GraphData.StartDate.HasValue Then
                sMessage = "A start date must be provided."
            End If
            If Not GraphData.EndDate.HasValue Then
                sMessage = "An end date must be provided."
            End If
        Else
            If GraphData.GoBack < 0 Then
                sMessage = "You must specify an amount to go back."
            End If
            If GraphData.gbInterval < 0 Then
                sMessage = "A GoBack interval must be selected."
            End If
            ' A Timespan of 0 would make the range end one second before it starts.
            If GraphData.Timespan = 0 Then
                sMessage = "You must specify a timespan."
            End If
            If GraphData.tsInterval < 0 Then
                sMessage = "A Timespan interval must be selected."
            End If
        End If
        If GraphData.Interval < 0 Then
            sMessage = "An interval must be selected."
        End If
        If GraphData.Type < 0 Then
            sMessage = "A type of graph must be selected."
        End If
        Return sMessage
    End Function
    ''' <summary>
    ''' Returns only a shell: a title bar and a block-UI loader that fetches PageName?realpage=yes
    ''' into the page div. That second request is answered by GetPageReal with the actual content.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Dim stb As New StringBuilder

        ' The check ignores case, and the loader's request is sent on to GetPageReal.
        If queryString.ToLower.Contains("realpage=yes") Then
            Return GetPageReal(state, queryString)
        End If

        ' only run if not a postback
        reset()

        stb.Append(clsPageBuilder.DivStart(PAGE_NAME, ""))

        stb.Append(AddTitleBar("Energy History", state.UserName))

        Dim blk As New clsJQuery.jqBlockUI(PageName & "?realpage=yes", PAGE_NAME, "")

        stb.Append(blk.Build())

        stb.Append(clsPageBuilder.DivEnd())

        AddBody(stb.ToString())

        suppressDefaultFooter = True

        Return MyBase.BuildPage()
    End Function

    ''' <summary>
    ''' Builds the full page body. NewPage is True only while BuildContent runs, which makes the
    ''' statistics reload and stops the graph area from queuing a separate stats update. On failure
    ''' it returns the text "error - " followed by the error description.
    ''' </summary>
    Public Function GetPageReal(ByRef state As StateObject, ByVal queryString As String) As String
        GetPageReal = ""
        ' Output StringBuilder.
        Dim stb As New StringBuilder
        Try
            ' only run if not a postback
            reset()
            NewPage = True
            Dim parts As Collections.Specialized.NameValueCollection = Nothing

            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)
            End If


            stb.Append(AddTitleBar("Energy History", state.UserName))

            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))

            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            ' Together with the "id=timer" handler added next, the page is given a three-second
            ' refresh, which PostMessage's timer uses to clear messages.
            RefreshIntervalMilliSeconds = 3000

            stb.Append(AddAjaxHandlerPost("id=timer", pageName))

            stb.Append(BuildContent())

            stb.Append(clsPageBuilder.DivEnd())

            AddBody(stb.ToString())

            NewPage = False
            GetPageReal = MyBase.BuildPage()

        Catch ex As Exception

            GetPageReal = "error - " & Err.Description
        End Try
    End Function
    ''' <summary>
    ''' With BlockUI set it writes a form holding Blocked=yes and a hidden button bBlockUI whose
    ''' click shows "Please Wait..." and posts back; an inline script clicks it at once. Without
    ''' BlockUI it writes a script that removes the overlay. Rebuild queues the markup for
    ''' BlockUIDiv and returns Nothing; otherwise it returns the wrapped div for the first page.
    ''' </summary>
    Function BuildBlockUI(Optional ByVal BlockUI As Boolean = False, Optional ByVal Rebuild As Boolean = False) As String
        Dim sDivName As String = "BlockUIDiv"
        Dim sb As New System.Text.StringBuilder

        If BlockUI Then
            Dim oButton As New clsJQuery.jqButton("BlockUI", "", pageName, True)
            oButton.id = "bBlockUI"
            oButton.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Please Wait...")
            oButton.visible = False

            sb.Append(clsPageBuilder.FormStart("frmBlockUI", "frmBlockUI", "POST"))
            sb.Append("<input type='hidden' name=Blocked value='yes'>")
            sb.Append(oButton.Build)
            sb.Append(clsPageBuilder.FormEnd())
            sb.Append("<script>document.getElementById('bBlockUI').click();</script>")
        Else
            sb.Append("<script>$.unblockUI();</script>")
        End If

        If Rebuild Then
            divToUpdate.Add(sDivName, sb.ToString)
        Else
            Return "<div id='" & sDivName & "'>" & sb.ToString & "</div>"
        End If

    End Function
    ''' <summary>
    ''' Lists every graph ID and name from GetGraphIDs(True), marking the one held in Graph. Any
    ''' exception ends the loop and returns the entries gathered so far.
    ''' </summary>
    Public Function GetGraphs() As List(Of energy_graph)
        Dim lEnergyGraphs As New List(Of energy_graph)
        Try
            Dim data As SortedList(Of Integer, String) = HSDBEnergy.GetGraphIDs(True)
            Dim current_id = Graph.ID
            For Each sKey As KeyValuePair(Of Integer, String) In data
                Dim s As New energy_graph
                s.name = sKey.Value
                s.ID = sKey.Key
                If sKey.Key = current_id Then
                    s.selected = True
                End If
                lEnergyGraphs.Add(s)
            Next
        Catch ex As Exception
        End Try
        Return lEnergyGraphs
    End Function

    ''' <summary>
    ''' Makes sure Graph and GraphData exist, then renders Graph to the main image file. LastGraphID
    ''' and DateGenerated are recorded so BuildDisplayGraphicsArea reuses the image for the next 15
    ''' minutes. It returns the first name Dir finds in DirGraphPath, or "" on an exception.
    ''' </summary>
    Function GetGraph() As String

        Dim firstTime As Boolean = False

        Try

            If Graph Is Nothing Then
                Graph = HSDBEnergy.GetGraph(-1)
                If Graph Is Nothing Then
                    Graph = New EnergyGraph
                End If
            End If
            If GraphData Is Nothing Then
                GraphData = New EnergyGraphData
            End If

            CreateGraph(Graph)
            LastGraphID = Graph.ID
            Graph.DateGenerated = Now

            Dim FirstFile = Dir(DirGraphPath)
            Return FirstFile

        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' True when ref equals one whole comma entry of Graph.dvRefs. Without a match, or on an
    ''' exception, the function ends without setting a value and so returns False.
    ''' </summary>
    Function IsDvRefSelected(ByVal ref As String) As Boolean

        Try
            Dim refs As String()
            refs = Graph.dvRefs.Split(",")
            If refs.Contains(ref) Then
                Return True
            End If
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Keeps the list comma-separated with no leading comma when it starts empty.
    ''' </summary>
    Sub AddDvRef(ByVal ref As String)
        Try
            If Graph.dvRefs = "" Then
                Graph.dvRefs = ref
            Else
                Graph.dvRefs &= "," & ref
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' List.Remove deletes only the first matching entry and leaves the list unchanged when the ref
    ''' is not present.
    ''' </summary>
    Sub RemoveDvRef(ByVal ref As String)
        Try
            Dim refs As String()
            refs = Graph.dvRefs.Split(",")
            If Not refs Is Nothing Then
                Dim list As New List(Of String)
                For Each item In refs
                    list.Add(item)
                Next
                list.Remove(ref)
                Graph.dvRefs = String.Join(",", list)
            End If
        Catch
        End Try
    End Sub
    Sub RemoveAllDvRefs()
        Try
            Graph.dvRefs = ""
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the energy devices and marks those in Graph.dvRefs as selected. An empty device list
    ''' is read as "all devices", so it is filled with every key first. The Integer keys are
    ''' compared with the text entries through VB's implicit conversion.
    ''' </summary>
    Function GetEnergyDevicesRefs() As List(Of eref)
        Dim sb As New StringBuilder
        Dim eDevices As New List(Of eref)
        If Graph Is Nothing Then
            GetGraph()
        End If
        dvRefs = HSDBEnergy.GetEnergyRefs(False)
        ' Writing all keys back into Graph makes later code see the full list instead of an empty
        ' one.
        If Graph.dvRefs Is Nothing OrElse Graph.dvRefs = "" Then
            Graph.dvRefs = String.Join(",", dvRefs.Keys)
        End If
        Dim device_refs = Graph.dvRefs.Split(",")

        If Not dvRefs Is Nothing Then
            For Each kvp In dvRefs
                Dim e As New eref
                e.ref = kvp.Key
                e.name = kvp.Value
                If device_refs.Contains(kvp.Key) Then
                    e.selected = True
                Else
                    e.selected = False
                End If

                eDevices.Add(e)
            Next
        End If

        Return eDevices
    End Function

    ''' <summary>
    ''' Makes sure Graph holds the default graph, or a blank one, and that GraphData exists, then
    ''' loads the saved display choices and builds the three tabs. Each tab's content sits in its
    ''' own div so the tab postbacks can rebuild it, and the "message" div is where PostMessage
    ''' writes.
    ''' </summary>
    Public Function BuildContent() As String
        Dim sb As New System.Text.StringBuilder
        Dim oTabs As New clsJQuery.jqTabs("oTabs", PageName)

        If Graph Is Nothing Then
            Graph = HSDBEnergy.GetGraph(-1)
            If Graph Is Nothing Then
                Graph = New EnergyGraph
            End If
        End If
        If GraphData Is Nothing Then
            GraphData = New EnergyGraphData
        End If

        ' Read before the tabs are built, so the display tab starts from the saved choices.
        DisplaydvRefs = GetConfigSetting(PAGE_NAME, "Settings", "PagedvRefs")
        DisplayYAxis = GetConfigSetting(PAGE_NAME, "Settings", "DisplayYAxis")

        ' Places an empty BlockUIDiv on the page so that later BuildBlockUI calls with Rebuild
        ' have a target.
        sb.Append(BuildBlockUI(False, False))

        '*****  Graphs TAB  *****
        Dim oTab As New clsJQuery.Tab
        ' A tab click posts the tab's div id, which postBackProc handles as oTabD, oTabE or oTabL.
        oTabs.postOnTabClick = True
        oTab.tabTitle = "Display Graphs"
        oTab.tabDIVID = "oTabD"
        oTab.tabContent = "<div id='TabD_div'>" & BuildDisplayTab() & "</div>"
        oTabs.tabs.Add(oTab)

        '*****  Layers TAB  *****
        oTab = New clsJQuery.Tab
        oTab.tabTitle = "Edit Graph Layers"
        oTab.tabDIVID = "oTabE"
        oTab.tabContent = "<div id='TabE_div'>" & BuildEditTab() & "</div>"
        oTabs.tabs.Add(oTab)

        '*****  Link TAB  *****
        oTab = New clsJQuery.Tab
        oTab.tabTitle = "Edit Graphs"
        oTab.tabDIVID = "oTabL"
        oTab.tabContent = "<div id='TabL_div'>" & BuildLinkTab() & "</div>"
        oTabs.tabs.Add(oTab)

        sb.Append("<strong><div id='message'>&nbsp;</div></strong>")
        sb.Append(oTabs.Build())

        Return sb.ToString()

    End Function
    '*****  Display Tab  *****
    Public Function BuildDisplayTab(Optional ByVal Rebuild As Boolean = False) As String
        ' Like the other Build functions in this class, Rebuild queues the markup in divToUpdate
        ' under the div's name and returns Nothing, while the first page build gets the markup
        ' wrapped in that div.
        Dim sDivName As String = "DisplayTab"
        Dim sb As New System.Text.StringBuilder

        sb.Append(clsPageBuilder.FormStart("frmGraphs1", "GraphData1", "Post"))
        sb.Append("<table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        sb.Append(" <tr><td colspan='3'>&nbsp;</td></tr>")
        ' The device list is built before the graphics and stats cells. When Graph.dvRefs is
        ' empty, BuildDeviceDroplist fills it with every device, and the render and the statistics
        ' then use that list.
        sb.Append(" <tr><td nowrap>" & BuildDisplayGraphDroplist() & "</td><td nowrap>" & BuildDisplayDeviceDropList() &
                  "</td><td nowrap>" & BuildDisplayYAxisRadioButtons() & "</td></tr>")
        sb.Append(" <tr><td colspan='3'>" & BuildDisplayGraphicsArea() & "</td></tr>")
        sb.Append(" <tr><td colspan='3'>" & BuildGraphStatsArea() & "</td></tr>")
        sb.Append("</table>")
        sb.Append(clsPageBuilder.FormEnd())

        If Rebuild Then
            divToUpdate.Add(sDivName, sb.ToString)
        Else
            Return "<div id='" & sDivName & "'>" & sb.ToString & "</div>"
        End If


    End Function

    '*****  Edit Tab  *****
    Public Function BuildEditTab(Optional ByVal Rebuild As Boolean = False) As String
        ' Holds the layer droplist, the layer form in its sliding tab, and the layer preview area.
        Dim sDivName As String = "EditTab"
        Dim sb As New System.Text.StringBuilder

        sb.Append(clsPageBuilder.FormStart("frmGraphs2", "GraphData2", "Post"))
        sb.Append("<table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        sb.Append(" <tr><td>&nbsp;</td></tr>")
        sb.Append(" <tr><td nowrap>" & BuildEditGraphDataDroplist() & "</td></tr>")
        sb.Append(" <tr><td>" & BuildGraphDataEditArea() & "</td></tr>")
        sb.Append(" <tr><td>" & BuildEditGraphicsArea() & "</td></tr>")

        sb.Append("</table>")
        sb.Append(clsPageBuilder.FormEnd())

        If Rebuild Then
            divToUpdate.Add(sDivName, sb.ToString)
        Else
            Return "<div id='" & sDivName & "'>" & sb.ToString & "</div>"
        End If

    End Function

    '*****  Link Tab  *****
    Public Function BuildLinkTab(Optional ByVal Rebuild As Boolean = False) As String
        ' Holds the graph droplist with the Add button and the graph editing form.
        Dim sDivName As String = "LinkTab"
        Dim sb As New System.Text.StringBuilder

        sb.Append(clsPageBuilder.FormStart("frmGraphs3", "GraphData2", "Post"))
        sb.Append("<table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        sb.Append(" <tr><td>&nbsp;</td></tr>")
        sb.Append(" <tr><td nowrap width='300'>" & BuildLinkGraphDataDroplist() & "</td><td>" & BuildButton("AddGraph") & "</td></tr>")
        sb.Append(" <tr><td colspan='2'>" & BuildLinkEditArea() & "</td></tr>")
        sb.Append("</table>")
        sb.Append(clsPageBuilder.FormEnd())

        If Rebuild Then
            divToUpdate.Add(sDivName, sb.ToString)
        Else
            Return "<div id='" & sDivName & "'>" & sb.ToString & "</div>"
        End If

    End Function

    '*****  Link Tab  *****
    Public Function BuildLinkEditArea(Optional ByVal Rebuild As Boolean = False)
        ' Builds the graph form on the link tab: name, default checkbox, device list, a two-sided
        ' layer selector and the Save and Delete buttons. A saved graph starts with its linked
        ' layers selected, and a new graph starts with none.
        Dim sDivName As String = "LinkEdit"
        Dim sb As New System.Text.StringBuilder
        Dim oSelector As New clsJQuery.jqSelector("Layers", pageName, True)
        Dim LayersSelected As New List(Of Integer)


        ' The Boolean call gives every layer with its name, while the call with the graph ID gives
        ' only the IDs of layers linked to that graph.
        If GraphDataList.Count = 0 Then GraphDataList = HSDBEnergy.GetGraphDataIDs(True)
        If Graph.ID > 0 Then LayersSelected = HSDBEnergy.GetGraphDataIDs(Graph.ID)
        For Each member As KeyValuePair(Of Integer, String) In GraphDataList
            oSelector.AddItem(member.Value, member.Key, LayersSelected.Contains(member.Key))
        Next
        oSelector.allowAddingMoreSelections = False

        oSelector.id = "oLayers"
        oSelector.label = "Add/Remove Graph Layers"
        oSelector.labelLeft = "Available Layers"
        oSelector.labelRight = "Selected Layers"
        oSelector.JustValues = True

        sb.Append("<form id='frmLayers' name='LayersForm'  method='Post'>")
        sb.Append("<table>")
        ' The hidden GraphID is read back by PopulateGraph and by the oDeleteGraph postback.
        sb.Append(" <tr><td>" & BuildTextBox("GraphName", Graph.Name, 20, True) & "<input name='GraphID' type='hidden' value='" & Graph.ID & "'></td><td>" & BuildCheckBox(Graph.DefaultGraph <> 0) & "</td><td>" & _
                  BuildGraphDeviceDropList() & "</td><td>" & _
                  oSelector.Build() & "</td><td>" & _
                  BuildButton("SaveGraph") & BuildButton("DeleteGraph") & "</td></tr>")
        sb.Append("</table>")
        sb.Append("</form>")

        If Rebuild Then
            divToUpdate.Add(sDivName, sb.ToString)
        Else
            Return "<div id='" & sDivName & "'>" & sb.ToString & "</div>"
        End If

    End Function
    ''' <summary>
    ''' Builds the layer form and puts it inside a sliding tab whose header carries an Add button.
    ''' The fields' names are the keys PopulateGraphData reads back.
    ''' </summary>
    Public Function BuildGraphDataEditArea(Optional ByVal Rebuild As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        Dim sDivName As String = "GraphEdit"

        sb.Append("<table border='0'>")
        sb.Append("<tr>")
        sb.Append(" <td nowrap valign='center'>Layer Name:</td><td>" & BuildTextBox("GraphDataName", GraphData.Name, 20, True) & "<input name='GraphDataID' type='hidden' value='" & GraphData.ID & "'></td>")

        sb.Append(" <td colspan='6'>")
        sb.Append("  <table>")
        sb.Append("   <tr><td></td></tr>")
        sb.Append("   <tr><td>" & BuildButton("DeleteLayer") & "</td></tr>")
        sb.Append("  </table>")
        sb.Append(" </td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td colspan='8'>")
        sb.Append("<table border='0'>")
        sb.Append("<tr>")
        sb.Append("<td width='120'>Width:<br>" & BuildTextBox("Width", GraphData.Width, 5, True) & "</td>")
        sb.Append("<td width='120'>Height:<br>" & BuildTextBox("Height", GraphData.Height, 5, True) & "</td>")
        ' The mobile sizes are not shown to the user; they are sent back unchanged through
        ' PopulateGraphData.
        sb.Append("<td width='120'>" & BuildHiddenField("MobileWidth", GraphData.MobileWidth) & "</td>")
        sb.Append("<td width='120'>" & BuildHiddenField("MobileHeight", GraphData.MobileHeight) & "</td>")
        sb.Append("<td width='120' nowrap>&nbsp;</td>")
        sb.Append("<td width='35' nowrap>Show:</td>")
        sb.Append("<td width='120' nowrap>" & BuildYAxisRadioButtons(GraphData.YAxis) & "</td>")

        sb.Append("</tr>")
        sb.Append("</table>")
        sb.Append("</td>")
        sb.Append("</tr>")
        sb.Append("<tr>")
        sb.Append("<td colspan='2'>Devices</td>")
        sb.Append("<td>Column Type</td>")
        sb.Append("<td>Column Interval</td>")

        sb.Append("<td colspan='3' align='Center'>Timespan Selection</td>")
        sb.Append("<td colspan='2'>&nbsp;</td>")
        sb.Append("</tr>")

        sb.Append("<tr>")
        sb.Append("<td colspan='2'>" & BuildEditDeviceDropList() & "</td>")
        sb.Append("<td>" & BuildDroplist(eData.Type) & "</td>")
        sb.Append("<td>" & BuildDroplist(eData.Interval) & "</td>")
        sb.Append("<td nowrap>" & BuildRadioButtons(GraphData.DynamicCalc) & "</td>")
        ' The range controls sit in the "Dates" div, so the rDynamic postback can replace them
        ' with BuildDateArea.
        sb.Append("<td width='240' align='right' nowrap>" & BuildDateArea(GraphData.DynamicCalc <> 0) & "</td>")
        sb.Append("<td>" & BuildButton("MakeGraphLayer") & "</td><td>" & BuildButton("SaveGraphLayer") & "</td></tr>")
        sb.Append("</tr>")
        sb.Append("</table>")

        Dim oTab As New clsJQuery.jqSlidingTab("GraphEdit", pageName, False)
        ' -1 means no choice yet, and the tab then opens only for a layer that has been saved.
        If TabOpened < 0 Then TabOpened = IIf(GraphData.ID > 0, 1, 0)
        oTab.initiallyOpen = (TabOpened <> 0)
        oTab.toolTip = "This is the Graph scene editing area."

        oTab.tab.AddContent(sb.ToString)
        oTab.tab.name = "stGraphData"
        ' Both header states carry an Add button, posted as oAdd1 or oAdd2, which postBackProc
        ' handles the same way.
        oTab.tab.tabName.Unselected = "Create/Edit Graph:" & AddNBSP(4) & BuildButton("Add1")
        oTab.tab.tabName.Selected = "Create/Edit Graph:" & AddNBSP(4) & BuildButton("Add2")
        ' The builder is reused for the final markup once the form has been copied into the tab.
        sb.Clear()
        sb.Append(oTab.Build())

        If Rebuild Then
            divToUpdate.Add(sDivName, sb.ToString)
        Else
            Return "<div id='" & sDivName & "'>" & sb.ToString & "</div>"
        End If
    End Function

    ''' <summary>
    ''' Returns table rows of title, usage and cost. Stat 9 sums the live draw of the devices, stat
    ''' 10 gives the five rows that BuildGraphStatsArea passes in stats (cached in mReturnData), and
    ''' any other stat asks GetGraphStat for one usage and cost pair. With raw set, a single pair is
    ''' returned as "title,usage,cost" text instead of a row.
    ''' </summary>
    Public Function BuildGraphStatString(ByVal Title As String, ByVal stat As Integer, _
                                         Optional ByVal stats As SortedList(Of [Enum], String) = Nothing, _
                                         Optional ByVal raw As Boolean = False) As String

        Dim gstat As New SortedList(Of Double, Single)
        Dim sString As String = ""
        Dim sTitle As String = ""
        ' The three cells are the title, the usage and the cost; the currency symbol is put in
        ' front of the cost when the template is filled.
        Dim template As String = HTML_StartRow & _
                                 HTML_StartCell("tablecell", 1) & "{0}</td>" & _
                                 HTML_StartCell("tablecell", 1) & "{1}</td>" & _
                                 HTML_StartCell("tablecell", 1) & "{2}</td></tr>" & vbCrLf
        Dim sDevice As String = ""
        Dim sTotal As Double
        Dim sRate As Double
        Dim eStats As New List(Of eGraphStat)
        Dim sResult As String = ""
        Dim CultureInfo As New System.Globalization.CultureInfo _
            (System.Globalization.CultureInfo.CurrentCulture.Name)
        Dim CurrencyName As String = CultureInfo.NumberFormat.CurrencySymbol
        ' With no device list, every device whose converted type and subtype match the two numbers
        ' tested below is added to the total.
        If stat = 9 Then
            If Graph.dvRefs = "" Then
                ' The device list is locked so it cannot change while it is walked by index.
                SyncLock DeviceListSync.SyncRoot
                    For dvIndex As Integer = 0 To DeviceListSync.Count - 1
                        Dim dv As DeviceClass = DeviceListSync.GetByIndex(dvIndex)
                        If dv Is Nothing Then Continue For
                        If dv.HSDeviceType IsNot Nothing Then
                            Dim tt = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                            If tt.Type = 256 AndAlso tt.SubType = 1 Then
                                sTotal += dv.HSdevValue
                            End If
                        End If
                    Next
                End SyncLock
            Else
                ' Each numeric ref is resolved to a root device, and a child with exactly one
                ' associated device counts as that device. The "K" + ref key makes each root count
                ' once, because adding a key twice throws and the exception is ignored; refs
                ' "5,6", where 6 is a child of 5, give the single key "K5".
                Dim ref As String()
                Dim devices As New SortedList
                ref = Graph.dvRefs.Split(",")
                For ind As Integer = 0 To ref.Length - 1
                    Dim sref As String = ref(ind).Trim
                    If IsNumeric(sref) Then
                        Dim tdv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sref))
                        If tdv Is Nothing Then
                        ElseIf tdv.HSRelationship = Enums.eRelationship.Parent_Root Then
                            Try
                                devices.Add("K" & tdv.HSRef.ToString, tdv.HSRef)
                            Catch
                            End Try
                        ElseIf tdv.HSRelationship = Enums.eRelationship.Child Then
                            If tdv.HSAssociatedDevices IsNot Nothing AndAlso tdv.HSAssociatedDevices.Count = 1 Then
                                tdv = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(tdv.HSAssociatedDevices(0)))
                                If tdv IsNot Nothing Then
                                    Try
                                        devices.Add("K" & tdv.HSRef.ToString, tdv.HSRef)
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If

                Next
                If devices.Count > 0 Then
                    For Each Item As DictionaryEntry In devices
                        ' The total is the sum of the watts reported for each root device.
                        sTotal += Global_Utils.EnergyGetWattsByRef(Item.Value)
                    Next
                End If
            End If
            Try
                ' The rate comes from the config, with ".13" when no value is stored. If the
                ' conversion fails, sRate stays 0 and every cost shows as 0.
                sRate = Convert.ToDouble(GetConfigSetting("", "Settings", "gEnergyRatekwh", ".13"))
            Catch
            End Try
            ' The total is rounded to one decimal place before the conversion. For example, 1530 W
            ' at a rate of 0.13 gives the key 1.53 and a cost of Math.Round(0.1989, 2) = 0.2,
            ' shown as "1.53 KWatts" and the currency symbol with "0.2/hr".
            sTotal = Math.Round(sTotal, 1)

            If sTotal > 0 Then
                gstat.Add(sTotal / 1000, Math.Round(sTotal / 1000 * sRate, 2))
            Else
                ' A zero total still gives one pair, so the Current row shows numbers rather than
                ' "N/A".
                gstat.Add(0.0, 0)
            End If

        ElseIf stat = 10 Then
            Try
                ' The stats are loaded again only for a new page, a changed device list or a graph
                ' older than 15 minutes; otherwise the cached mReturnData is reused. gstat stays
                ' empty here, so the Select below takes its last branch.
                If NewPage Or StatdvRefs <> Graph.dvRefs OrElse DateDiff(DateInterval.Minute, Graph.DateGenerated, Now) > 15 Then
                    StatdvRefs = Graph.dvRefs
                    ' The stat keys are requested in the sorted order of the stats list, and the
                    ' titles are read back by index in that same order.
                    For Each statlevel In stats.Keys
                        eStats.Add(statlevel)
                    Next

                    mReturnData = HSDBEnergy.GetGraphStats(eStats, Graph.dvRefs, 1)
                End If
            Catch ex As Exception
                Dim s As String = ex.Message
            End Try
        Else
            ' Any other stat asks for one usage and cost pair for the current devices.
            gstat = HSDBEnergy.GetGraphStat(stat, Graph.dvRefs, 1)
        End If
        sTitle = Title
        Dim sDevices As String = "N/A"
        Dim sValues As String = "N/A"

        Select Case True
            ' With no pair and no cached table, a single row shows "N/A" for both values.
            Case gstat.Count = 0 And IsNothing(mReturnData)
                sResult = String.Format(template, sTitle, sDevices, CurrencyName & sValues)
            Case gstat.Count = 1
                sDevices = gstat.Keys(0)
                sValues = gstat.Values(0)
                If stat = 9 Then
                    sValues &= "/hr"
                    sDevices &= " KWatts"
                End If
                If raw Then
                    sResult = sTitle & "," & sDevices & "," & CurrencyName & sValues
                Else
                    sResult = String.Format(template, sTitle, sDevices, CurrencyName & sValues)
                End If

            ' Reads exactly five rows, one for each entry that BuildGraphStatsArea adds.
            Case Else
                For ind As Integer = 0 To 4
                    sDevices = mReturnData(ind, 0)
                    sValues = mReturnData(ind, 1)
                    sTitle = stats.Values(ind)
                    sResult &= String.Format(template, sTitle, sDevices, CurrencyName & sValues)
                Next
        End Select

        Return sResult
    End Function

    ''' <summary>
    ''' Builds the statistics table: a heading row, a column row with the local currency symbol, the
    ''' live "Current:" row from stat 9, and the five period rows from stat 10.
    ''' </summary>
    Public Function BuildGraphStatsArea(Optional ByVal Rebuild As Boolean = False) As String

        Dim sDivName As String = "GraphStats"
        Dim sb As New System.Text.StringBuilder
        Dim dStats As New SortedList(Of System.Enum, String)
        Dim CurrencyName As String
        Dim CultureInfo As New System.Globalization.CultureInfo _
            (System.Globalization.CultureInfo.CurrentCulture.Name)
        CurrencyName = CultureInfo.NumberFormat.CurrencySymbol

        sb.Append(HTML_StartTable(0, -1, -1, , , , -1, -1))

        sb.Append(HTML_StartRow)
        sb.Append(HTML_StartCell("tableheader", 3))
        sb.Append("Statistics")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)

        sb.Append(HTML_StartRow)
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append("Description")
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append("Usage (kwh)")
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append("Cost (" & CurrencyName & ")")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)


        ' The SortedList orders these by enum value, and BuildGraphStatString's rows follow that
        ' order.
        dStats.Add(eGraphStat.LastHour, "Last Hour:")
        dStats.Add(eGraphStat.Today, "Today:")
        dStats.Add(eGraphStat.ThisMonth, "This Month:")
        dStats.Add(eGraphStat.ProjectedDay, "Today Projected:")
        dStats.Add(eGraphStat.ProjectedMonth, "This Month Projected:")

        sb.Append(BuildGraphStatString("Current:", 9))
        sb.Append(BuildGraphStatString("", 10, dStats))

        sb.Append("</table>" & vbCrLf)

        If Rebuild Then
            divToUpdate.Add(sDivName, sb.ToString)
        Else
            Return "<div id='" & sDivName & "'>" & sb.ToString & "</div>"
        End If
    End Function

    ''' <summary>
    ''' Builds the droplist "dl" + Name, whose postback id is handled in postBackProc. Name chooses
    ''' the label, the source list and which ID is marked selected; the first item "--Select--" has
    ''' the value "0".
    ''' </summary>
    Public Function BuildDataDroplist(ByVal Name As String, Optional ByVal Rebuild As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        Dim drop As New clsJQuery.jqDropList("dl" & Name, PageName, True)

        Dim target As String = Name
        Dim ref As Integer
        Dim data As SortedList(Of Integer, String) = Nothing
        Select Case Name
            Case "DisplayGraphData"
                sb.Append("Select Graph: ")
                data = HSDBEnergy.GetGraphIDs(False)
                ref = Graph.ID
            Case "EditGraphData"
                sb.Append("Select Layer: ")
                data = HSDBEnergy.GetGraphDataIDs(True)
                ref = GraphData.ID
            Case "LinkGraphData"
                sb.Append("Select Graph: ")
                data = HSDBEnergy.GetGraphIDs(True)
                ref = Graph.ID
        End Select

        ' Value "0" matches no saved graph or layer, since the code uses 0 as the ID of a new one.
        drop.AddItem("--Select--", "0")
        If Not data Is Nothing Then
            For Each kvp As KeyValuePair(Of Integer, String) In data
                drop.AddItem(kvp.Value, kvp.Key, kvp.Key = ref)
            Next
        End If

        sb.Append(drop.Build)

        If Rebuild Then
            divToUpdate.Add(target, sb.ToString)
        Else
            Return "<div id='" & target & "'>" & sb.ToString & "</div>"
        End If
    End Function
    Public Function BuildLinkGraphDataDroplist(Optional ByVal Rebuild As Boolean = False) As String
        Dim sName As String = "LinkGraphData"
        Return BuildDataDroplist(sName, Rebuild)
    End Function
    Public Function BuildEditGraphDataDroplist(Optional ByVal Rebuild As Boolean = False) As String
        Dim sName As String = "EditGraphData"
        Return BuildDataDroplist(sName, Rebuild)
    End Function
    Public Function BuildDisplayGraphDroplist(Optional ByVal Rebuild As Boolean = False) As String
        Dim sName As String = "DisplayGraphData"
        Return BuildDataDroplist(sName, Rebuild)
    End Function

    ''' <summary>
    ''' Builds the device multiselect "dl" + Name, which posts either its ".close" selection or one
    ''' "name_ref" field per change. The layer form shows the layer's devices, and the other lists
    ''' show Graph.dvRefs, filling it with every device when it is empty. For a graph with no ID
    ''' every device is shown as selected.
    ''' </summary>
    Public Function BuildDeviceDroplist(ByVal Name As String, Optional ByVal Rebuild As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        Dim drop As New clsJQuery.jqMultiSelect("dl" & Name, PageName, False)
        Dim target As String = Name
        Dim vals As String
        Dim select_kvp As Boolean = True
        If dvRefs.Count = 0 Then
            dvRefs = HSDBEnergy.GetEnergyRefs(False)
        End If
        drop.label = "Select Devices"
        drop.width = 200

        Select Case Name
            Case "EditdvRefs"
                vals = IIf(GraphData.dvRefs Is Nothing, "", GraphData.dvRefs)
            Case Else
                If Graph.dvRefs Is Nothing OrElse Graph.dvRefs = "" Then
                    Graph.dvRefs = String.Join(",", dvRefs.Keys)
                End If

                vals = Graph.dvRefs
        End Select

        ' The list is wrapped in "|" so that each ref is matched only as a whole entry.
        vals = "|" & vals.Replace(",", "|") & "|"

        If Not dvRefs Is Nothing Then
            ' Each build seeds GraphdvRefs afresh, so drawing the tab again does not append the
            ' refs to the last list.
            If Name = "GraphdvRefs" And Graph.ID = 0 Then GraphdvRefs = ""
            For Each kvp As KeyValuePair(Of Integer, String) In dvRefs
                ' A new graph (ID 0) shows every device as selected. For the link tab the same
                ' refs were added to GraphdvRefs, so the saved list matches what is shown.
                If vals.Contains("|" & kvp.Key & "|") Or Graph.ID = 0 Then
                    select_kvp = True
                Else
                    select_kvp = False
                End If
                drop.AddItem(kvp.Value, kvp.Key, select_kvp)
                If Name = "GraphdvRefs" And Graph.ID = 0 Then
                    GraphdvRefs &= kvp.Key & "|"
                End If
            Next

            ' Only GraphdvRefs is trimmed here, whichever list was built.
            If Right(GraphdvRefs, 1) = "|" Then
                GraphdvRefs = Left(GraphdvRefs, GraphdvRefs.Length - 1)
            End If

        End If

        sb.Append(drop.Build)

        If Rebuild Then
            divToUpdate.Add(target, sb.ToString)
        Else
            Return "<div id='" & target & "'>" & sb.ToString & "</div>"
        End If
    End Function

    Public Function BuildEditDeviceDropList(Optional ByVal Rebuild As Boolean = False) As String
        Dim sName As String = "EditdvRefs"
        Return BuildDeviceDroplist(sName, False)
    End Function
    Public Function BuildDisplayDeviceDropList(Optional ByVal Rebuild As Boolean = False) As String
        Dim sName As String = "DisplaydvRefs"
        Return BuildDeviceDroplist(sName, False)
    End Function
    Public Function BuildGraphDeviceDropList(Optional ByVal Rebuild As Boolean = False) As String
        Dim sName As String = "GraphdvRefs"
        Return BuildDeviceDroplist(sName, False)
    End Function
    ''' <summary>
    ''' The dynamic form shows Timespan and GoBack boxes with their interval droplists, and the
    ''' static form shows start and end date pickers that fall back to today when the layer has no
    ''' date. The markup lives in the "Dates" div.
    ''' </summary>
    Public Function BuildDateArea(Optional ByVal Dynamic As Boolean = False, Optional ByVal Rebuild As Boolean = False) As String
        Dim Name As String = "Dates"
        Dim sb As New System.Text.StringBuilder
        Dim GoBack, Timespan As Integer

        If Dynamic Then
            GoBack = GraphData.GoBack
            Timespan = GraphData.Timespan

            ' The box names are the keys PopulateGraphData reads, and for a saved layer the boxes
            ' post as oTimespan and oGoBack.
            sb.Append("Show Data For " & BuildTextBox("Timespan", Timespan, 2, True) & BuildDroplist2("tsInterval", False, True) & "<br>")
            sb.Append("Go Back " & BuildTextBox("GoBack", GoBack, 2, True) & BuildDroplist2("gbInterval", False, True))

        Else
            ' The picker names StartDate and EndDate are the fields that PopulateGraphData parses
            ' with IsDate.
            Dim sdate As New clsJQuery.jqDatePicker("StartDate", Nothing, pageName, False)
            sdate.multipleDates = False
            sdate.allowWildcards = False
            sdate.defaultDate = IIf(GraphData.StartDate Is Nothing, Now.Date, GraphData.StartDate)
            sdate.size = 12
            sb.Append(sdate.Build)
            sdate = New clsJQuery.jqDatePicker("EndDate", Nothing, pageName, False)
            sdate.multipleDates = False
            sdate.allowWildcards = False
            sdate.defaultDate = IIf(GraphData.EndDate Is Nothing, Now.Date, GraphData.EndDate)
            sdate.size = 12
            sb.Append(sdate.Build)
        End If

        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
        Return ""
    End Function
    Public Function BuildHiddenField(ByVal Name As String, ByVal Value As String) As String
        Return "<input type='hidden' name='" & Name & "' ' value='" & HttpUtility.HtmlEncode(Value) & "'>"
    End Function
    ''' <summary>
    ''' For a saved layer with ToSubmit set it builds a text box with id "o" + Name that posts on
    ''' each change, for example oTimespan or oGraphName. Otherwise it writes a plain HTML-encoded
    ''' input whose value is sent only with a button's form.
    ''' </summary>
    Public Function BuildTextBox(ByVal Name As String, ByVal Value As String, Optional ByVal size As Integer = 15, Optional ByVal ToSubmit As Boolean = False) As String
        If ToSubmit And GraphData.ID > 0 Then
            Dim sbtn As New clsJQuery.jqTextBox(Name, "", Value, PageName, size, True)
            sbtn.id = "o" & Name
            Return sbtn.Build()
        Else
            Return "<input type='text' name='" & Name & "' size='" & size & "' value='" & HttpUtility.HtmlEncode(Value) & "'>"
        End If

    End Function
    ''' <summary>
    ''' Builds the autosubmit "DefaultGraph" checkbox; its "checked" or "unchecked" postback is
    ''' handled in postBackProc.
    ''' </summary>
    Public Function BuildCheckBox(ByVal Checked As Boolean, Optional ByVal Rebuild As Boolean = False) As String
        Dim Name As String = "DefaultCheckbox"
        Dim sb As New System.Text.StringBuilder

        Dim checkbox As New clsJQuery.jqCheckBox("DefaultGraph", "Is Default:", pageName, True, False)
        checkbox.checked = Checked
        checkbox.LabelOnLeft = True
        sb.Append(checkbox.Build())

        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds the Static/Dynamic radio pair named rDynamic, whose postback swaps the date area.
    ''' </summary>
    Function BuildRadioButtons(Optional ByVal Selected As eRadioButton = eRadioButton._Static) As String
        Dim rbuttons As New clsJQuery.jqRadioButton("rDynamic", PageName, False)
        Dim sb As New System.Text.StringBuilder

        rbuttons.values.Add("Static", "0")
        rbuttons.values.Add("Dynamic", "1")
        rbuttons.checked = Selected.ToInt
        sb.Append(rbuttons.Build)
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Builds the display tab's Usage/Cost choice from Graph.YAxis, which CreateGraph copies from
    ''' the first layer. It is disabled for a multi-layered graph, and it returns its markup even
    ''' when Rebuild is set.
    ''' </summary>
    Function BuildDisplayYAxisRadioButtons(Optional ByVal Rebuild As Boolean = False) As String
        Dim rbuttons As New clsJQuery.jqRadioButton("DisplayYAxis", PageName, False)
        Dim sb As New System.Text.StringBuilder
        Dim Name As String = "DisplayYAxis"

        ' With several layers the choice is disabled, so the axis cannot be changed from the
        ' display tab.
        If Graph.MultiLayered Then rbuttons.enabled = False
        rbuttons.buttonset = False
        rbuttons.values.Add(eYAxisType.Usage.Description, 0)
        rbuttons.values.Add(eYAxisType.Cost.Description, 1)

        rbuttons.checked = Graph.YAxis
        sb.Append(rbuttons.Build())

        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Builds the layer's own Usage/Cost choice named rYAxis. It does not post by itself; its value
    ''' is read with the next form postback.
    ''' </summary>
    Function BuildYAxisRadioButtons(Optional ByVal Selected As eYAxisType = eYAxisType.Usage) As String
        Dim rbuttons As New clsJQuery.jqRadioButton("rYAxis", PageName, False)
        Dim sb As New System.Text.StringBuilder

        rbuttons.buttonset = False

        rbuttons.values.Add(eYAxisType.Usage.Description, 0)
        rbuttons.values.Add(eYAxisType.Cost.Description, 1)

        rbuttons.checked = Selected.ToInt
        sb.Append(rbuttons.Build)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the "o" + Name droplist for a layer's type or interval: a blank "--Select--" item and
    ''' then one item per enum value, selecting the one equal to the layer's current number.
    ''' </summary>
    Function BuildDroplist(ByVal EnumType As eData, Optional ByVal Rebuild As Boolean = False, Optional ByVal Name As String = "", Optional ByVal ToSubmit As Boolean = False) As String
        Dim arr_Enum_Type As Array = Nothing
        Dim sb As New System.Text.StringBuilder
        Dim selected As Integer
        Dim CurrentValue As Object

        '***********  Reload objects  ************
        Select Case EnumType
            Case eData.Type
                arr_Enum_Type = [Enum].GetValues(GetType(eType))
                selected = GraphData.Type
            Case eData.Interval
                arr_Enum_Type = [Enum].GetValues(GetType(eInterval))
                selected = GraphData.Interval
        End Select

        ' A new layer never posts droplist changes on its own; its values are sent with the Create
        ' or Save button.
        If GraphData.ID = 0 Then ToSubmit = False

        If Name = "" Then Name = EnumType.ToString()
        Dim droplist As New clsJQuery.jqDropList("o" & Name, PageName, ToSubmit)

        ' The blank value is what CheckData reports as no choice made.
        droplist.AddItem("--Select--", "", False)
        For Each CurrentValue In arr_Enum_Type
            droplist.AddItem(CurrentValue.ToString, CurrentValue, CurrentValue = selected)
        Next
        sb.Append(droplist.Build())
        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
    End Function

    ''' <summary>
    ''' Builds an interval droplist whose selected value comes from tsInterval, gbInterval or
    ''' Interval by name. It returns the markup directly and has no div of its own.
    ''' </summary>
    Function BuildDroplist2(ByVal Name As String, Optional ByVal Rebuild As Boolean = False, Optional ByVal ToSubmit As Boolean = False) As String
        Dim arr_Enum_Type As Array = Nothing
        Dim target As String = Name
        Dim CurrentValue As Object
        Dim sb As New System.Text.StringBuilder
        Dim selected As Integer

        arr_Enum_Type = [Enum].GetValues(GetType(eInterval))
        Select Case Name
            Case "tsInterval"
                selected = GraphData.tsInterval
            Case "gbInterval"
                selected = GraphData.gbInterval
            Case Else
                selected = GraphData.Interval
        End Select

        If GraphData.ID = 0 Then ToSubmit = False

        Dim droplist As New clsJQuery.jqDropList("o" & Name, PageName, ToSubmit)

        droplist.AddItem("--Select--", "", False)
        For Each CurrentValue In arr_Enum_Type
            droplist.AddItem(CurrentValue.ToString, CurrentValue, CurrentValue = selected)
        Next
        sb.Append(droplist.Build())

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Writes an img tag only when Dir finds a file in DirGraphPath. The edit area points at the
    ''' layer image and every other area at the main graph image, with a random query value so the
    ''' browser loads the fresh file.
    ''' </summary>
    Private Function BuildGraphicsArea(ByVal Name As String, Optional ByVal Rebuild As Boolean = False, Optional ByVal ShowImage As Boolean = True) As String
        Dim target As String = Name
        Dim sb As New System.Text.StringBuilder

        If ShowImage Then
            ' Dir returns "" for a folder with no files, and the area is then left empty.
            Dim FirstFile As String = Dir(DirGraphPath)
            Select Case Name
                Case "EditGraphics"
                    HTMLGraphPath = HTMLPath & LayerImage
                Case Else
                    HTMLGraphPath = HTMLPath & GraphImage
            End Select
            If FirstFile.Length > 0 Then
                sb.Append("<img src='" & HTMLGraphPath & "?random=" & rnd.Next.ToString() & "' alt='Energy Graph'>")
            End If
        End If
        If Rebuild Then
            divToUpdate.Add(target, sb.ToString)
        Else
            Return "<div id='" & target & "'>" & sb.ToString & "</div>"
        End If
        Return ""
    End Function
    Private Function BuildLinkGraphicsArea(Optional ByVal Rebuild As Boolean = False) As String
        Dim sName As String = "LinkGraphics"
        Return BuildGraphicsArea(sName, Rebuild, True)
    End Function
    ''' <summary>
    ''' The layer preview is rendered only on a rebuild, such as a click on the Create button, and
    ''' the first build of the page leaves the edit area empty.
    ''' </summary>
    Private Function BuildEditGraphicsArea(Optional ByVal Rebuild As Boolean = False) As String
        If Rebuild Then
            CreateGraphLayer(GraphData)
        End If
        Dim b As Boolean
        If Rebuild Then b = True
        Return BuildGraphicsArea("EditGraphics", Rebuild, b)
    End Function
    ''' <summary>
    ''' Renders again when the image is more than 15 minutes old, another graph is chosen, or a
    ''' render is forced; otherwise the saved file is reused. For example, a graph rendered at 10:00
    ''' is reused at 10:10 and rendered again at 10:16. Outside a page build the stats area is
    ''' queued as well, so its numbers match the new render.
    ''' </summary>
    Function BuildDisplayGraphicsArea(Optional ByVal Rebuild As Boolean = False, Optional ByVal bCreateGraph As Boolean = False) As String
        If DateDiff(DateInterval.Minute, Graph.DateGenerated, Now) > 15 Or LastGraphID <> Graph.ID Or bCreateGraph Then
            CreateGraph(Graph)
            If Not NewPage Then
                BuildGraphStatsArea(True)
            End If
            LastGraphID = Graph.ID
            Graph.DateGenerated = Now
        End If
        Return BuildGraphicsArea("DisplayGraphics", Rebuild, True)
    End Function

    ''' <summary>
    ''' Buttons get the id "o" + Name, which is the postback id postBackProc expects, for example
    ''' oSaveGraph. A hidden button returns "&amp;nbsp;": Save on a locked layer, Save on a saved
    ''' graph, and Delete on a graph with no ID.
    ''' </summary>
    Public Function BuildButton(ByVal Name As String) As String
        Dim label As String = ""
        Dim sbtn As New clsJQuery.jqButton(Name, "", PageName, True)
        Dim image As String = ""
        Dim show As Boolean = True
        Select Case Name
            Case "MakeGraphLayer"
                label = "Create"
            Case "SaveGraphLayer"
                If GraphData.IsLocked Then
                    show = False
                Else
                    label = "Save"
                End If
            Case "SaveGraph"
                If Graph.ID > 0 Then
                    show = False
                Else
                    label = "Save"
                End If
            Case "Add1", "Add2", "AddGraph"
                image = "/images/HomeSeer/ui/Add_Below.png"
            Case "DeleteLayer"
                image = "/images/HomeSeer/ui/Delete.png"
            Case "DeleteGraph"
                If Graph.ID = 0 Then
                    show = False
                Else
                    image = "/images/HomeSeer/ui/Delete.png"
                End If
        End Select
        If show Then
            sbtn.id = "o" & Name
            sbtn.imagePathNormal = image
            sbtn.label = label
            Return sbtn.Build()
        Else
            Return "&nbsp;"
        End If
    End Function

    ''' <summary>
    ''' Shows the text in the "message" div and starts the timer that later clears it (see
    ''' TimerEnabled).
    ''' </summary>
    Public Sub PostMessage(ByVal sMessage As String)
        divToUpdate.Add("message", sMessage)
        pageCommands.Add("starttimer", "")
        TimerEnabled = True
    End Sub

    ''' <summary>
    ''' Whatever graph is passed, the returned ID is stored in Graph.ID, so callers pass Graph
    ''' itself.
    ''' </summary>
    Public Sub SaveGraph(ByVal Data As EnergyGraph)
        Dim id = HSDBEnergy.SaveGraph(Data)
        Graph.ID = id
    End Sub
    ''' <summary>
    ''' The layer is saved through hsiface and its ID is stored in GraphData. "Data Saved" is posted
    ''' on each call, including every interval change that saves at once.
    ''' </summary>
    Public Sub SaveGraphData(ByVal Data As EnergyGraphData)
        Dim id = hsiface.Energy_SaveGraphData(Data)
        GraphData.ID = id
        PostMessage("Data Saved")
    End Sub
    ''' <summary>
    ''' A saved graph gets its links written at once. A graph with no ID holds the list in LayerList
    ''' until oSaveGraph has given it an ID.
    ''' </summary>
    Public Sub SaveGraphLinks(ByVal Layers As String)
        If Graph.ID > 0 Then
            Dim ints As New List(Of Integer)
            ' A list never set or emptied gives no links.
            Dim strings As String() = If(Layers, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            ' Every entry must parse as an integer.
            ints.AddRange(Array.ConvertAll(Of String, Integer)(strings, Function(str) Integer.Parse(str)))
            ' The list of IDs replaces the links stored for the graph.
            HSDBEnergy.SaveGraphLinks(Graph.ID, ints)
        Else
            LayerList = Layers
        End If
    End Sub

    ''' <summary>
    ''' Gives the seconds in one eInterval step; Week, for example, is 7 × 86400 = 604800. Month and
    ''' quarter are fixed lengths, not calendar months, and an unmatched value returns 0.
    ''' </summary>
    Public Function ConvertToSeconds(ByVal Interval As eInterval) As Integer
        Select Case Interval
            Case eInterval.Minute
                Return 60
            Case eInterval.Hour
                Return 3600
            Case eInterval.Day
                Return 86400
            Case eInterval.Week
                Return 604800
            Case eInterval.Month
                Return 2627424
            Case eInterval.Quarter
                Return 7882272
            Case eInterval.Year
                Return 31536000
        End Select
    End Function

    ''' <summary>
    ''' Moves a time back to the start of its interval. Days and months are subtracted first, and
    ''' then the value is formatted with the culture's short patterns and parsed back into a Date,
    ''' which drops the parts those patterns leave out. For a quarter, day 17 of month 5 at 14:37:52
    ''' goes to day 1, then back one month to month 4, and then to midnight.
    ''' </summary>
    Function SetToIntervalFirst(ByVal CurrentDate As Date, ByVal Interval As eInterval) As Date
        Dim defaultshortdatepattern As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        Dim defaultshorttimepattern As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern

        Select Case Interval
            Case eInterval.Minute
                ' With the usual short time pattern this keeps hours and minutes and drops the
                ' seconds.
                CurrentDate = CurrentDate.ToString(defaultshortdatepattern & " " & defaultshorttimepattern)
            Case eInterval.Hour
                CurrentDate = CurrentDate.ToString(defaultshortdatepattern & " " & defaultshorttimepattern)
                ' Subtracting the minutes leaves the top of the hour.
                CurrentDate = CurrentDate.AddMinutes(CurrentDate.Minute * (-1))
            Case eInterval.Day
                CurrentDate = CurrentDate.ToString(defaultshortdatepattern)
            Case eInterval.Week
                ' DayOfWeek is 0 on Sunday, so the week starts on Sunday.
                CurrentDate = CurrentDate.AddDays(CurrentDate.DayOfWeek * (-1))
                CurrentDate = CurrentDate.ToString(defaultshortdatepattern)
            Case eInterval.Month
                CurrentDate = CurrentDate.AddDays((CurrentDate.Day - 1) * (-1))
                CurrentDate = CurrentDate.ToString(defaultshortdatepattern)
            Case eInterval.Quarter
                CurrentDate = CurrentDate.AddDays((CurrentDate.Day - 1) * (-1))
                Select Case CurrentDate.Month
                    ' Quarters start in months 1, 4, 7 and 10; the other months step back one or
                    ' two months.
                    Case 2, 5, 8, 11
                        CurrentDate = CurrentDate.AddMonths(-1)
                    Case 3, 6, 9, 12
                        CurrentDate = CurrentDate.AddMonths(-2)

                End Select
                CurrentDate = CurrentDate.ToString(defaultshortdatepattern)
            Case eInterval.Year
                ' Day 1 first, then month 1, gives the first day of the year, and formatting
                ' clears the time.
                CurrentDate = CurrentDate.AddDays((CurrentDate.Day - 1) * (-1))
                CurrentDate = CurrentDate.AddMonths((CurrentDate.Month - 1) * (-1))
                CurrentDate = CurrentDate.ToString(defaultshortdatepattern)
        End Select

        Return CurrentDate
    End Function

    ''' <summary>
    ''' Wraps the layer in a temporary graph whose LinkedIDs is the layer ID. IsLayer makes
    ''' CreateGraph draw the in-memory GraphData, including unsaved edits, into the layer image
    ''' file.
    ''' </summary>
    Sub CreateGraphLayer(ByVal Data As EnergyGraphData)
        Dim NewGraph As New EnergyGraph
        NewGraph.Name = Data.Name
        NewGraph.LinkedIDs = Data.ID
        CreateGraph(NewGraph, , True)

    End Sub
    ''' <summary>
    ''' Builds a pane and styles it from the positional AdditionalParameters: 0 page colour, 1 chart
    ''' colour, 2 and 3 the first two series colours, 4 the fill angle, 5 the text colour, 6 and 7
    ''' the Y and X axis colours. It then adds one series per layer and either returns the image
    ''' (IsMobile) or saves it as a jpeg and returns Nothing.
    ''' </summary>
    Function CreateGraph(ByVal Data As EnergyGraph, Optional ByVal IsMobile As Boolean = False, Optional ByVal IsLayer As Boolean = False) As Image
        Dim oGraph As Graph
        Dim temp() As Double = Nothing
        Dim Name As String = Data.Name
        Dim GraphDataElement As EnergyGraphData = Nothing
        Dim GraphDataElements As List(Of EnergyGraphData) = Nothing
        Dim NewColors(3) As System.Drawing.Color, ColorCount As Integer = 0, LayerIDs As New List(Of Integer)
        Dim Initial As Boolean = True
        ' The list is read by position up to index 7. With fewer entries the lookups throw, the
        ' outer Catch logs the error and no image is made.
        Dim AdditionalParameters = Data.AdditionalParameters.Split(",")
        Try

            oGraph = New Graph(Data.Width, Data.Height)
            Dim oPane As GraphPane = oGraph.GraphPane

            With oPane
                ' A graph with no LinkedIDs uses the layers linked to it in the database; a layer
                ' preview passes its own ID here.
                If Data.LinkedIDs = "" Then
                    LayerIDs = HSDBEnergy.GetGraphDataIDs(Data.ID)
                Else
                    LayerIDs.AddRange(Array.ConvertAll(Of String, Integer)(Data.LinkedIDs.Split(","), Function(str) Integer.Parse(str)))
                End If


                ' The legend appears only when there is more than one layer, floating at the top
                ' right of the chart.
                If LayerIDs.Count > 1 Then
                    .Legend.IsVisible = True
                    .Legend.Border.IsVisible = False
                    .Legend.Position = LegendPos.Float
                    .Legend.Location = New Location(1, 0.02F, CoordType.ChartFraction, AlignH.Right, AlignV.Top)
                Else
                    .Legend.IsVisible = False

                End If
                .Title.Text = Name
                .XAxis.Title.Text = "Time"
                .XAxis.MajorTic.IsOpposite = False
                .XAxis.MinorTic.IsOpposite = False
                .YAxis.MajorTic.IsOpposite = False
                .YAxis.MinorTic.IsOpposite = False
                .X2Axis.IsVisible = False
                .Y2Axis.IsVisible = False

                .Border.IsVisible = False
                .Chart.Border.IsVisible = False
                .YAxis.MajorGrid.IsVisible = True
                ' Colours are parsed as HTML colour strings by ColorTranslator.
                Dim gColor As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(AdditionalParameters(0))
                Dim cColor As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(AdditionalParameters(1))
                NewColors(0) = System.Drawing.ColorTranslator.FromHtml(AdditionalParameters(2))
                NewColors(1) = System.Drawing.ColorTranslator.FromHtml(AdditionalParameters(3))
                NewColors(2) = System.Drawing.Color.Yellow
                NewColors(3) = System.Drawing.Color.Black

                ' Entry 4 is the fill angle. An angle of 0 uses the same colour at both ends,
                ' giving a flat fill, while other values blend from white to the colour.
                If AdditionalParameters(4) = 0 Then
                    .Fill = New Fill(gColor, gColor, AdditionalParameters(4))
                Else
                    .Fill = New Fill(System.Drawing.Color.White, gColor, AdditionalParameters(4))
                End If
                If AdditionalParameters(4) = 0 Then
                    .Chart.Fill = New Fill(cColor, cColor, AdditionalParameters(4))
                Else
                    .Chart.Fill = New Fill(System.Drawing.Color.White, cColor, AdditionalParameters(4))
                End If
                .XAxis.Type = AxisType.Text

                Dim gName_Color As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(AdditionalParameters(5))
                .Title.FontSpec.FontColor = gName_Color
                .XAxis.Scale.FontSpec.FontColor = gName_Color
                .YAxis.Scale.FontSpec.FontColor = gName_Color
                .XAxis.Title.FontSpec.FontColor = gName_Color
                .YAxis.Title.FontSpec.FontColor = gName_Color
                If .Legend.IsVisible Then
                    .Legend.FontSpec.FontColor = gName_Color
                    .Legend.Fill.Color = gColor
                End If

                Dim y_Axis_Color As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(AdditionalParameters(6))
                Dim x_Axis_Color As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(AdditionalParameters(7))
                .YAxis.Color = y_Axis_Color
                .YAxis.MajorTic.Color = y_Axis_Color
                .YAxis.MinorTic.Color = y_Axis_Color
                .XAxis.Color = x_Axis_Color
                .XAxis.MajorTic.Color = x_Axis_Color
                .XAxis.MinorTic.Color = x_Axis_Color
                .YAxis.MajorGrid.Color = gColor
                .YAxis.MajorGrid.DashOff = 0
                .XAxis.Scale.FontSpec.Angle = 0
                .XAxis.MajorTic.Size = 5

            End With

            ' For a layer preview every ID uses the in-memory GraphData instead of reading the
            ' layer from the database.
            For Each ID As Integer In LayerIDs
                If IsLayer Then
                    GraphDataElement = GraphData
                Else
                    GraphDataElement = HSDBEnergy.GetGraphData(ID)
                End If
                ' Only the first layer is involved: a pending display axis choice is pushed onto
                ' it once and the flag cleared, or else its axis is copied into the page's Graph
                ' so the display radio buttons show it.
                If YAxisChanged Then
                    GraphDataElement.YAxis = Data.YAxis
                    YAxisChanged = False
                ElseIf Not Me.Graph Is Nothing And Initial Then
                    Me.Graph.YAxis = GraphDataElement.YAxis
                End If
                ' The graph's device list replaces each layer's own, and the parameters are copied
                ' so GeneratePaneLayer can read the fill angle.
                If Data.dvRefs <> "" Then GraphDataElement.dvRefs = Data.dvRefs
                GraphDataElement.AdditionalParameters = Data.AdditionalParameters
                GeneratePaneLayer(GraphDataElement, oPane, NewColors(ColorCount), Initial)

                ColorCount += 1
                ' The four colours repeat, so a fifth layer is drawn in the first layer's colour.
                If ColorCount = NewColors.GetLength(0) Then
                    ColorCount = 0
                End If
                Initial = False
            Next


            Try
                ' AxisChange works out the scales from the data. A failure is logged and the image
                ' is still produced.
                oGraph.AxisChange()
            Catch ex As Exception
                WriteMon("Error0", "Error in AxisChange:" & ex.Message)
            End Try
            Try
                If Not IO.Directory.Exists(DirGraphPath) Then
                    IO.Directory.CreateDirectory(DirGraphPath)
                End If
            Catch ex As Exception
                WriteMon("Error1", "Error saving image:" & ex.Message)
            End Try


            ' The mobile call returns the image at once and writes no file.
            If IsMobile Then
                Dim imageMobile = oGraph.GenerateImage()
                Return imageMobile
            Else
                If IsLayer Then
                    AppGraphPath = DirGraphPath & LayerImage
                Else
                    AppGraphPath = DirGraphPath & GraphImage
                End If
            End If

            ' The layer preview and the main graph go to separate files, chosen just above.
            oGraph.SaveToImage(AppGraphPath, SyvoNia.Graph.ImageTypes.jpeg)

        Catch ex As Exception
            WriteMon("Error", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Turns one layer into a series on the pane. It works out the date range, gets the energy
    ''' records through GetHistory, and spreads each record evenly over fixed-size slots, filling
    ''' zero slots before and after the data. It then sums the slots into one column per
    ''' Data.Interval step, sets the axis labels for the first layer only, and adds a bar, line, pie
    ''' or candlestick series.
    ''' </summary>
    Sub GeneratePaneLayer(ByVal Data As EnergyGraphData, ByRef oPane As GraphPane, Optional ByVal oColor As System.Drawing.Color = Nothing, Optional ByRef InitialLayer As Boolean = True)
        Dim lPane As New PointPairList
        Dim myData As PointPair = Nothing
        Dim aryPageEnergy As List(Of EnergyData)
        Dim PageEnergy As New EnergyData(1)
        Dim TotalWatts As Single = 0
        Dim TotalSecs As Single = 0
        Dim LastSecs As Date
        Dim PreviousWattage As Single = 0
        Dim CorrectedWattage As Single = 0
        Dim IntervalAmount As Single = 0
        Dim LayerTotal As Double
        Dim intcalcInterval As Single
        Dim MinDataIndex As Integer
        Dim ind As Integer
        Dim AddCount As Single


        Dim NewGraphName As String = Data.Name
        Dim temp() As Double = Nothing

        Dim CultureInfo As New System.Globalization.CultureInfo _
            (System.Globalization.CultureInfo.CurrentCulture.Name)
        Dim dateTimeInfo As System.Globalization.DateTimeFormatInfo = CultureInfo.DateTimeFormat
        Dim sShortDatePattern = dateTimeInfo.ShortDatePattern
        Dim sLongTimePattern = dateTimeInfo.LongTimePattern
        Dim sDateSeparator = dateTimeInfo.DateSeparator
        Dim sNumberFormatInfo As System.Globalization.NumberFormatInfo = CultureInfo.NumberFormat
        Dim CurrencyName As String = sNumberFormatInfo.CurrencySymbol
        Dim DateFormat As String = sShortDatePattern
        ' The year letters are removed from the short date pattern and a separator left at either
        ' end is trimmed, so "M/d/yyyy" becomes "M/d/" and then "M/d".
        DateFormat = DateFormat.Replace("y", "")
        DateFormat = DateFormat.Replace("Y", "")
        ' An empty pattern here would throw, and the outer handler only covers the code after this
        ' block.
        If DateFormat.Substring(0, 1) = sDateSeparator Then
            DateFormat = DateFormat.Substring(1, DateFormat.Length - 1)
        ElseIf DateFormat.Substring(DateFormat.Length - 1, 1) = sDateSeparator Then
            DateFormat = DateFormat.Substring(0, DateFormat.Length - 1)
        ElseIf DateFormat.Contains(sDateSeparator & sDateSeparator) Then
            DateFormat.Replace(sDateSeparator & sDateSeparator, sDateSeparator)
        End If


        ' A colour left at its default compares equal to Nothing, so a layer drawn without a
        ' colour is dark blue.
        If oColor = Nothing Then
            oColor = System.Drawing.Color.DarkBlue
        End If

        Try
            Dim dtTemp As Date
            Dim edTemp As Date

            ' A dynamic layer starts at now minus GoBack × one gbInterval, moved back to that
            ' interval's start, and ends Timespan × one tsInterval later, less one second. At
            ' 14:00 with GoBack 1 day and Timespan 1 day, the range runs from midnight yesterday
            ' to 23:59:59 yesterday.
            If Data.DynamicCalc Then
                intcalcInterval = ConvertToSeconds(Data.gbInterval)
                dtTemp = DateAdd(DateInterval.Second, -(Data.GoBack * intcalcInterval), Now())

                dtTemp = SetToIntervalFirst(dtTemp, Data.gbInterval)

                intcalcInterval = ConvertToSeconds(Data.tsInterval)
                edTemp = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Second, Data.Timespan * intcalcInterval, dtTemp))
            Else
                ' A static layer uses its stored dates, with the end moved to 23:59:59 so the
                ' whole last day is included.
                dtTemp = Data.StartDate.Value
                edTemp = Data.EndDate.Value
                edTemp = DateAdd(DateInterval.Hour, 23 - edTemp.Hour, edTemp)
                edTemp = DateAdd(DateInterval.Minute, 59 - edTemp.Minute, edTemp)
                edTemp = DateAdd(DateInterval.Second, 59 - edTemp.Second, edTemp)

            End If

            ' GetHistory reads the range from these two fields, so they are set before the call.
            Data.StartDate = dtTemp
            Data.EndDate = edTemp

            aryPageEnergy = GetHistory(Data)


            ' The end date is cut back to the day after the records have been read.
            Data.EndDate = CDate(edTemp.ToString(sShortDatePattern))
            ' From here intcalcInterval is the width of one column in seconds.
            intcalcInterval = ConvertToSeconds(Data.Interval)


            Dim dtStart As Date = dtTemp
            Dim dtEnd As Date = edTemp

            ' A static range is widened to whole columns: weeks run Sunday to Saturday, months
            ' from the 1st to the last day, quarters from the first month of the start's quarter
            ' to the end of the end's quarter, and years from the first of the first month to day
            ' 31 of month 12.
            If Not Data.DynamicCalc Then
                Select Case Data.Interval
                    Case eGraphInterval.Weekly
                        dtStart = DateAdd(DateInterval.Day, -dtStart.DayOfWeek, dtStart)
                        dtEnd = DateAdd(DateInterval.Day, 6 - dtEnd.DayOfWeek, dtEnd)
                    Case eGraphInterval.Monthly
                        ' For months the end goes to day 1, forward one month and back one day, so
                        ' an end on day 20 becomes the last day of that month.
                        dtStart = DateAdd(DateInterval.Day, 1 - dtStart.Day, dtStart)
                        dtEnd = DateAdd(DateInterval.Day, 1 - dtEnd.Day, dtEnd)
                        dtEnd = DateAdd(DateInterval.Month, 1, dtEnd)
                        dtEnd = DateAdd(DateInterval.Day, -1, dtEnd)
                    Case eGraphInterval.Quarterly
                        dtStart = DateAdd(DateInterval.Day, 1 - dtStart.Day, dtStart)
                        dtEnd = DateAdd(DateInterval.Day, 1 - dtEnd.Day, dtEnd)
                        dtEnd = DateAdd(DateInterval.Month, 1, dtEnd)
                        dtEnd = DateAdd(DateInterval.Day, -1, dtEnd)
                        Select Case dtStart.Month
                            Case 2, 5, 8, 11
                                dtStart = DateAdd(DateInterval.Month, -1, dtStart)
                            Case 3, 6, 9, 12
                                dtStart = DateAdd(DateInterval.Month, -2, dtStart)
                        End Select
                        Select Case dtEnd.Month
                            Case 1, 4, 7, 10
                                dtEnd = DateAdd(DateInterval.Month, 2, dtEnd)
                            Case 2, 5, 8, 11
                                dtEnd = DateAdd(DateInterval.Month, 1, dtEnd)
                        End Select
                    Case eGraphInterval.Yearly
                        dtStart = DateAdd(DateInterval.Month, 1 - dtStart.Month, dtStart)
                        dtStart = DateAdd(DateInterval.Day, 1 - dtStart.Day, dtStart)
                        dtEnd = DateAdd(DateInterval.Month, 12 - dtEnd.Month, dtEnd)
                        dtEnd = DateAdd(DateInterval.Day, 31 - dtEnd.Day, dtEnd)
                End Select
            End If

            ' The range end is moved to 23:59:59 of its day in every case.
            dtEnd = DateAdd(DateInterval.Hour, 23 - dtEnd.Hour, dtEnd)
            dtEnd = DateAdd(DateInterval.Minute, 59 - dtEnd.Minute, dtEnd)
            dtEnd = DateAdd(DateInterval.Second, 59 - dtEnd.Second, dtEnd)

            Dim myTable As New DataTable
            myTable.Columns.Add("DataDate", GetType(Date))
            myTable.Columns.Add("Amount", GetType(Single))
            Dim dInterval As DateInterval

            ' The slots are one step finer than the columns: seconds for minute columns, minutes
            ' for hour columns, hours for day columns, and days for anything longer. intLength is
            ' one slot's length in seconds.
            Select Case Data.Interval
                Case eGraphInterval.Minutely
                    dInterval = DateInterval.Second
                Case eGraphInterval.Hourly
                    dInterval = DateInterval.Minute
                Case eGraphInterval.Daily
                    dInterval = DateInterval.Hour
                Case Else
                    dInterval = DateInterval.Day
            End Select
            Dim intLength As Integer = dInterval.ToSeconds

            ' The first record's start marks where the data begins.
            If aryPageEnergy.Count > 0 Then
                PageEnergy = aryPageEnergy(0)
                LastSecs = PageEnergy.Amount_Start
            End If

            ' Zero slots are added from the range start up to the first record, so early columns
            ' exist even without data. With no records LastSecs is the default Date, the count is
            ' negative and nothing is added here.
            MinDataIndex = DateDiff(dInterval, dtStart, LastSecs)
            LastSecs = dtStart

            For ind = 1 To MinDataIndex
                myTable.Rows.Add(LastSecs, 0)
                LastSecs = DateAdd(DateInterval.Second, intLength, LastSecs)
            Next

            ' Each record's Amount is spread evenly over its Duration in whole slots. The seconds
            ' that do not fill a slot are carried, with their share of the energy, into the next
            ' record, whose rows then start that many seconds earlier. With 60-second slots, a
            ' 150-second record of 300 gives two rows of 120 and carries 30 seconds worth 60; a
            ' following 90-second record of 90 then covers 120 seconds worth 150 and gives two
            ' rows of 75.
            For Each PageEnergy In aryPageEnergy
                LastSecs = CDate(PageEnergy.Amount_Start.ToString(sShortDatePattern & " " & sLongTimePattern))
                ' PreviousWattage holds the carried seconds, not watts.
                If PreviousWattage > 0 Then
                    CorrectedWattage = (TotalWatts / TotalSecs) * PreviousWattage
                    LastSecs = DateAdd(DateInterval.Second, -PreviousWattage + 1, LastSecs)

                    If LastSecs < dtStart Then
                        LastSecs = dtStart
                    End If
                Else
                    CorrectedWattage = 0
                End If
                TotalWatts = PageEnergy.Amount + CorrectedWattage
                TotalSecs = PageEnergy.Duration + PreviousWattage
                AddCount = TotalSecs \ intLength
                PreviousWattage = TotalSecs Mod intLength
                IntervalAmount = TotalWatts / TotalSecs * intLength
                ' For a cost graph each slot's amount is multiplied by its record's rate.
                If Data.YAxis = eYAxisType.Cost Then
                    IntervalAmount *= PageEnergy.Rate
                End If

                ' Rows are stepped by one slot unit from LastSecs.
                For ind = 0 To AddCount - 1
                    myTable.Rows.Add(DateAdd(dInterval, ind, LastSecs), IntervalAmount)
                Next

            Next

            ' Leftover seconds from the last record give one partial row after that record's end.
            If Not PageEnergy Is Nothing AndAlso aryPageEnergy.Count > 0 Then
                If PreviousWattage > 0 Then
                    LastSecs = DateAdd(DateInterval.Second, -PreviousWattage, PageEnergy.Amount_End)
                    LastSecs = DateAdd(DateInterval.Second, intLength, PageEnergy.Amount_End)
                    IntervalAmount = TotalWatts / TotalSecs * PreviousWattage
                    myTable.Rows.Add(LastSecs, IntervalAmount)
                End If
                ' The trailing zero slots start one slot after the last record ends.
                LastSecs = DateAdd(DateInterval.Second, intLength, PageEnergy.Amount_End)
            End If


            ' Zero slots run up to the range end, so the later columns still get a point.
            While dtEnd >= LastSecs
                myTable.Rows.Add(LastSecs, 0)
                LastSecs = DateAdd(DateInterval.Second, intLength, LastSecs)
            End While

            Dim r As Integer = 0, r2 As Integer = 0
            ' The rows are sorted by time and summed into columns. Each column runs from StartTime
            ' to EndTime, one column width less one second (or one calendar month for Monthly),
            ' and gives a point whose X is the column index. With day columns from midnight, the
            ' first column runs from 00:00:00 to 23:59:59 and sums 24 hourly slots.
            Dim myRows As DataRow() = myTable.Select("", "DataDate")
            Dim StartTime As Date = CDate((dtStart).ToString(sShortDatePattern & " " & sLongTimePattern))
            Dim EndTime As Date
            If Data.Interval = eGraphInterval.Monthly Then
                EndTime = DateAdd(DateInterval.Month, 1, StartTime)
            Else
                EndTime = DateAdd(DateInterval.Second, intcalcInterval, StartTime)
            End If
            EndTime = DateAdd(DateInterval.Second, -1, EndTime)
            ' Taking one second off lets StartTime + width − 1 mark each column's end. The label
            ' code adds it back.
            intcalcInterval -= 1

            If myRows.Count > 0 Then

                Try
                    Dim TimeStamp As Date = myRows(r)("DataDate")
                    TimeStamp = TimeStamp.ToString(sShortDatePattern & " " & sLongTimePattern)
                    ' The loop stops when the rows run out or the next column starts after the
                    ' range end. A partly filled last column is still added.
                    Do While r < myRows.Count
                        While StartTime <= TimeStamp And TimeStamp <= EndTime
                            LayerTotal += myRows(r)("Amount")
                            r += 1
                            If r >= myRows.Count Then Exit While
                            TimeStamp = myRows(r)("DataDate")
                        End While
                        ' A column with no rows in it is still added, with a total of 0.
                        lPane.Add(r2, LayerTotal)
                        If r >= myRows.Count Then Exit Do
                        LayerTotal = 0
                        r2 += 1
                        StartTime = DateAdd(DateInterval.Second, 1, EndTime)
                        ' Monthly columns follow calendar months, so months of different lengths
                        ' each get one column.
                        If Data.Interval = eGraphInterval.Monthly Then
                            EndTime = DateAdd(DateInterval.Month, 1, StartTime)
                            EndTime = DateAdd(DateInterval.Second, -1, EndTime)
                        Else
                            EndTime = DateAdd(DateInterval.Second, intcalcInterval, StartTime)
                        End If
                        If StartTime > dtEnd Then Exit Do
                    Loop
                Catch ex As Exception
                    Dim s As String = ex.Message
                End Try
            End If

            ' Only the first layer sets the Y axis title and the X labels, and later layers share
            ' them.
            If InitialLayer Then
                Select Case Data.YAxis
                    Case eYAxisType.Cost
                        oPane.YAxis.Title.Text = "Cost (" & CurrencyName & ")"
                    Case eYAxisType.Usage
                        oPane.YAxis.Title.Text = "Usage (KWH)"
                End Select

                ' One label is made for each point.
                Dim arrDates(lPane.Count - 1) As String
                Dim curHour As eHour, curWeek As eWeek
                Dim strHourTemp As String = ""

                Select Case Data.Interval
                    Case eGraphInterval.Minutely
                        oPane.XAxis.Scale.MajorStep = 60
                        oPane.XAxis.Scale.MinorStep = 10
                        ' More than 100 points turn the labels upright. Up to 120 points use a
                        ' step of 1, so both settings apply between 101 and 120 points.
                        If lPane.Count > 100 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        ElseIf lPane.Count <= 120 Then
                            oPane.XAxis.Scale.MajorStep = 1
                            oPane.XAxis.Scale.MinorStep = 0

                        End If
                    Case eGraphInterval.Hourly
                        If lPane.Count > 100 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                    Case eGraphInterval.Daily
                        If lPane.Count > 100 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                    Case eGraphInterval.Weekly
                        If lPane.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                    Case eGraphInterval.Monthly
                        If lPane.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                    Case eGraphInterval.Quarterly
                        If lPane.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                    Case eGraphInterval.Yearly
                        If lPane.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90

                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                End Select

                ' The column width is restored so the labels can step from one column start to the
                ' next.
                intcalcInterval += 1
                Dim dtLabel As Date = dtStart

                ' Each label is worked out from the column's start time, stepping one width or one
                ' calendar month at a time.
                For ind = 0 To lPane.Count - 1
                    Select Case Data.Interval
                        Case eGraphInterval.Minutely
                            ' Minute columns show the hour name, such as "3P", and midnight shows
                            ' the date. In graphs of up to 120 points the other minutes show as
                            ' "mm", so labels run "3P", "01", "02".
                            curHour = dtLabel.Hour
                            strHourTemp = curHour.ToString
                            strHourTemp = Replace(strHourTemp, "_", "")
                            If dtLabel.Hour = 0 And dtLabel.Minute = 0 Then
                                strHourTemp = dtLabel.ToString(DateFormat)
                            ElseIf lPane.Count <= 120 Then
                                If dtLabel.Minute <> 0 Then
                                    strHourTemp = dtLabel.ToString("mm")
                                End If
                            End If
                        Case eGraphInterval.Hourly
                            curHour = dtLabel.Hour
                            strHourTemp = curHour.ToString
                            strHourTemp = Replace(strHourTemp, "_", "")
                            ' Midnight's "12A" is replaced by the date.
                            If strHourTemp = "12A" Then strHourTemp = dtLabel.ToString(DateFormat)
                        Case eGraphInterval.Daily
                            curWeek = dtLabel.DayOfWeek
                            strHourTemp = curWeek.ToString
                            ' Sundays show the date instead of "Su".
                            If strHourTemp = "Su" Then strHourTemp = dtLabel.ToString(DateFormat)
                        Case eGraphInterval.Weekly
                            strHourTemp = dtLabel.ToString(DateFormat)
                        Case eGraphInterval.Monthly
                            strHourTemp = dtLabel.ToString("MMM")
                        Case eGraphInterval.Quarterly
                            strHourTemp = dtLabel.ToString("MM/yy")
                        Case eGraphInterval.Yearly
                            strHourTemp = dtLabel.ToString("yyyy")
                    End Select
                    arrDates(ind) = strHourTemp
                    If Data.Interval = eGraphInterval.Monthly Then
                        dtLabel = DateAdd(DateInterval.Month, 1, dtLabel)
                    Else
                        dtLabel = DateAdd(DateInterval.Second, intcalcInterval, dtLabel)
                    End If
                Next
                oPane.XAxis.Scale.TextLabels = arrDates
            End If

            ' A bar or line series has a solid fill when the fill angle is 0. Pie gets each
            ' point's X in the value array and its Y divided by 1,000,000 in the label array, in
            ' point order. Any other type is drawn as a candlestick series.
            Select Case Data.Type
                Case eType.Bar
                    Dim myBar As BarItem
                    Dim ReadAttributes = Data.AdditionalParameters.Split(",")
                    myBar = oPane.AddBar(NewGraphName, lPane, oColor)
                    If ReadAttributes(4) = 0 Then
                        myBar.Bar.Fill.Type = FillType.Solid
                    End If
                Case eType.Line
                    Dim myCurve As LineItem
                    Dim ReadAttributes = Data.AdditionalParameters.Split(",")
                    myCurve = oPane.AddCurve(NewGraphName, lPane, oColor, SymbolType.None)
                    If ReadAttributes(4) = 0 Then
                        myCurve.Line.Fill.Type = FillType.Solid
                    End If
                Case eType.Pie
                    ' The two arrays are sized to the number of points.
                    ReDim temp(lPane.Count - 1)
                    Dim temp2(lPane.Count - 1) As String
                    ind = 0
                    For Each myData In lPane
                        temp(ind) = myData.X
                        temp2(ind) = myData.Y / 1000000
                        ind += 1
                    Next
                    oPane.AddPieSlices(temp, temp2)
                Case Else
                    oPane.AddJapaneseCandleStick(NewGraphName, lPane)
            End Select
        Catch ex As Exception
            ' A failure is logged, and the pane keeps whatever was added before it.
            Global_Utils.WriteMon("Error", ex.Message & Err.Erl.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Draws a fixed demonstration: one circled line over six text labels, with a gradient under
    ''' the curve and gradient chart and page backgrounds.
    ''' </summary>
    Private Sub GenerateTestPane(ByRef myPane As GraphPane)
        ' set the pane title
        myPane.Title.Text = "My Test Bar Graph"
        ' set the X and Y axes titles
        myPane.XAxis.Title.Text = "Label"
        myPane.YAxis.Title.Text = "My Y Axis"

        Dim x(5) As String
        x(0) = "Panther"
        x(1) = "Lion"
        x(2) = "Cheetah"
        x(3) = "Monkey"
        x(4) = "Tiger"
        x(5) = "Leopard"

        Dim y(5), y2(5), y3(5), y4(5) As Double
        y(0) = 100
        y(1) = 115
        y(2) = 75
        y(3) = 22
        y(4) = 98
        y(5) = 40

        y2(0) = 90
        y2(1) = 100
        y2(2) = 95
        y2(3) = 35
        y2(4) = 80
        y2(5) = 35

        y3(0) = 80
        y3(1) = 110
        y3(2) = 65
        y3(3) = 15
        y3(4) = 54
        y3(5) = 67

        y4(0) = 120
        y4(1) = 125
        y4(2) = 100
        y4(3) = 40
        y4(4) = 105
        y4(5) = 75

        Dim myLine As LineItem = myPane.AddCurve("Curve 4", Nothing, y4, System.Drawing.Color.Black, SymbolType.Circle)

        ' Fill the area under the curve with a gradient
        myline.Line.Fill = New Fill(System.Drawing.Color.White, System.Drawing.Color.LightSkyBlue, -45.0F)
        ' Make the symbols opaque by filling them with white
        myline.Symbol.Size = 8.0F
        myLine.Symbol.Fill = New Fill(System.Drawing.Color.White)

        ' Set the Line width to 2 points
        myline.Line.Width = 2.0F

        myPane.XAxis.MajorTic.IsBetweenLabels = True

        myPane.XAxis.Scale.TextLabels = x

        myPane.XAxis.Type = AxisType.Text

        ' Fill the axis background with a gradient
        myPane.Chart.Fill = New Fill(System.Drawing.Color.White, System.Drawing.Color.FromArgb(255, 255, 166), 90.0F)

        ' Fill the graph background
        myPane.Fill = New Fill(System.Drawing.Color.FromArgb(250, 250, 255))

    End Sub


    ''' <summary>
    ''' Chooses the devices for a layer and returns its energy records between Data.StartDate and
    ''' Data.EndDate. A layer with no devices uses the cached list, or every energy device when the
    ''' cache is empty; otherwise the layer's refs, with any "|" turned into commas, are passed to
    ''' GetEnergyRefs and its keys are used. On an exception it returns Nothing.
    ''' </summary>
    Function GetHistory(ByVal Data As EnergyGraphData) As List(Of EnergyData)
        Dim PageEnergy As New EnergyData(1)
        Dim aryPageEnergy As List(Of EnergyData)
        Dim list As New List(Of EnergyData)
        Dim devices As New SortedList(Of Integer, String)
        Dim RangeStart As Date
        Dim RangeEnd As Date
        Dim ref As String = ""

        RangeStart = Data.StartDate
        RangeEnd = Data.EndDate
        Try
            ' An empty list means every known energy device.
            If Data.dvRefs = "" Then
                If dvRefs.Count = 0 Then
                    devices = HSDBEnergy.GetEnergyRefs(False)
                Else
                    devices = dvRefs
                End If
            Else
                ref = Replace(Data.dvRefs, "|", ",")
                devices = HSDBEnergy.GetEnergyRefs(ref)
            End If

            ref = String.Join(",", devices.Keys)
            ref = Trim(ref)
            ' When no device is found the ref list is "-1", so the query never receives an empty
            ' list.
            If ref.Length = 0 Then
                ref = "-1"
            End If
            ' The date query runs on the comma list of device keys.
            aryPageEnergy = HSDBEnergy.GetEnergyDataMatch_byDate(ref, RangeStart, RangeEnd)
            Return aryPageEnergy

        Catch ex As Exception
            Dim s As String = ex.Message
        End Try
    End Function

End Class
End Namespace

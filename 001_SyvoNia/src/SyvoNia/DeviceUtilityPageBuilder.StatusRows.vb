' Builds the HTML rows of the device utility page: a blank spacer row, one status row per device,
' and the control markup inside that row. GetStatusRow writes its cells in a fixed order: select
' checkbox, optional ref and image, status, category, locations, name link, optional code, type
' and last change, and finally controls. It also records each device's current state in the view's
' sort state data. The control cell comes from GetStatusPage_Control, which screens out some cases
' and passes the device's control list to AddControlsRow for rendering and grouping. Spans with
' ids built from the device ref (dv_Status, dv_Time, dv_Control) mark the parts of a row that can
' be replaced later.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.clsSelector
Imports Scheduler.PageBuilderAndMenu
Imports System.Text
Imports System.Web
Imports Newtonsoft
Imports HomeSeer.Jui.Views
Imports Scheduler.clsJQuery
Imports System.Collections.Concurrent


Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder

    Inherits clsPageBuilder

    ''' <summary>
    ''' Returns one row holding a single blank cell that spans 10 columns, used as a spacer between
    ''' status rows.
    ''' </summary>
    Private Function GetBlankStatusRow() As String

        Dim outStr As New StringBuilder

        outStr.Append(HTML_StartRow)
        outStr.Append(HTML_StartCell("tablecellblank", 10))
        outStr.Append("</td>")
        outStr.Append("</tr>" & vbCrLf)

        Return outStr.ToString

    End Function


    ''' <summary>
    ''' break a long word in a string into smaller pieces that 
    ''' the browser can display properly in a table
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="size"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BreakString(ByVal text As String, ByVal size As Integer) As String

        'get length of each command contained within text
        Dim Words() As String

        ' Text shorter than size cannot hold an overlong word, so it comes back unchanged.
        If text.Length < size Then Return text

        ' Splits on single spaces; runs of spaces give empty entries, which Join puts back, so the
        ' original spacing survives.
        Words = text.Split(" ")

        For i As Integer = 0 To Words.Count - 1
            If Words(i).Length > size Then
                ' Only words longer than size are cut, e.g. a 25-character word with size 10
                ' becomes pieces of 10, 10 and 5 joined by spaces.
                Words(i) = BreakStringOne(Words(i), size)

            End If
        Next

        Return String.Join(" ", Words)

    End Function

    ''' <summary>
    ''' Cuts Text into consecutive chunks of size characters and joins them with single spaces; the
    ''' last chunk holds the shorter remainder. A length that is an exact multiple of size ends with
    ''' Text empty, so no extra chunk is added.
    ''' </summary>
    Private Function BreakStringOne(ByVal Text As String, ByVal size As Integer) As String
        Dim s As String
        Dim OutString As StringBuilder = New StringBuilder

        Do

            If Text.Length < size Then
                s = Text
                Text = ""
            Else
                s = Text.Substring(0, size)
                Text = Text.Substring(size)
            End If

            ' An empty piece is skipped so it cannot add a stray separating space.
            If s <> "" Then
                If OutString.Length = 0 Then
                    OutString.Append(s)
                Else
                    OutString.Append(" " & s)
                End If
            End If
        Loop Until Text = ""

        Return OutString.ToString
    End Function

    ''' <summary>
    ''' Builds one complete table row for a device; tablecellclass styles every cell except the name
    ''' cell, which uses the same class with "_frn" appended.
    ''' </summary>
    Private Function GetStatusRow(ByRef dv As DeviceClass, ByRef VD As clsViewSortStateData, tablecellclass As String) As String
        Dim sOut As New StringBuilder
        Dim DAT As New StringBuilder
        Dim SDLast As New StringBuilder
        Dim SDAT As New StringBuilder
        Dim vdd As clsViewSortStateData.ViewDeviceStateData
        Dim CBO As clsJQuery.jqCheckBox
        Dim jqb As clsJQuery.jqButton
        Dim category_string As String
        Dim categories() As String

        ' The row id 'row_' plus the device ref lets each device's row be found individually.
        sOut.Append("<tr id='row_" & dv.HSRef.ToString & "'>")

        sOut.Append(HTML_StartCell(tablecellclass, 1, HTML_Align.center, True))

        ' Checkbox id is chkop_ plus the ref, so the selected devices can be matched back to their
        ' refs.
        CBO = New clsJQuery.jqCheckBox("chkop_" & dv.HSRef.ToString, "", PAGE_NAME, True, False)
        CBO.className = "checkselect"    'this class conatines code to check all checkboxes when user clicks check all

        Try
            ' Restores the checked state for refs already held in checkedDevices; any exception is
            ' ignored and leaves the box unchecked.
            If checkedDevices.Contains(dv.HSRef.ToString) Then CBO.checked = True
        Catch ex As Exception

        End Try

        sOut.Append(CBO.Build)

        'add status for this device to sort state data
        vdd = New clsViewSortStateData.ViewDeviceStateData
        ' Captures the value, status string, last change time and invalid flag so the view can be
        ' sorted on them.
        vdd.ref = dv.HSRef
        vdd.Value = dv.HSdevValue
        vdd.sString = dv.HSdevString
        vdd.Last = dv.HSLast_Change
        vdd.InvalidValue = dv.InvalidValue
        Try
            ' A failure to add is swallowed so the row is still produced.
            VD.VDDAdd(vdd)
        Catch ex As Exception
            'common when custom page is being built
        End Try

        sOut.Append("</td>")

        If gEnableDeviceRefColumn Then

            sOut.Append(HTML_StartCell(tablecellclass, 1, HTML_Align.right, True))

            sOut.Append(dv.HSRef.ToString)
            sOut.Append("</td>")
        End If


        If gColShowDeviceImage Then

            sOut.Append(HTML_StartCell(tablecellclass, 1))

            Dim ImagePath, ImagePathAlternate As String

            ImagePath = ""
            ImagePathAlternate = ""

            ' Fills both paths by reference; only the alternate path is displayed, and when it is
            ' empty the cell is still written so the column count stays the same.
            GetDeviceImagePathsForHTML(dv, ImagePath, ImagePathAlternate)

            Dim ImageToUse As String

            ImageToUse = ImagePathAlternate

            If ImageToUse <> "" Then
                sOut.Append("<img style='vertical-align:middle;max-width:32px; max-height:32px;' src='" & ImageToUse & "' >")
            End If

            sOut.Append("</td>" & vbCrLf)
        End If

        DAT.Length = 0 'set to blank string

        ' The status cell gets id dv plus the ref; its content comes from GetStatusPage_Status and
        ' sits inside the dv_Status span.
        sOut.Append("<td id=""dv" & dv.HSRef.ToString & """ Class=""" & tablecellclass & """>")
        ' Create a wrapper span on the status and wrap it
        GetStatusPage_Status(dv, DAT)

        sOut.Append(HTML_WrapSpan("dv_Status" & dv.HSRef.ToString, DAT.ToString))

        sOut.Append("</td>" & vbCrLf)

        'category
        sOut.Append(HTML_StartCell(tablecellclass, 1, , , , , , , "cell_category"))

        sOut.Append("<div id='div_category'>")

        ' Categories are shown one per line; a Nothing or empty result leaves the div empty.
        categories = gCategories.GetCategoriesForDevice(dv.HSRef)

        If categories Is Nothing Then
        ElseIf categories.Count > 0 Then
            category_string = String.Join("<br>", categories)
            sOut.Append(category_string)
        End If
        sOut.Append("</div>")
        sOut.Append("</td>" & vbCrLf)

        'Location, Location2   
        If bLocationFirst Then
            'locations are backwards show them swapped
            sOut.Append(HTML_StartCell(tablecellclass, 1))
            ' With bLocationFirst, Location comes before Location2; otherwise the order is
            ' reversed. The Location2 cell is written only when bUseLocation2 is set.
            sOut.Append(dv.HSLocation)
            sOut.Append("</td>" & vbCrLf)
            If bUseLocation2 Then
                sOut.Append(HTML_StartCell(tablecellclass, 1))
                sOut.Append(dv.HSLocation2)
                sOut.Append("</td>" & vbCrLf)
            End If
        Else
            If bUseLocation2 Then
                sOut.Append(HTML_StartCell(tablecellclass, 1))
                sOut.Append(dv.HSLocation2)
                sOut.Append("</td>" & vbCrLf)

            End If

            sOut.Append(HTML_StartCell(tablecellclass, 1))
            sOut.Append(dv.HSLocation)
            sOut.Append("</td>" & vbCrLf)
        End If

        sOut.Append(HTML_StartCell(tablecellclass & "_frn", 1))

        Dim name As String

        ' A blank or whitespace-only name is shown as underscores so the link still has clickable
        ' text.
        name = IIf(dv.HSName.Trim = "", "______", dv.HSName)

        'break up long words in name so that table can rearrange to display them nicely
        If name.Length > 30 And Not name.Contains(" ") Then
            ' Only names over 30 characters with no space are broken, e.g. a 45-character name
            ' becomes chunks of 20, 20 and 5.
            name = BreakString(name, 20)
        End If

        jqb = New clsJQuery.jqButton("name" & dv.HSRef.ToString, name, PAGE_NAME, False)
        ' The name is a hyperlink button that opens this device's edit view on the deviceutility
        ' page.
        jqb.url = "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1"
        jqb.hyperlink = True
        jqb.className = "device_management_name"    'alter css width to affect wrap around

        sOut.Append(jqb.Build)

        sOut.Append("</td>" & vbCrLf)

        If gColCode Then
            sOut.Append(HTML_StartCell(tablecellclass, 1))
            ' A blank or whitespace-only address gets one non-breaking space so the cell is not
            ' empty.
            If String.IsNullOrEmpty(dv.HSAddress.Trim) Then
                sOut.Append(AddNBSP(1))
            Else
                sOut.Append(dv.HSAddress)
            End If
            sOut.Append("</td>" & vbCrLf)
        End If

        If gColType Then
            sOut.Append(HTML_StartCell(tablecellclass, 1))
            name = dv.HSDevice_Type_String

            ' The type string is broken even when it has spaces; BreakString then splits only its
            ' words longer than 20 characters.
            If name.Length > 30 Then
                name = BreakString(name, 20)
            End If
            sOut.Append(name)
            sOut.Append("</td>" & vbCrLf)

        End If

        If gColLastChange Then
            sOut.Append(HTML_StartCell(tablecellclass, 1))
            SDLast.Length = 0
            ' An "unknown" last change, compared trimmed and case-insensitively, is shown as 10
            ' non-breaking spaces.
            If TimeLastChange(dv).Trim.ToLower = "unknown" Then
                SDLast.Append(AddNBSP(10))
            Else
                Dim s As String
                Dim k As Integer
                s = FormatDate(dv.HSLast_Change, True)
                ' The formatted date is split at its first space into two lines, e.g. "A B C"
                ' becomes "A<br>B C".
                k = s.IndexOf(" ")
                s = s.Substring(0, k) & "<br>" & s.Substring(k + 1)
                SDLast.Append(s)
            End If

            ' SDAT receives a copy of the finished text so it can be wrapped in the dv_Time span.
            SDAT.Length = 0
            SDAT.Append(SDLast.ToString())
            'wrap this value so that base screen with jquery can update it via push technique
            sOut.Append(HTML_WrapSpan("dv_Time" & dv.HSRef.ToString, SDAT.ToString))
            sOut.Append("</td>" & vbCrLf)
        Else
            ' When the column is off, an empty dv_Time span is still written, with no cell around
            ' it.
            sOut.Append(HTML_WrapSpan("dv_Time" & dv.HSRef.ToString, SDAT.ToString(), False, False))
        End If

        'Control
        sOut.Append("<td id=""dx" & dv.HSRef.ToString & """ class=""" & tablecellclass & """>" & vbCrLf)
        SDLast.Length = 0
        ' A named anchor bm plus the ref and a hidden bookmark field carrying the ref come before
        ' the controls inside the dv_Control span.
        SDLast.Append("<a name=""bm" & dv.HSRef.ToString & """></a>" & vbCrLf)
        SDLast.Append(AddHidden("bookmark", dv.HSRef.ToString) & vbCrLf)
        SDLast.Append(GetStatusPage_Control(dv))

        sOut.Append(HTML_WrapSpan("dv_Control" & dv.HSRef.ToString, SDLast.ToString(), True, False))
        sOut.Append("</td>" & vbCrLf)

        sOut.Append("</tr>" & vbCrLf)

        Return sOut.ToString

    End Function

    ''' <summary>
    ''' create buttons and controls to display, apply, or remove control from view
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetStatusPage_Control(ByRef dv As DeviceClass) As String
        Dim OutStr As StringBuilder
        Dim colCC As List(Of CAPI.CAPIControl)

        ' Callers for whom CheckUserAccess reports guest rights get no controls.
        If CheckUserAccess(USER_RIGHTS_GUEST) Then
            Return ""
        End If

        If dv Is Nothing Then Return ""

        ' Devices flagged status-only get no controls.
        If (dv.Misc And HomeSeerAPI.Enums.dvMISC.STATUS_ONLY) > 0 Then
            Return ""
        End If

        OutStr = New StringBuilder

        colCC = CAPIGetAllControls(dv, True)

        ' A popup-control device with at least one control gets a single "Control..." button, id
        ' popupbutton_ plus the ref, in place of inline controls. Without controls it falls
        ' through and returns an empty string.
        If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP) Then

            If colCC.Count > 0 Then
                Dim jqb As New clsJQuery.jqButton("popupbutton_" & dv.HSRef.ToString, "Control...", PageName, False)

                OutStr.Append(jqb.Build)
                Return OutStr.ToString

            End If
        End If

        If colCC.Count > 0 Then
            Return AddControlsRow(dv, colCC, PAGE_NAME)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' add control rows, combine controls of similar type into a single control
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <param name="colcc"></param>
    ''' <param name="PageName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddControlsRow(ByRef dv As DeviceClass, ByRef colcc As List(Of CAPI.CAPIControl), ByVal PageName As String) As String

        ' Renders the device's controls, merging list-text and Values controls into one control
        ' and radio options into another, then lays them out in a grid when positions are set.
        Dim sOut As New StringBuilder
        Dim com As CAPI.CAPIControl
        Dim UserControls As New Collection
        Dim UserControlsNoG As New List(Of CAPI.CAPIControl)
        Dim UserControlsSingleType As New List(Of CAPI.CAPIControl)
        Dim bControlsRowColumnSpace As Boolean 'do all controls have a row and column specified.
        Dim row_count, col_count As Integer
        Dim grouping_attempted As Boolean

        'separate controls into grouped and ungrouped.
        'grouped: all controls of the same type grouped into a single control

        For Each com In colcc
            ' Null entries are skipped, and a null ControlString becomes empty before any build
            ' uses it.
            If com Is Nothing Then Continue For
            If com.ControlString Is Nothing Then com.ControlString = ""

            ' First pass: list-text controls are set aside for grouping, while text boxes,
            ' buttons, ranges and color pickers are each built at once. Other types are left to
            ' the second pass or not shown.
            Select Case com.ControlType

                ' Grouped text list controls
                Case HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List
                    UserControlsSingleType.Add(com)

                Case HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List
                    UserControlsSingleType.Add(com)

                Case HomeSeerAPI.Enums.CAPIControlType.TextBox_Number, HomeSeerAPI.Enums.CAPIControlType.TextBox_String
                    ' iUnique is incremented before every build, giving each rendered control its
                    ' own number.
                    iUnique += 1
                    UserControls.Add(New ControlSort(
                        BuildCAPIControlForScreen(com, dv, iUnique, PageName, Nothing, True), com.ControlLoc_Row, com.ControlLoc_Column, com.ControlLoc_ColumnSpan, False))

                Case HomeSeerAPI.Enums.CAPIControlType.Button, HomeSeerAPI.Enums.CAPIControlType.Button_Script
                    iUnique += 1
                    UserControls.Add(New ControlSort(
                        BuildCAPIControlForScreen(com, dv, iUnique, PageName, Nothing, True), com.ControlLoc_Row, com.ControlLoc_Column, com.ControlLoc_ColumnSpan, False))

                Case HomeSeerAPI.Enums.CAPIControlType.ValuesRange, HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider
                    iUnique += 1
                    UserControls.Add(New ControlSort(
                        BuildCAPIControlForScreen(com, dv, iUnique, PageName, Nothing, True), com.ControlLoc_Row, com.ControlLoc_Column, com.ControlLoc_ColumnSpan, False))

                Case HomeSeerAPI.Enums.CAPIControlType.Color_Picker
                    iUnique += 1
                    UserControls.Add(New ControlSort(BuildCAPIControlForScreen(com, dv, iUnique, PageName, Nothing, True), com.ControlLoc_Row, com.ControlLoc_Column, com.ControlLoc_ColumnSpan, False))


            End Select

        Next

        'group all radio options and all values controls
        For Each com In colcc
            ' Second pass: radio options form their own group, while Values controls join the same
            ' group as the list-text controls.
            If com Is Nothing Then Continue For
            If com.ControlString Is Nothing Then com.ControlString = ""
            If StringIsNullOrEmpty(com.Label) Then com.Label = ""

            Select Case com.ControlType

                Case HomeSeerAPI.Enums.CAPIControlType.Radio_Option
                    UserControlsNoG.Add(com)

                Case HomeSeerAPI.Enums.CAPIControlType.Values
                    UserControlsSingleType.Add(com)

            End Select

        Next

        If UserControlsSingleType.Count > 0 Then
            ' A grouped control takes the position of its first member and receives the whole
            ' group list to build from.
            com = UserControlsSingleType(0)
            iUnique += 1
            UserControls.Add(New ControlSort(BuildCAPIControlForScreen(com, dv, iUnique, PageName, UserControlsSingleType, True), com.ControlLoc_Row, com.ControlLoc_Column, com.ControlLoc_ColumnSpan, False))

        End If

        If UserControlsNoG.Count > 0 Then
            com = UserControlsNoG(0)
            iUnique += 1
            UserControls.Add(New ControlSort(BuildCAPIControlForScreen(com, dv, iUnique, PageName, UserControlsNoG, True), com.ControlLoc_Row, com.ControlLoc_Column, com.ControlLoc_ColumnSpan, False))

        End If

        'do the user specified rows and columns for controls apply?.
        bControlsRowColumnSpace = True
        grouping_attempted = False
        Dim i As Integer
        Dim j As Integer

        ' The grid layout is used only if at least one control has both a row and a column above
        ' zero.
        For Each ctl As ControlSort In UserControls
            If ctl.row > 0 AndAlso ctl.col > 0 Then
                grouping_attempted = True
                Exit For
            End If
        Next

        If grouping_attempted = False Then bControlsRowColumnSpace = False

        'Check if any controls were placed into row column position.
        If grouping_attempted Then
            For Each ctl As ControlSort In UserControls
                ' row_count and col_count end as the largest row and column found, which sets the
                ' grid size.
                If ctl.row > row_count Then row_count = ctl.row 'last saved row value is max
                If ctl.col > col_count Then col_count = ctl.col 'last saved column val is max
            Next
        End If

        If bControlsRowColumnSpace Then
            sOut.Append(HTML_StartTable(0, , , "UnPaddedCell", "control_inline_table"))

            ' Example: controls at (1,1) with colspan 2, (2,1) and (2,2) give a 2-by-2 grid. Row 1
            ' has one wide cell and row 2 has two cells. Empty positions get a non-breaking-space
            ' cell, and controls with row or column 0 are not placed.
            For i = 1 To row_count
                sOut.Append(HTML_StartRow)
                For j = 1 To col_count
                    Dim found As Boolean = False
                    For Each ctl As ControlSort In UserControls
                        If ctl.row = i And ctl.col = j Then
                            sOut.Append(HTML_StartCell("UnPaddedCell", IIf(ctl.colspan > 0, ctl.colspan, 1)))
                            sOut.Append(ctl.html)
                            sOut.Append("</td>")
                            found = True
                            ' Moving j past the spanned columns stops filler cells from being
                            ' added after a wide control.
                            If ctl.colspan > 1 Then j += ctl.colspan - 1 'adjust column for next set of rows
                        End If
                    Next
                    If found = False Then
                        sOut.Append(HTML_StartCell("UnPaddedCell", 1))
                        sOut.Append(AddNBSP(1))
                        sOut.Append("</td>")
                    End If
                Next
                sOut.Append("</tr>" & vbCrLf)
            Next
            sOut.Append("</table>" & vbCrLf)
        Else
            ' Without positions, the controls are joined in the order they were added, and empty
            ' markup is skipped.
            For Each ctl As ControlSort In UserControls
                If ctl.html <> "" Then
                    sOut.Append(ctl.html)
                End If
            Next
        End If

        Return sOut.ToString

    End Function

End Class
End Namespace

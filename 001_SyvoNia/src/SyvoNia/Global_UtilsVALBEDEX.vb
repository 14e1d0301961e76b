Imports Scheduler
Imports HomeSeerAPI
Imports System.Text
Imports System.IO

Namespace SyvoNia
Partial Module Global_UtilsHS4

    Partial Class functions

        Public Shared last_authorized As Date

        ''' <summary>
        ''' Renders the HTML for a device's controls. With honor_row_col set, controls go into a 2D
        ''' grid by their row and column, and one row (or, for row 0, every row) is emitted.
        ''' Otherwise each control gets its own centered line. Cells hold col_item objects. Any
        ''' exception is logged to the console and yields an empty string.
        ''' </summary>
        Private Shared Function BuildControls(ByVal ref As String, ByVal row As Integer, ByVal honor_row_col As Boolean, ByVal ignore_misc_control_popup As Boolean, Optional ByVal value_match As Double = -1, Optional exclude_on_off As Boolean = False) As String
            ' Highest 1-based row and column numbers seen in the controls. They size the grid and
            ' bound the output loops; they stay 0 outside row/col mode.
            Dim max_row As Integer
            Dim max_col As Integer
            ' Holds one col_item per cell, indexed as (row - 1, column - 1) in row/col mode, or
            ' (n, 0) in single-column mode.
            Dim grid(,) As col_item
            ' Marks which cells are already taken (1 means occupied). It is used only to detect
            ' clashing or out-of-range positions.
            Dim under_grid(,) As Integer
            Dim spoofGrid As Boolean = False
            Dim single_control As Boolean
            Dim got_button_row As Boolean = False
            ' Next free row when controls are stacked in one column.
            Dim count_row As Integer
            ' Fill cursor for a spoofed grid: cells go left to right, three per row, and then wrap
            ' to the next row.
            Dim spoof_row As Integer
            Dim spoof_col As Integer
            Try
                Dim dv As Scheduler.Classes.DeviceClass = GetDeviceByRef(CInt(ref))
                If (dv Is Nothing) Then Return ""
                Dim sb As New System.Text.StringBuilder
                Dim lst_menus As New List(Of HomeSeerAPI.CAPI.CAPIControl)
                Dim lst_statuses As New List(Of HomeSeerAPI.CAPI.CAPIControl)
                ' The whole control list for the device. The first entry decides single-control
                ' mode, and the same list is walked several times below.
                Dim ccs As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(CInt(ref), True)
                If ccs.Count > 0 Then
                    ' Only the first control's type is checked. If it is Single_Text_from_List,
                    ' the device is drawn as one dropdown. Rows 2 and 3 are then empty, because
                    ' the whole dropdown belongs to row 0 or 1.
                    If (ccs.Item(0).ControlType = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List) Then
                        single_control = True
                        If row = 2 Or row = 3 Then Return ""
                    End If
                End If
                If (Not ccs Is Nothing) AndAlso ccs.Count > 0 Then
                    If single_control Then
                        honor_row_col = False
                        ' A single dropdown needs just cell (0, 0), so row/col mode is switched
                        ' off and a 1x2 grid is enough.
                        ReDim grid(0, 1)
                        ReDim under_grid(0, 1)
                    Else
                        If (honor_row_col) Then
                            'BUT WAIT: they set a row in the template but no col, and gave them all the same row. for that we need to spoof a grid:

                            Dim hold_col As Integer = 1
                            Dim hold_row As Integer = 1
                            Try
                                For Each cc As CAPI.CAPIControl In ccs
                                    'have to do this: if I have no row or col set at all then i need them to even up. sometimes, 1, 1 or even 2, 1 is what happens
                                    If ((cc.ControlUse = 2 Or cc.ControlUse = 1) And exclude_on_off = True) Then
                                        Continue For
                                    End If
                                    If (cc.ControlLoc_Row = 0) Then
                                        ' Writes the filled-in position back onto the control
                                        ' object. The placement passes below read
                                        ' cc.ControlLoc_Row and ControlLoc_Column directly, so
                                        ' they see these values.
                                        cc.ControlLoc_Row = hold_row
                                    End If
                                    If (cc.ControlLoc_Row > max_row) Then
                                        max_row = cc.ControlLoc_Row
                                    End If
                                    If (cc.ControlLoc_Column = 0) Then
                                        cc.ControlLoc_Column = hold_col
                                        hold_col = hold_col + 1
                                        If (hold_col = 4) Then
                                            hold_row = hold_row + 1
                                            hold_col = 1
                                        End If
                                    End If
                                    If (cc.ControlLoc_Column > max_col) Then
                                        max_col = cc.ControlLoc_Column
                                    End If
                                Next
                                ' VB ReDim takes upper bounds, so each dimension gets one spare
                                ' slot. A position (r, c) is stored at (r - 1, c - 1).
                                ReDim grid(max_row, max_col)
                                ReDim under_grid(max_row, max_col)
                            Catch ex As Exception

                                ' If sizing fails, the code falls back to the sequential
                                ' three-per-row layout.
                                spoofGrid = True
                                Console.WriteLine("Bad grid values: " & ex.Message)

                            End Try
                        Else
                            ' In single-column mode there is one grid row per control, and only
                            ' column 0 is used.
                            ReDim grid(ccs.Count - 1, 1)
                            ReDim under_grid(max_row, max_col)
                        End If

                    End If

                    ' Occupancy pass. A position that is already taken, or one that falls outside
                    ' under_grid (the exception is caught), switches the whole layout to the
                    ' spoofed grid. Only the listed control types are checked.
                    If honor_row_col Then
                        For Each cc As CAPI.CAPIControl In ccs
                            If ((cc.ControlUse = 2 Or cc.ControlUse = 1) And exclude_on_off = True) Then
                                Continue For
                            End If
                            Select Case cc.ControlType
                                Case Enums.CAPIControlType.Values, Enums.CAPIControlType.Single_Text_from_List, Enums.CAPIControlType.Button, Enums.CAPIControlType.ValuesRange, Enums.CAPIControlType.ValuesRangeSlider, Enums.CAPIControlType.TextBox_Number, Enums.CAPIControlType.TextBox_String, Enums.CAPIControlType.Button_Script, Enums.CAPIControlType.Color_Picker
                                    Try
                                        ' A second control claiming the same row and column
                                        ' triggers spoofGrid.
                                        If under_grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = 1 Then
                                            spoofGrid = True
                                            Exit For
                                        Else
                                            under_grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = 1
                                        End If
                                    Catch ex As Exception
                                        spoofGrid = True
                                        Exit For
                                    End Try

                            End Select
                        Next

                    End If
                    'loop through all the controls and build the row and col arrays
                    If spoofGrid Then
                        ' Counts how many three-wide rows the spoofed layout needs. scol starts at
                        ' 1 and is bumped before each test. Example: with 5 controls, scol goes 2,
                        ' 3, 4→1 (srow 2), 2, 3. So max_row is 2, and grid is redimensioned to (2,
                        ' 3).
                        Dim srow As Integer = 1
                        Dim scol As Integer = 1
                        Try
                            For Each cc As CAPI.CAPIControl In ccs
                                scol = scol + 1
                                If scol = 4 Then
                                    srow = srow + 1
                                    scol = 1
                                End If
                            Next
                            ' A spoofed grid is always three columns wide, which matches the
                            ' spoof_col > 2 wrap used during placement.
                            max_col = 3
                            max_row = srow
                            ReDim grid(max_row, max_col)
                        Catch ex As Exception
                            spoofGrid = True
                            Console.WriteLine("Bad grid values: " & ex.Message)
                        End Try
                    End If

                    ' Fallback output: a single button that opens the control modal for this
                    ' device instead of inline controls.
                    Dim print_button As String = "<button onclick='update_devicecontrol(" & ref.ToString & ")' data-toggle='modal' data-target='#devicecontrol' id='but_" & ref & "' ref='" & ref & "' action='control' type='button' class='btn btn-default'>Controls</button>"

                    ' When the device's misc flags ask for a control popup, only the popup button
                    ' is returned, unless the caller asked to ignore that flag.
                    If Not ignore_misc_control_popup And dv.dvMISC_Check(Enums.dvMISC.CONTROL_POPUP) Then
                        'Why? because some devices like weather apis passed a ton of stuff to the control pairs that the misc field says 'multiple'
                        Return print_button
                    End If


                    ' In row mode, a grid deeper than 4 rows or wider than 3 columns, or a
                    ' popup-flagged device, collapses to the popup button on row 1 and nothing on
                    ' other rows. The exception is when the first control is a Values type. This
                    ' applies only when row is above 0; controlsall passes 0 and never takes this
                    ' path.
                    If honor_row_col And (max_row > 4 Or max_col > 3 Or dv.dvMISC_Check(Enums.dvMISC.CONTROL_POPUP) = True) And row > 0 Then
                        'in these cases we'll send a straight popup button back if the rows got all screwed up and were too deep

                        If ccs.Item(0).ControlType = HomeSeerAPI.Enums.CAPIControlType.Values Then
                            'exception, if we have a button at the top, print it anyways
                        Else
                            If row = 1 Then
                                Return print_button
                            Else
                                'nothing
                                Return ""

                            End If

                        End If


                    End If

                    ' Main pass. Each control's HTML is built into a col_item and then stored in
                    ' the grid by one of three placements. The placements are its own row/column,
                    ' the spoof cursor, or the next single-column row.
                    For Each cc As CAPI.CAPIControl In ccs
                        If ((cc.ControlUse = 2 Or cc.ControlUse = 1) And exclude_on_off = True) Then
                            Continue For
                        End If
                        If cc Is Nothing Then Continue For
                        ' A missing ControlString is normalized to an empty string before any HTML
                        ' is built.
                        If cc.ControlString Is Nothing Then cc.ControlString = ""


                        Select Case cc.ControlType
                            Case Enums.CAPIControlType.TextBox_Number, Enums.CAPIControlType.TextBox_String
                                'These usually...are not used with row/col mode

                                Dim c As New col_item
                                c.CC = cc
                                Dim sval As String
                                If cc.ControlType = Enums.CAPIControlType.TextBox_Number Then
                                    ' The text box is prefilled with the device's current value: a
                                    ' number formatted by SetDecPlacesForDouble, or the
                                    ' HTML-encoded device string.
                                    sval = SetDecPlacesForDouble(dv.HSRef, dv.HSdevValue).ToString

                                Else
                                    sval = System.Net.WebUtility.HtmlEncode(dv.HSdevString)
                                End If

                                c.control_html.Append("<form id='devicecontrol_" & ref.ToString & "'>" & vbCrLf)
                                c.control_html.Append("<div class='md-form input-group'>")
                                c.control_html.Append("<input type='text' class='form-control' id='textvalue'' name='textvalue' value='" & sval & "'>" & vbCrLf)
                                c.control_html.Append("<label for='value_" & ref.ToString & "'></label>" & vbCrLf)
                                c.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' action='control' type='button' class='mr-1 ml-1 btn btn-default flex-fill' >Submit</button>")
                                c.control_html.Append("</div>" & vbCrLf)
                                c.control_html.Append("</form>")

                                If honor_row_col Then
                                    If (spoofGrid) Then
                                        ' In a spoofed grid, cells fill left to right, and
                                        ' spoof_col wraps after index 2. Example: the fourth
                                        ' control lands at (1, 0).
                                        grid(spoof_row, spoof_col) = c
                                        spoof_col = spoof_col + 1
                                        If spoof_col > 2 Then
                                            spoof_col = 0
                                            spoof_row += 1
                                        End If

                                    Else
                                        grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = c
                                    End If

                                Else
                                    'put it in a col 0 array

                                    grid(count_row, 0) = c
                                    count_row += 1
                                End If
                            ' Only the first Values control produces output. It builds one
                            ' dropdown that lists every Values control in ccs, and later Values
                            ' controls are skipped through got_button_row.
                            Case Enums.CAPIControlType.Values
                                'This is DropLists that show as a Menu
                                If got_button_row = False Then


                                    got_button_row = True

                                    'dropups triggers, simple 1 col:
                                    For Each cc_check As CAPI.CAPIControl In ccs
                                        ' Missing ControlString and empty labels are normalized to
                                        ' empty strings before the labels are HTML-encoded below.
                                        If (Not cc_check Is Nothing AndAlso cc_check.ControlString Is Nothing) Then cc_check.ControlString = ""
                                        If Not cc_check Is Nothing AndAlso Scheduler.Global_Utils.StringIsNullOrEmpty(cc_check.Label) Then cc_check.Label = ""


                                        If (Not cc_check Is Nothing) Then
                                            Select Case cc_check.ControlType
                                                Case Enums.CAPIControlType.Radio_Option
                                                    lst_menus.Add(cc_check)
                                                Case Enums.CAPIControlType.Values
                                                    lst_statuses.Add(cc_check)

                                            End Select
                                        End If
                                    Next

                                    If (lst_statuses.Count > 0) Then

                                        Dim c As New col_item
                                        c.CC = lst_statuses.Item(0)
                                        ' The toggle button's caption is the device's current
                                        ' status text from CAPIGetStatus. Each menu item carries
                                        ' its own ccindex and control value.
                                        c.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' class='btn btn-default dropdown-toggle flex-fill' type='button' id='dropdownMenuButton' data-toggle='dropdown' aria-haspopup='true' aria-expanded='false'>" & CAPICode.CAPIGetStatus(dv.HSRef).Status & "</button>")
                                        c.control_html.Append("<div class='dropdown-menu' aria-labelledby='dropdownMenuButton'>" & vbCrLf)
                                        For Each ccl As CAPI.CAPIControl In lst_statuses
                                            c.control_html.Append("<button ccindex='" & ccl.CCIndex.ToString() & "' ref='" & ref & "' value='" & ccl.ControlValue.ToString & "' action='control' class='dropdown-item' type='button'>" & System.Net.WebUtility.HtmlEncode(ccl.Label) & "</button>" & vbCrLf)
                                        Next
                                        c.control_html.Append("</div>" & vbCrLf)

                                        If honor_row_col = True Then
                                            If (spoofGrid = True) Then
                                                grid(spoof_row, spoof_col) = c
                                                spoof_col = spoof_col + 1
                                                If spoof_col > 2 Then
                                                    spoof_col = 0
                                                    spoof_row += 1
                                                End If
                                            Else
                                                ' The dropdown is placed at the position of the
                                                ' Values control that created it, which is the first
                                                ' one in the list.
                                                grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = c
                                            End If
                                        Else
                                            'put it in a col 0 array
                                            grid(count_row, 0) = c
                                            count_row += 1
                                        End If


                                    End If
                                End If
                            Case Enums.CAPIControlType.Button, Enums.CAPIControlType.Button_Script
                                Dim c As New col_item
                                Dim active As String = ""
                                ' value_match set to -1 means no highlighting. controls_row passes
                                ' the device value, so the button whose ControlValue equals it
                                ' exactly gets the 'active' class. A button whose value is really
                                ' -1 is never highlighted.
                                If value_match <> -1 And value_match = cc.ControlValue Then
                                    'highlight
                                    active = "active"
                                End If
                                c.control_html.Append("<button id='but_" & ref & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' action='control' type='button' class='" & active & " mr-1 ml-1 btn btn-default flex-fill'  value='" & cc.ControlValue & "'>" & System.Net.WebUtility.HtmlEncode(cc.Label) & "</button>")

                                c.CC = cc

                                If honor_row_col Then
                                    If (spoofGrid = True) Then
                                        grid(spoof_row, spoof_col) = c
                                        spoof_col = spoof_col + 1
                                        If spoof_col > 2 Then
                                            spoof_col = 0
                                            spoof_row += 1
                                        End If

                                    Else
                                        grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = c
                                    End If
                                Else
                                    'put it in a col 0 array
                                    grid(count_row, 0) = c
                                    count_row += 1
                                End If
                            Case Enums.CAPIControlType.ValuesRange
                                Dim c As New col_item
                                c.control_html.Append("<Select Class='browser-default custom-select hs-select-input mx-2 '>")
                                If Not cc.Range Is Nothing Then
                                    Dim start As Double = cc.Range.RangeStart
                                    ' The values returned for the range start, end and status
                                    ' divisor become the dropdown options. Options are only added
                                    ' when the control has a Range.
                                    Dim NewPair2() As Double = DropListRangeCalculator(cc.Range.RangeStart, cc.Range.RangeEnd, cc.Range.RangeStatusDivisor)
                                    Dim newselected2 As String

                                    Dim hap As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(dv)


                                    ' Selects the option nearest the device value. Example:
                                    ' options 0, 10, 20 with value 13 give distances 13, 3, 7, so
                                    ' index 1 is selected. Because the comparison is strict, on a
                                    ' tie the earlier option wins.
                                    Dim index_selected As Integer = (-1)
                                    Dim least_dist As Double = Double.MaxValue
                                    For i As Integer = 0 To NewPair2.Length - 1
                                        Dim it As Double = Math.Abs(NewPair2(i) - dv.HSdevValue)
                                        If it < least_dist Then
                                            least_dist = it
                                            index_selected = i

                                        End If
                                    Next

                                    For i = 0 To NewPair2.Length - 1
                                        If (i = index_selected) Then
                                            newselected2 = "selected"
                                        Else
                                            newselected2 = ""
                                        End If
                                        Dim stringout As String = ""
                                        ' Devices at version 4 or above get labels from the modern
                                        ' feature's status controls. Older devices use the legacy
                                        ' VSPairs string lookup.
                                        If (dv.Version >= 4) Then

                                            stringout = hap.StatusControls(NewPair2(i)).GetLabelForValue(NewPair2(i), hap.AdditionalStatusData.ToArray)
                                        Else
                                            stringout = dv.VSPairs.GetStringControl(NewPair2(i), dv.HSScaleText, dv.HSAdditionalDisplayData)
                                        End If

                                        c.control_html.Append("<option " & newselected2 & " action='control' value='" & NewPair2(i).ToString & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' >" & stringout & "</Option> ")

                                    Next

                                End If


                                c.control_html.Append("</select>")

                                c.CC = cc

                                If honor_row_col Then
                                    If (spoofGrid = True) Then
                                        grid(spoof_row, spoof_col) = c
                                        spoof_col = spoof_col + 1
                                        If spoof_col > 2 Then
                                            spoof_col = 0
                                            spoof_row += 1
                                        End If

                                    Else
                                        grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = c
                                    End If
                                Else
                                    'put it in a col 0 array
                                    grid(count_row, 0) = c
                                    count_row += 1
                                End If
                            Case Enums.CAPIControlType.ValuesRangeSlider
                                Dim v As Double = dv.HSdevValue
                                If Not cc.Range Is Nothing Then
                                    Dim p As VSVGPairs.VSPair = Nothing
                                    ' Looks up the control pair whose range holds RangeStart. If
                                    ' one is found, the device value is mapped back to a control
                                    ' value so the slider thumb matches the control scale. If none
                                    ' is found, the raw device value is used.
                                    p = dv.VSPairs.GetPairByValue(cc.Range.RangeStart, ePairStatusControl.Control)
                                    If Not p Is Nothing Then
                                        v = p.ReverseRangeStatusToControl(v)
                                    End If
                                End If

                                Dim c As New col_item
                                ' The slider moves in whole steps between the range start and end.
                                c.control_html.Append("<input type='range' class='custom-range flex-fill' id='slider_" & ref & "' ref='" & ref & "' ccindex='" & cc.CCIndex.ToString & "' action='control' min='" & cc.Range.RangeStart.ToString & "' max='" & cc.Range.RangeEnd.ToString & "' step='1' value='" & v.ToString & "'/>")

                                c.CC = cc

                                If honor_row_col Then
                                    If (spoofGrid = True) Then
                                        grid(spoof_row, spoof_col) = c
                                        spoof_col = spoof_col + 1
                                        If spoof_col > 2 Then
                                            spoof_col = 0
                                            spoof_row += 1
                                        End If

                                    Else
                                        grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = c
                                    End If
                                Else
                                    'put it in a col 0 array
                                    grid(count_row, 0) = c
                                    count_row += 1
                                End If
                            ' The first control of this type turns every control in ccs into an
                            ' option, with no filter on type. The option whose value exactly
                            ' equals the device value is pre-selected.
                            Case Enums.CAPIControlType.Single_Text_from_List
                                If got_button_row = False Then
                                    got_button_row = True


                                    For Each cc_check As CAPI.CAPIControl In ccs
                                        lst_statuses.Add(cc_check)
                                    Next

                                    If (lst_statuses.Count > 0) Then

                                        Dim newselected As String = ""
                                        Dim c_but As CAPI.CAPIControl = lst_statuses.Item(0)
                                        Dim c As New col_item

                                        c.control_html.Append("<Select Class='browser-default custom-select hs-select-input mx-2 '>")
                                        For Each c_but2 As CAPI.CAPIControl In lst_statuses

                                            If c_but2.ControlValue = dv.HSdevValue Then
                                                newselected = "selected"
                                            Else
                                                newselected = ""
                                            End If
                                            c.control_html.Append("<option " & newselected & " action='control' value='" & c_but2.ControlValue.ToString & "' ref='" & ref & "' ccindex='" & c_but2.CCIndex.ToString & "' >" & System.Net.WebUtility.HtmlEncode(c_but2.Label) & "</Option> ")
                                        Next
                                        c.control_html.Append("</select>")

                                        ' The dropdown is placed at the position of the control
                                        ' that triggered it.
                                        c.CC = cc

                                        If honor_row_col Then
                                            If (spoofGrid = True) Then
                                                grid(spoof_row, spoof_col) = c
                                                spoof_col = spoof_col + 1
                                                If spoof_col > 2 Then
                                                    spoof_col = 0
                                                    spoof_row += 1
                                                End If

                                            Else
                                                grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = c
                                            End If
                                        Else
                                            'put it in a col 0 array
                                            grid(count_row, 0) = c
                                            count_row += 1
                                        End If
                                    End If
                                    ' Leaves the main loop, so no control after this one is
                                    ' rendered for the device.
                                    Exit For
                                End If
                            Case Enums.CAPIControlType.Color_Picker
                                Dim c As New col_item
                                c.CC = cc

                                Dim sval As String
                                sval = Nothing
                                If dv.HSdevValue > 0 Then
                                    ' A positive device value is read as a packed RGB number and
                                    ' written as six uppercase hex digits. Example: 16711680 gives
                                    ' FF0000.
                                    sval = Convert.ToInt32(dv.HSdevValue).ToString("X6")
                                End If
                                Dim out_val As String = Nothing
                                ' If the value is not a valid hex color, a hex color in the device
                                ' string is used instead, with any '#' removed.
                                If Not IsHexRGBColor(sval) Then
                                    If IsHexRGBColor(dv.HSdevString) Then
                                        out_val = dv.HSdevString.Replace("#", "")
                                    End If
                                Else
                                    out_val = sval
                                End If

                                If (Not IsHexRGBColor(out_val)) Then
                                    ' If neither source gives a valid color, this fixed value is
                                    ' sent to the button instead.
                                    out_val = "303030" 'if not we'll force a bad color into them and send back a blank button
                                End If
                                'end setup

                                If Not honor_row_col Then
                                    c.control_html.Append("<button onclick='ShowColorPicker(" & ref & "," & cc.CCIndex.ToString() & ");' type='button' id='color-picker-control_" & ref.ToString & "' class='hscolor-picker btn btn-default' value='#" & out_val & "'>Color</button>" & vbCrLf)
                                    If (spoofGrid) Then
                                        grid(spoof_row, 0) = c
                                        spoof_row += 1
                                    Else
                                        grid(count_row, 0) = c
                                        count_row += 1
                                    End If
                                Else
                                    c.control_html.Append("<button onclick='ShowColorPicker(" & ref & "," & cc.CCIndex.ToString() & ");' type='button' id='color-picker-control_" & ref.ToString & "' class='hscolor-picker btn btn-default' value='#" & out_val & "'>Color</button>" & vbCrLf)
                                    If (spoofGrid) Then
                                        grid(spoof_row, spoof_col) = c
                                        spoof_col = spoof_col + 1
                                        If spoof_col > 2 Then
                                            spoof_col = 0
                                            spoof_row += 1
                                        End If
                                    Else
                                        grid(cc.ControlLoc_Row - 1, cc.ControlLoc_Column - 1) = c
                                    End If
                                End If

                        End Select
                    Next
                    'Now we loop the arrays

                Else
                    'no controls found
                End If

                ' Output phase for row/col mode. If the requested row is past the grid's first
                ' dimension, nothing is added and the result is an empty string.
                If honor_row_col Then
                    'loop by row and col, not row/col as defined above but as the arrays

                    'first we'll see what row they want
                    If row - 1 > UBound(grid, 1) Then
                        'invalid row chosen. we'll treat it as a row zero for the first row
                    Else
                        ' Row 0 asks for all rows. The column-width count below then uses grid row
                        ' 1.
                        Dim i As Integer = row
                        If i = 0 Then
                            i = 1
                        End If
                        'this has to be done first. figure out how many column widths we have.

                        Dim width As Integer
                        Dim count_col As Integer
                        ' Counts the filled cells in the chosen grid row, checking only up to
                        ' max_col. Cells outside the array count as empty.
                        For ii = 0 To max_col - 1
                            Dim stmp As col_item = Nothing
                            Try
                                stmp = grid(i - 1, ii)
                            Catch ex As Exception
                                stmp = Nothing
                            End Try
                            If stmp IsNot Nothing Then
                                count_col += 1
                            End If
                        Next
                        If count_col > 0 Then
                            ' Slider width is an equal share of the row as a whole percent.
                            ' Example: 3 filled cells give 100/3, which is 33.33 and stored as 33;
                            ' 2 cells give 50. An empty row falls back to 100.
                            width = (1 / (count_col) * 100)
                        Else
                            width = 100
                        End If
                        If row = 0 Then
                            ' Every grid row is wrapped in its own centered flex row. Empty cells
                            ' are skipped, and sliders get a width wrapper so they share the row.
                            For i = 0 To max_row - 1
                                'See the div idents below, row justify-content-center is a bootstrap technique to center all the items on a row, so if you have 2 items on a line, they center themselves all by themselves
                                'btw, very handy in many ways, if you want an item to the right, but dont know the exact pos on the page, you can use margin-right:auto  margin-left-auto to 2 objects on that object to make it auto find its way to its place.
                                'example, an array of text fields, and at the end you want a 'add text field' button justified to the right, no matter how wide the screen, just wrap them with a margin-right auto and margin-left-auto object
                                sb.Append("<div class='row no-gutters justify-content-center align-items-center'>")
                                For i2 As Integer = 0 To max_col - 1
                                    Dim c As col_item = grid(i, i2)
                                    If c Is Nothing Then Continue For
                                    If c.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                        sb.Append("<div class='mr-1 ml-1 mt-2 flex-fill' style='width:" & width & "%; '>" & vbCrLf)

                                    End If
                                    sb.Append(c.control_html.ToString)
                                    If c.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                        sb.Append("</div>")
                                    End If


                                Next
                                sb.Append("</div>")
                            Next
                        Else
                            'so find the nth row
                            For i2 As Integer = 0 To max_col - 1
                                Dim tval As String = ""
                                Dim c As col_item = Nothing
                                Try
                                    c = grid(row - 1, i2)
                                Catch ex As Exception

                                End Try

                                If c Is Nothing Then Continue For

                                If c.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                    sb.Append("<div class='mr-1 ml-1 mt-2 flex-fill' style='width:" & width & "%; '>" & vbCrLf)

                                End If

                                sb.Append(c.control_html.ToString)

                                If c.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                    sb.Append("</div>")
                                End If

                            Next

                        End If
                    End If
                Else
                    If single_control Then
                        ' In single-control mode the dropdown always sits at grid(0, 0), placed
                        ' there by the single-column path.
                        Dim c As col_item = grid(0, 0)
                        sb.Append("<div class='row no-gutters justify-content-center align-items-center'>")
                        sb.Append(c.control_html.ToString)
                        sb.Append("</div>")


                    Else
                        Dim width As Integer
                        width = 100

                        max_col = 1
                        ' Walks one grid row per control index and stops at the grid's bound. Each
                        ' control gets a centered row div, except color pickers, which are emitted
                        ' bare. Sliders take the full width.
                        For i = 0 To ccs.Count - 1

                            If i > UBound(grid, 1) Then Continue For

                            Dim c As col_item = grid(i, 0)
                            If c Is Nothing Then Continue For

                            If c.CC.ControlType <> Enums.CAPIControlType.Color_Picker Then
                                sb.Append("<div class='row justify-content-center'>")
                            End If
                            If c.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                sb.Append("<div class='mr-1 ml-1 mt-2 flex-fill' style='width:" & width & "%; '>" & vbCrLf)

                            End If
                            sb.Append(c.control_html.ToString)
                            If c.CC.ControlType = Enums.CAPIControlType.ValuesRangeSlider Then
                                sb.Append("</div>")
                            End If
                            If c.CC.ControlType <> Enums.CAPIControlType.Color_Picker Then
                                sb.Append("</div>")
                            End If
                        Next
                    End If

                End If

                Return sb.ToString
            Catch ex As Exception
                Console.WriteLine("Error building controls: " & ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Renders one row of a device's controls. It passes the device's current value so the
        ''' matching button is highlighted, and it returns an empty string when the device has no
        ''' controls or an error occurs.
        ''' </summary>
        Public Shared Function controls_row(ByVal ref As String, ByVal row As Integer, Optional exclude_on_off As Boolean = False) As String
            Try
                Dim ccs As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(CInt(ref), True)
                If Not ccs Is Nothing And ccs.Count > 0 Then
                    Dim d As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                    ' Row/col mode is forced on, and the misc popup flag is respected.
                    Return BuildControls(ref, row, True, False, d.HSdevValue, exclude_on_off)
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Renders every row of the device's controls, since row 0 means all rows, with no button
        ''' highlighting.
        ''' </summary>
        Public Shared Function controlsall(ByVal ref As String) As String
            Try
                Dim ccs As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(CInt(ref), True)
                If Not ccs Is Nothing And ccs.Count > 0 Then
                    Return BuildControls(ref, 0, True, False)
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Passes the command to RunLinuxCommand and returns its output. Any exception yields an
        ''' empty string.
        ''' </summary>
        Public Shared Function run_linux_command(ByVal cmd As String) As String
            Try
                Return RunLinuxCommand(cmd)
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Authorization lasts ten minutes after last_authorized. Until that field is assigned it
        ''' holds Date.MinValue, so this returns False.
        ''' </summary>
        Public Shared Function linux_tools_authorized() As Boolean
            Try
                If last_authorized.AddMinutes(10) > Date.Now Then
                    Return True
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Builds a fixed list of five menu links for the Linux system pages. Each entry pairs a
        ''' URL with its caption.
        ''' </summary>
        Public Shared Function linux_menu_items() As List(Of menu_item)
            Dim lst As New List(Of menu_item)
            Try
                lst.Add(New menu_item("/system.html?action=shutdown_hs", "Shutdown HomeSeer..."))
                lst.Add(New menu_item("/system.html?action=shutdown_system", "Shutdown System..."))
                lst.Add(New menu_item("/system.html?action=restart_system", "Restart System..."))
                lst.Add(New menu_item("/linuxtools.html", "Linux Tools"))
                lst.Add(New menu_item("newpass.html", "Change System Password"))
            Catch ex As Exception

            End Try
            Return lst
        End Function

        ''' <summary>
        ''' The password counts as changed only when a marker file exists at this path. A missing
        ''' file or an I/O error returns False.
        ''' </summary>
        Public Shared Function linux_pw_was_changed() As Boolean
            Try
                If File.Exists("/home/homeseer/system_password_changed") Then
                    Return True
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Always returns True, whatever the platform.
        ''' </summary>
        Public Shared Function is_linux_zee() As Boolean
            Return True
        End Function

        Public Shared Function is_hometroller() As Boolean
            Return gIsHomeTroller
        End Function

        Public Shared Sub load_linux_network_settings()
            ' Refreshes the LinuxNetwork settings. is_wifi_installed and using_network_manager
            ' read the properties it exposes.
            LinuxNetwork.LoadSettingsFromSystem()
        End Sub

        Public Shared Function is_wifi_installed() As Boolean
            Return LinuxNetwork.WIFI_Installed
        End Function

        Public Shared Function using_network_manager() As Boolean
            Return LinuxNetwork.UsingNetworkManager
        End Function

        ''' <summary>
        ''' Scans for wireless networks on wlan0 and returns their ESSIDs. Any failure returns the
        ''' names collected so far.
        ''' </summary>
        Public Shared Function list_wifi_networks() As List(Of String)
            Dim l As New List(Of String)
            Try
                ' The scan runs through sudo, and its output is split into lines on LF.
                Dim result As String = RunLinuxCommand("sudo iwlist wlan0 scan")
                Dim array() As String = result.Split(vbLf)
                For Each s As String In array

                    s = s.Trim()
                    If s.StartsWith("ESSID") Then
                        ' Drops the six-character "ESSID:" prefix and keeps the rest as is.
                        ' Example: ESSID:"Home" becomes "Home" with its quotes still in place.
                        l.Add(s.Substring(6))
                    End If
                Next
            Catch ex As Exception
            End Try
            Return l
        End Function

    End Class

End Module

End Namespace

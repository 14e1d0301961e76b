' Builds the HTML for a device page that edits a device's value-to-status-text pairs and
' value-to-graphic pairs. A null check comes first. Then the status table is built, and after it
' the graphics table; each section has its own guard that can skip it or end the page early. Each
' pair row is sorted by value and carries small posting forms with hidden ref, action and index
' fields. The index is the pair's position in GetAllPairs, not its sorted row. The class counter
' idindex rises as forms are emitted, so their names and element ids differ. Any exception is
' logged and returned as the page text.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder


#Region "Form Building"


#Region "Status Graphics Page"
    ''' <summary>
    ''' Returns the HTML as a string. On an exception it returns text that starts with "error: " and
    ''' includes the stack trace, instead of throwing. The counters idindex and rowindex are not
    ''' local, so their values carry over from whatever ran before and after this call.
    ''' </summary>
    Private Function StatusGraphicsContent(ByRef dv As Scheduler.Classes.DeviceClass) As String
        ' myset marks which control-type option is preselected. It is set True only for the option
        ' that matches the pair's Render value and is cleared after each of the first three
        ' AddItem calls.
        Dim myset As Boolean
        Dim stb As New StringBuilder
        Try
            ' With no device there is nothing to key the forms on, because every form posts
            ' dv.HSRef. The method returns only the message.
            If dv Is Nothing Then
                stb.Append("Bad or missing device reference was passed to this page.")
                Return stb.ToString
            End If

            ' When the device has the AVOID_GET flag, the empty branch skips the whole status-text
            ' section. Execution still falls through to the graphics section below.
            If dv.dvMISC_Check(Enums.dvMISC.AVOID_GET) Then
            ElseIf dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.PairsProtected AndAlso Not String.IsNullOrEmpty(dv.HSInterface.Trim) Then
                stb.Append("<b>" & HTML_StartFont("#FF0000"))
                stb.Append("<br>" & vbCrLf & "The status pairs for this device are protected from editing by the plug-in " & dv.HSInterface & "<br>" & vbCrLf)
                stb.Append("</font></b>")
            Else


                ' The outer status table's header cells below span 7 columns. That matches the
                ' seven column headings, the last of which is left blank and sits over the Delete
                ' buttons.
                stb.Append(HTML_StartTable(0, 0, 100, "", "", HTML_TableAlign.none, -1, -1) & vbCrLf)


                stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none) & HTML_StartCell("tableheader", 7, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("Edit Status Text for device " & dv.HSName)
                stb.Append("</td></tr>" & vbCrLf)
                stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none) & vbCrLf)
                stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("Value")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("Status")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("Row")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("Column")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("Column<br>Span")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("Status-Control")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append("")
                stb.Append("</td></tr>" & vbCrLf)

                Dim i As Integer
                Dim vsp As VSVGPairs.VSPair

                ' If VSPairs is Nothing, vsparray stays Nothing. The size check on the next line
                ' then skips straight to the Add New buttons.
                Dim vsparray() As VSVGPairs.VSPair = If(dv.VSPairs Is Nothing, Nothing, dv.VSPairs.GetAllPairs)

                If vsparray IsNot Nothing AndAlso vsparray.Count > 0 Then
                    ' hashtable to get a numerical sort of the status values
                    Dim sortedList As New Dictionary(Of String, clsSort)

                    ' i has no initializer and so starts at 0. It counts pairs in GetAllPairs
                    ' order, and that position is what each row posts back as 'index'.
                    For Each vsp In vsparray

                        Dim mysort As New clsSort()
                        Dim key As String = ""
                        mysort.index = i
                        mysort.vsp = vsp
                        ' The letter separates pairs that share a value but differ in role: B for
                        ' Both, C for Control, S for Status. Any other ControlStatus leaves the
                        ' letter empty.
                        Select Case vsp.ControlStatus
                            Case ePairStatusControl.Both
                                key = "B"
                            Case ePairStatusControl.Control
                                key = "C"
                            Case ePairStatusControl.Status
                                key = "S"
                        End Select

                        If vsp.PairType = VSVGPairs.VSVGPairType.Range Then
                            ' A clash on the same key doubles the letter until the key is free.
                            ' For example, two Status pairs with RangeStart 0 get "0_S" and
                            ' "0_SS", and a third gets "0_SSSS". This keeps every pair in the
                            ' dictionary.
                            While sortedList.ContainsKey(vsp.RangeStart.ToString & "_" & key)
                                key = key & key
                            End While
                            sortedList.Add(vsp.RangeStart.ToString & "_" & key, mysort)
                        Else
                            ' Single pairs are keyed by Value and ranges by RangeStart. A single
                            ' value of 5 and a range starting at 5 with the same role would
                            ' therefore collide and go through the same doubling.
                            While sortedList.ContainsKey(vsp.Value.ToString & "_" & key)
                                key = key & key
                            End While
                            sortedList.Add(vsp.Value.ToString & "_" & key, mysort)
                        End If
                        i += 1
                    Next

                    ' Grab and sort the keys
                    Dim skeys As List(Of String) = sortedList.Keys.ToList
                    Dim nc As New NumericComparer
                    ' The keys are ordered by NumericComparer instead of the default string order.
                    ' The dictionary itself has no order to rely on.
                    skeys.Sort(nc)

                    ' row indexes for this view begin at 0
                    rowindex = 0
                    For Each key As String In skeys
                        ' The sorted key leads back to the saved clsSort. That restores both the
                        ' pair and its original index i, so the forms in this row address the
                        ' right stored pair even though rows appear in sorted order.
                        Dim sort As clsSort = sortedList(key)
                        i = sort.index
                        vsp = sort.vsp

                        stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                        Dim valuestring = ""
                        ' A range pair gets nested tables instead of a single cell. The first
                        ' holds Start and End. The second stacks prefix, suffix, decimals, the
                        ' option checkboxes, value offset, control type and control use.
                        If vsp.PairType = VSVGPairs.VSVGPairType.Range Then

                            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                            stb.Append(HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.none, -1, -1))
                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(AddCell("Start:", "setrangestart", vsp.RangeStart.ToString, i, dv, 10, Nothing))

                            stb.Append("</tr>" & vbCrLf)
                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(AddCell("End:", "setrangeend", vsp.RangeEnd.ToString, i, dv, 10, Nothing))
                            stb.Append("</tr>" & vbCrLf)
                            stb.Append("</table>" & vbCrLf)
                            stb.Append("</td>")
                            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                            stb.Append(HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.none, -1, -1))
                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(AddCell("Prefix:", "RangeStatusPrefix", vsp.RangeStatusPrefix, i, dv, 10, Nothing))

                            stb.Append("</tr>" & vbCrLf)
                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(AddCell("Suffix:", "RangeStatusSufix", vsp.RangeStatusSuffix, i, dv, 10, Nothing))

                            stb.Append("</tr>" & vbCrLf)
                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(AddCell("Dec Places:", "RangeStatusDecimals", vsp.RangeStatusDecimals.ToString, i, dv, 10, Nothing))
                            stb.Append("</tr>" & vbCrLf)

                            ' adding include values
                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                            ' Each option sits in its own small form so it posts separately. The
                            ' action field names the setting and index names the pair. The form
                            ' name uses idindex before it is incremented, so it shares its number
                            ' with the checkbox id.
                            Dim form As String = clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", "")
                            stb.Append(form)
                            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                            stb.Append("<input name='action' value='IncludeValues' type='hidden'>")
                            stb.Append("<input name='index' value='" & i.ToString & "' type='hidden'>")

                            Dim jb As New clsJQuery.jqCheckBox("IncludeValues_" & idindex.ToString, "Include Values", PAGE_NAME, True, True)
                            ' idindex is incremented right after the checkbox id is taken, so the
                            ' next form and control get a fresh number.
                            idindex += 1
                            If vsp.IncludeValues Then jb.checked = True
                            stb.Append(jb.Build)
                            stb.Append(clsPageBuilder.FormEnd())

                            ' adding has additional data
                            form = clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", "")
                            stb.Append(form)
                            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                            stb.Append("<input name='action' value='HasAdditionalData' type='hidden'>")
                            stb.Append("<input name='index' value='" & i.ToString & "' type='hidden'>")

                            ' Same ref/action/index form pattern as IncludeValues. Only the action
                            ' name and the checkbox id prefix differ.
                            Dim hq As New clsJQuery.jqCheckBox("HasAdditionalData_" & idindex.ToString, "Has Additional Data", PAGE_NAME, True, True)
                            idindex += 1
                            If vsp.HasAdditionalData Then hq.checked = True
                            stb.Append(hq.Build)
                            stb.Append(clsPageBuilder.FormEnd())

                            ' adding has scale
                            form = clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", "")
                            stb.Append(form)
                            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                            stb.Append("<input name='action' value='HasScale' type='hidden'>")
                            stb.Append("<input name='index' value='" & i.ToString & "' type='hidden'>")

                            ' The third checkbox follows the same pattern for HasScale. After it,
                            ' idindex has advanced three times for this range row.
                            Dim hz As New clsJQuery.jqCheckBox("HasScale_" & idindex.ToString, "Has Scale", PAGE_NAME, True, True)
                            idindex += 1
                            If vsp.HasScale Then hz.checked = True
                            stb.Append(hz.Build)
                            stb.Append(clsPageBuilder.FormEnd())


                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf)

                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(AddCell("Value Offset:", "ValueOffset", vsp.ValueOffset, i, dv, 10, Nothing))

                            stb.Append("</tr>" & vbCrLf)

                            ' The control-type picker appears only for pairs that can send
                            ' control, that is Both or Control. Status-only ranges skip this row.
                            If vsp.ControlStatus = ePairStatusControl.Both Or vsp.ControlStatus = ePairStatusControl.Control Then
                                ' adding control type
                                stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                                stb.Append("Control Type:")
                                stb.Append("</td>")
                                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                                form = clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", "")
                                stb.Append(form)
                                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                                stb.Append("<input name='action' value='ControlType' type='hidden'>")
                                stb.Append("<input name='index' value='" & i.ToString & "' type='hidden'>")

                                ' The drop list offers exactly four render types. The one equal to
                                ' vsp.Render is preselected, and if Render is none of the four, no
                                ' option is marked by this code.
                                Dim hb As New clsJQuery.jqDropList("controltype_" & idindex.ToString, PAGE_NAME, True)
                                If vsp.Render = Enums.CAPIControlType.TextBox_Number Then
                                    myset = True
                                End If
                                hb.AddItem("Text Box", CStr(Enums.CAPIControlType.TextBox_Number), myset)
                                myset = False
                                If vsp.Render = Enums.CAPIControlType.Values_Range_Dropdown Then
                                    myset = True
                                End If
                                hb.AddItem("Drop List", CStr(Enums.CAPIControlType.Values_Range_Dropdown), myset)
                                myset = False
                                If vsp.Render = Enums.CAPIControlType.Values_Range_Slider Then
                                    myset = True
                                End If
                                hb.AddItem("Slider", CStr(Enums.CAPIControlType.Values_Range_Slider), myset)
                                myset = False
                                If vsp.Render = Enums.CAPIControlType.ColorPicker Then
                                    myset = True
                                End If
                                hb.AddItem("Color Picker", CStr(Enums.CAPIControlType.ColorPicker), myset)

                                stb.Append(hb.Build)
                                stb.Append(clsPageBuilder.FormEnd())
                                ' Here idindex is incremented after the form is built. The drop
                                ' list id and the form name above therefore both used the same,
                                ' not yet advanced, number.
                                idindex += 1
                                stb.Append("</td>")
                                stb.Append("</tr>" & vbCrLf)
                            End If


                            ' adding control use
                            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                            stb.Append("Control Use:")
                            stb.Append("</td>")
                            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                            form = clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", "")
                            stb.Append(form)
                            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                            stb.Append("<input name='action' value='SetControlUse' type='hidden'>")
                            stb.Append("<input name='index' value='" & i.ToString & "' type='hidden'>")

                            ' The Control Use drop list is built by a separate helper, which gets
                            ' the pair and its stored index i, and is wrapped in the SetControlUse
                            ' form.
                            stb.Append(BuildControlUseDropList(vsp, i).Build)
                            stb.Append(clsPageBuilder.FormEnd())
                            idindex += 1
                            stb.Append("</td>")
                            stb.Append("</tr>" & vbCrLf)
                            stb.Append("</table>" & vbCrLf)
                            stb.Append("</td>")
                        Else
                            ' A single-value row has only two cells, the value and its status
                            ' text. The text comes from GetPairString, evaluated at the pair's own
                            ' value with the device's scale text and additional display data. Only
                            ' this cell gets vsp passed to AddCell.
                            stb.Append(AddCell("", "setsinglevalue", vsp.Value.ToString, i, dv, 10, Nothing))
                            stb.Append(AddCell("", "setstring", vsp.GetPairString(vsp.Value, dv.HSScaleText, dv.HSAdditionalDisplayData), i, dv, 40, vsp))
                        End If
                        ' Row, column and column span come from the pair's Render_Location. They
                        ' are emitted for both range and single rows, so every row fills the Row,
                        ' Column and Column Span headings.
                        stb.Append(AddCell("", "setrow", vsp.Render_Location.Row, i, dv, 4, Nothing))
                        stb.Append(AddCell("", "setcol", vsp.Render_Location.Column, i, dv, 4, Nothing))
                        stb.Append(AddCell("", "setcolspan", vsp.Render_Location.ColumnSpan, i, dv, 4, Nothing))
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                        Dim form1 As String = clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", "")
                        stb.Append(form1)
                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                        stb.Append("<input name='action' value='SetControlStatus' type='hidden'>")
                        stb.Append("<input name='index' value='" & i.ToString & "' type='hidden'>")



                        ' The radio group posts the pair's role. The current ControlStatus picks
                        ' which of the three values is checked, and any other state leaves none
                        ' checked.
                        Dim ja As New clsJQuery.jqRadioButton("StatusControl_" & idindex.ToString, PAGE_NAME, True)
                        ja.values.Add("both", "Both")
                        ja.values.Add("control", "Control")
                        ja.values.Add("status", "Status")
                        If vsp.ControlStatus = ePairStatusControl.Both Then
                            ja.checked = "both"
                        ElseIf vsp.ControlStatus = ePairStatusControl.Control Then
                            ja.checked = "control"
                        ElseIf vsp.ControlStatus = ePairStatusControl.Status Then
                            ja.checked = "status"
                        End If
                        stb.Append(ja.Build)
                        stb.Append(clsPageBuilder.FormEnd())

                        idindex += 1

                        stb.Append("</td>")

                        ' adding delete vsp
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                        ' The delete form carries no action field. The button id prefix delvsp_ is
                        ' what identifies the operation, and index tells which pair goes.
                        form1 = clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", "")
                        stb.Append(form1)
                        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                        stb.Append("<input name='index' value='" & i.ToString & "' type='hidden'>")

                        Dim jd As New clsJQuery.jqButton("delvsp_" & idindex.ToString, "Delete", PAGE_NAME, True)
                        idindex += 1
                        stb.Append(jd.Build)
                        stb.Append(clsPageBuilder.FormEnd())

                        stb.Append("</td></tr>" & vbCrLf)
                        ' rowindex counts rendered rows in sorted order, starting from the 0 set
                        ' before the loop. It is not the pair index i.
                        rowindex += 1
                    Next
                End If

                ' The Add New heading spans all 7 columns of the status table, below the last pair
                ' row.
                stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none) & HTML_StartCell("tablecolumn", 7, HTML_Align.center, False, 0, "", HTML_VertAlign.none, 0, ""))
                stb.Append("<b>Add New Status Text</b>")
                stb.Append("</td></tr>" & vbCrLf)

                stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none) & HTML_StartCell("tablecell", 7, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                stb.Append(HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.none, -1, -1))
                stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))

                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                ' The two add forms post only ref. Their buttons have fixed ids, addvspsingle and
                ' addvsprange, and the handler tells them apart by id, not by an action field.
                stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", ""))
                idindex += 1
                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")

                Dim jd1 As New clsJQuery.jqButton("addvspsingle", "Add New Single Value", PAGE_NAME, True)


                stb.Append(jd1.Build)
                stb.Append(clsPageBuilder.FormEnd())
                stb.Append("</td>")

                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))

                stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", ""))
                idindex += 1
                stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")

                Dim jd2 As New clsJQuery.jqButton("addvsprange", "Add New Range Value", PAGE_NAME, True)

                stb.Append(jd2.Build)
                stb.Append(clsPageBuilder.FormEnd())

                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)
                stb.Append("<br>")
            End If

            ' If the graphic pairs are locked by a plug-in, the page ends here. The status section
            ' already in stb is kept, with the notice added after it.
            If dv.VGPairs IsNot Nothing AndAlso dv.VGPairs.PairsProtected AndAlso Not String.IsNullOrEmpty(dv.HSInterface.Trim) Then
                stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
                stb.Append("<b>" & HTML_StartFont("#FF0000"))
                stb.Append("<br>" & vbCrLf & "The graphic pairs for this device are protected from editing by the plug-in " & dv.HSInterface & "<br>" & vbCrLf)

                stb.Append("</font></b>")
                Return stb.ToString
            End If

            ' CONTROL_ONLY is checked after the graphics-protection test. It stops before the
            ' graphics table, and the status section built above stays in the output.
            If dv.dvMISC_Check(Enums.dvMISC.CONTROL_ONLY) Then
                stb.Append("Device settings prevent editing/adding value/graphics pairs")
                Return stb.ToString
            End If

            ' The graphics table has four headings: Value, Graphic, Graphic Path and a blank one
            ' over the Edit/Delete buttons. The title cell still spans 7.
            stb.Append(HTML_StartTable(0, 0, 100, "", "", HTML_TableAlign.none, -1, -1) & vbCrLf)
            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none) & HTML_StartCell("tableheader", 7, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            stb.Append("Edit Status Graphic for device " & dv.HSName)
            stb.Append("</td></tr>" & vbCrLf)
            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none) & HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            stb.Append("Value")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            stb.Append("Graphic")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            stb.Append("Graphic Path")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            stb.Append("")
            stb.Append("</td></tr>" & vbCrLf)
            ' i2 numbers graphic pairs in GetAllPairs order. Like i for status pairs, it is what
            ' each row posts as 'index'.
            Dim i2 As Integer = 0
            Dim vgp As VSVGPairs.VGPair
            ' Unlike VSPairs above, VGPairs is dereferenced with no Nothing check. Any exception
            ' here goes to the Catch block.
            Dim vgparray() As VSVGPairs.VGPair = dv.VGPairs.GetAllPairs
            If vgparray IsNot Nothing Then
                ' The non-generic SortedList orders graphic pairs by RangeStart or Value, then by
                ' their stored position, so two pairs of the same start or value both get a row.
                Dim sortedList As New SortedList
                For Each vgp In vgparray
                    Dim clss = New clsSort()
                    clss.index = i2
                    clss.vgp = vgp
                    If vgp.PairType = VSVGPairs.VSVGPairType.Range Then
                        ' Putting i2 in the key keeps every key unique, so SortedList.Add gets no
                        ' duplicate for equal starts or values.
                        sortedList.Add(Tuple.Create(vgp.RangeStart, i2), clss)
                    Else
                        sortedList.Add(Tuple.Create(vgp.Value, i2), clss)
                    End If

                    i2 += 1
                Next

                ' Enumerating a non-generic SortedList yields DictionaryEntry items in key order.
                ' Each one is cast back to reach the stored clsSort.
                For Each o As Object In sortedList
                    Dim sort As DictionaryEntry = CType(o, DictionaryEntry)
                    Dim csort As clsSort = CType(sort.Value, clsSort)

                    vgp = csort.vgp
                    i2 = csort.index

                    stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                    If vgp.PairType = VSVGPairs.VSVGPairType.Range Then
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                        stb.Append(HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.none, -1, -1))
                        stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))
                        ' Start and End for a graphic range share one row of the nested table. The
                        ' status editor puts them on separate rows.
                        stb.Append(AddCell("Start:", "setrangestartvg", vgp.RangeStart.ToString, i2, dv, 10, Nothing))

                        stb.Append(AddCell("End:", "setrangeendvg", vgp.RangeEnd.ToString, i2, dv, 10, Nothing))

                        stb.Append("</tr>" & vbCrLf)
                        stb.Append("</table>" & vbCrLf)
                        stb.Append("</td>")
                    Else
                        stb.Append(AddCell("", "setsinglevaluevg", vgp.Value.ToString, i2, dv, 10, Nothing))
                    End If

                    stb.Append("</td>")

                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                    ' The graphic is looked up at the pair's Value. The result is used twice: once
                    ' as an image and once as plain text in the Graphic Path column.
                    Dim url As String = vgp.GetGraphic(vgp.Value)

                    ' The wrapping div gets id 'image' plus the stored index, so each pair's image
                    ' has its own element id on the page.
                    stb.Append("<div id='image" & i2.ToString & "'>")
                    stb.Append(HTML_Graphic(url, 0, 0))
                    stb.Append("</div>")
                    stb.Append("</td>")


                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                    stb.Append(vgp.GetGraphic(vgp.Value))
                    stb.Append("</td>")


                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
                    stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", ""))
                    stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    stb.Append("<input name='index' value='" & i2.ToString & "' type='hidden'>")

                    ' The Edit and Delete button ids carry i2, the stored position, instead of
                    ' idindex. Both buttons share one form, which posts ref and index.
                    Dim jb As New clsJQuery.jqButton("editvsg_" & i2.ToString, "Edit", PAGE_NAME, True)
                    stb.Append(jb.Build)
                    Dim jc As New clsJQuery.jqButton("deletevsg_" & i2.ToString, "Delete", PAGE_NAME, True)
                    stb.Append(jc.Build)
                    stb.Append(clsPageBuilder.FormEnd())

                    stb.Append("</td></tr>" & vbCrLf)
                    ' idindex advances once per graphic row, so the next row's form name is
                    ' different.
                    idindex += 1
                Next
            End If

            ' The add-graphic row sits in a cell spanning 4 columns, the width of the graphics
            ' headings. Its nested cells span 3 and 4.
            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none) & HTML_StartCell("tablecell", 4, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            stb.Append(HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.none, -1, -1))
            stb.Append(HTML_StartRow("", "", HTML_Align.none, "", HTML_VertAlign.none))

            stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            ' As with the status add buttons, these forms post only ref. The fixed button ids
            ' addvsgsingle and addvsgrange select the operation.
            stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", ""))
            idindex += 1
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")

            Dim jd3 As New clsJQuery.jqButton("addvsgsingle", "Add New Single Graphic", PAGE_NAME, True)

            stb.Append(jd3.Build)
            stb.Append(clsPageBuilder.FormEnd())
            stb.Append("</td>")

            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.none, False, 0, "", HTML_VertAlign.none, 0, ""))
            stb.Append(clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post", ""))
            idindex += 1
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")

            Dim jd4 As New clsJQuery.jqButton("addvsgrange", "Add New Range Graphic", PAGE_NAME, True)

            stb.Append(jd4.Build)
            stb.Append(clsPageBuilder.FormEnd())

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)
            stb.Append("<br>")

            ' The Done button has its own form, with a fixed name and the action edit_device,
            ' which posts the device ref. It is emitted only when neither early return above was
            ' taken.
            stb.Append(clsPageBuilder.FormStart("mod_device_info", "ModDeviceInfo", "Post", ""))
            stb.Append("<input name='action' value='edit_device' type='hidden'>")
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")

            Dim jb1 As New clsJQuery.jqButton("devdonestatusgraphics", "Done", PAGE_NAME, True)

            stb.Append(jb1.Build)
            stb.Append(clsPageBuilder.FormEnd())
            Return stb.ToString
        Catch ex As Exception
            ' The failure is written to the log through WriteMon before the error text replaces
            ' the page content.
            WriteMon("Error", "Building page deviceutility: " & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
            Return "error: " & ex.Message & ":" & ex.StackTrace
        End Try

    End Function


#End Region
#End Region

End Class
End Namespace

' Builds the HTML for the device utility status page: a caption with an optional filter note, and
' the device table with sortable column headings. GetStatusPage_MainContent writes the heading
' row. It then calls SortDevices to gather the visible devices that match the user's selectors
' into a keyed list, and walks that list forwards or backwards according to the view's sort
' direction. When physical grouping is on, root devices are followed by their associated devices,
' and any devices still unlisted are grouped in a second pass by their first associated device.
' GetStatusPage_MatchCount applies the same NoShow and selector tests as SortDevices to produce
' the filtered count shown in the caption.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
    Partial Public Class DeviceUtilityPageBuilder
        Inherits clsPageBuilder

        ''' <summary>
        ''' Returns the caption above the table: the localized device list label, then a "Filtered,
        ''' showing X of Y" note only when fewer devices match the selectors than exist in total. A
        ''' null or blank user name becomes "default" before counting.
        ''' </summary>
        Private Function GetStatusPage_TableHeader(UserName As String) As String
            If IsNothing(UserName) Then UserName = "default"
            If String.IsNullOrEmpty(UserName.Trim) Then UserName = "default"

            Dim stb As New StringBuilder

            stb.Append(RM.GS("Device_List"))
            stb.Append(AddNBSP(4))

            Dim NonFilteredCount As Integer = DeviceListSync.Count
            ' 9999999 is a count no real list reaches. If counting throws, it stays above
            ' NonFilteredCount and no filter note is written. Example: 120 devices with 45
            ' matching gives "Filtered, showing 45 of 120 Devices."; with an exception, only a
            ' single space follows the label.
            Dim FilteredCount As Integer = 9999999
            Try
                FilteredCount = GetStatusPage_MatchCount(UserName)
            Catch ex As Exception
                FilteredCount = 9999999
            End Try
            If FilteredCount < NonFilteredCount Then
                stb.Append(HTML_Font("", "", "HSFontB") &
                           "Filtered, showing " &
                           FilteredCount.ToString & " of " &
                           NonFilteredCount.ToString & " Devices.</font>" & vbCrLf)
            Else
                stb.Append(AddNBSP(1))
            End If

            Return stb.ToString
        End Function

        ''' <summary>
        ''' Counts the devices from the full enumeration that would be displayed for UserName, using
        ''' the same NoShow and selector tests that SortDevices applies before adding a row.
        ''' </summary>
        Private Function GetStatusPage_MatchCount(UserName As String) As Integer
            Dim DevEn As clsDeviceEnumeration = Nothing

            DevEn = DV_Request(DeviceList_Request.GetAll, "")

            ' A missing enumeration gives the full count, so no filter note is shown.
            If DevEn Is Nothing Then Return DeviceListSync.Count
            ' With an empty device list there is nothing to count, so the result is zero.
            If DeviceListSync.Count < 1 Then Return 0

            Dim iCount As Integer = 0
            Dim dc As DeviceClass = Nothing

            While Not DevEn.Finished
                dc = DevEn.GetNext()
                If dc Is Nothing Then Continue While
                ' A device carrying the NoShow bit in Misc is skipped when global hiding is on, or
                ' when the current user lacks access to the devices page. Otherwise it is still
                ' counted.
                If (dc.Misc And DeviceClass.MISC_FLAG.NoShow) And (gHideDevices Or Not CheckUserAccess(UserAccess_Admin_Rankings.DevicesPage)) Then Continue While
                ' Only devices matching the user's selectors count toward the filtered total.
                If gSelectors.MatchesSelectors(dc, UserName) Then
                    iCount += 1
                End If
            End While

            Return iCount
        End Function

        ''' <summary>
        ''' Builds the whole device table: a heading row of sort buttons, then one row per device
        ''' gathered by SortDevices. VD must not be Nothing; its DeviceSort.Name picks the sort key
        ''' and bSortASC the direction. Any exception is returned as text in place of the table
        ''' rather than thrown to the caller.
        ''' </summary>
        Private Function GetStatusPage_MainContent(UserName As String, ByRef VD As clsSelector.clsViewSortStateData) As String
            If VD Is Nothing Then Return "Error, invalid ViewData provided to GetStatusPage/MainContent"

            Dim stb As New StringBuilder, stbCollections As New StringBuilder, stbAssociate As New StringBuilder, stbJoin As New StringBuilder
            Dim iPriorAssociated As Integer
            Dim dc As DeviceClass = Nothing
            Try
                If gWideScreen Then
                    stb.Append(HTML_StartTable(0, 0, , , "full_width_table_100_percent"))
                Else
                    stb.Append(HTML_StartTable(0, 0, , , "full_width_table"))
                End If
                'header row
                stb.Append(HTML_StartRow())
                stb.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
                stb.Append("</td>")
                If gEnableDeviceRefColumn Then
                    stb.Append(HTML_StartCell("tablecolumn", 1, , True) & vbCrLf)
                    stb.Append("<b>Ref</b>")
                    stb.Append("</td>")
                End If
                If gColShowDeviceImage Then
                    stb.Append(HTML_StartCell("tablecolumn", 1, , True) & vbCrLf)
                    stb.Append("</td>")
                End If

                Dim sortURLASC As String = ""
                Dim sortURLDEC As String = ""

                ' The two suffixes are swapped on purpose. The button for the column currently
                ' sorted on gets sortURLASC, which flips the direction; every other column gets
                ' sortURLDEC, which keeps the current direction. Example: while sorted ascending
                ' by name, the Name button links to sortorder=dec and the Status button links to
                ' sortorder=asc.
                If VD.bSortASC Then
                    sortURLDEC = "&sortorder=asc"
                    sortURLASC = "&sortorder=dec"
                Else
                    sortURLDEC = "&sortorder=dec"
                    sortURLASC = "&sortorder=asc"
                End If

                Dim sortby As String = VD.DeviceSort.Name
                ' One jqButton instance is reused for every sortable heading. Each later heading
                ' sets name, id, label and url before Build; any of these left unset would carry
                ' over from the previous heading.
                Dim jqb As New clsJQuery.jqButton("sortbut", "Status", PAGE_NAME, False)
                If sortby = "status" Then
                    jqb.url = "deviceutility?sortby=status" & sortURLASC
                Else
                    jqb.url = "deviceutility?sortby=status" & sortURLDEC
                End If
                jqb.hyperlink = True

                stb.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
                stb.Append(jqb.Build)
                stb.Append("</td>")

                stb.Append(HTML_StartCell("tablecolumn", 1, , True) & vbCrLf)
                stb.Append("Category" & vbCrLf)
                stb.Append("</td>")
                ' bLocationFirst decides the order of the two location columns. The location2
                ' column appears only when bUseLocation2 is set, while the primary location column
                ' is present in both branches. Each branch uses its own button ids, so ids stay
                ' distinct within the page.
                If bLocationFirst = True Then

                    stb.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
                    jqb.name = "sortbut1"
                    jqb.id = "sortbut1"
                    jqb.label = Global_Vars.gLocLabel
                    If sortby = "location" Then
                        jqb.url = "deviceutility?sortby=location" & sortURLASC
                    Else
                        jqb.url = "deviceutility?sortby=location" & sortURLDEC
                    End If
                    stb.Append(jqb.Build)
                    stb.Append("</td>")

                    If bUseLocation2 = True Then
                        stb.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
                        jqb.name = "sortbut2"
                        jqb.id = "sortbut2"
                        jqb.label = Global_Vars.gLocLabel2
                        If sortby = "location2" Then
                            jqb.url = "deviceutility?sortby=location2" & sortURLASC
                        Else
                            jqb.url = "deviceutility?sortby=location2" & sortURLDEC
                        End If
                        stb.Append(jqb.Build)
                        stb.Append("</td>")
                    End If
                Else
                    If bUseLocation2 = True Then
                        stb.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
                        jqb.name = "sortbut3"
                        jqb.id = "sortbut3"
                        jqb.label = Global_Vars.gLocLabel2
                        If sortby = "location2" Then
                            jqb.url = "deviceutility?sortby=location2" & sortURLASC
                        Else
                            jqb.url = "deviceutility?sortby=location2" & sortURLDEC
                        End If
                        stb.Append(jqb.Build)
                        stb.Append("</td>")
                    End If
                    stb.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
                    jqb.name = "sortbut35"
                    jqb.id = "sortbut35"
                    jqb.label = Global_Vars.gLocLabel
                    If sortby = "location" Then
                        jqb.url = "deviceutility?sortby=location" & sortURLASC
                    Else
                        jqb.url = "deviceutility?sortby=location" & sortURLDEC
                    End If
                    stb.Append(jqb.Build)
                    stb.Append("</td>")
                End If

                ' The Name heading is always written. Address, Type and Last Change headings
                ' follow only when their column flags are set.
                stb.Append(HTML_StartCell("tablecolumn", 1) & vbCrLf)
                jqb.name = "sortbut4"
                jqb.id = "sortbut4"
                jqb.label = "Name"
                If sortby = "name" Then
                    jqb.url = "deviceutility?sortby=name" & sortURLASC
                Else
                    jqb.url = "deviceutility?sortby=name" & sortURLDEC
                End If
                stb.Append(jqb.Build)
                stb.Append("</td>")
                If gColCode Then
                    stb.Append(HTML_StartCell("tablecolumn", 1, , True) & vbCrLf)
                    jqb.name = "sortbut5"
                    jqb.id = "sortbut5"
                    jqb.label = "Address"
                    If sortby = "address" Then
                        jqb.url = "deviceutility?sortby=address" & sortURLASC
                    Else
                        jqb.url = "deviceutility?sortby=address" & sortURLDEC
                    End If
                    stb.Append(jqb.Build)
                    stb.Append("</td>")
                End If
                If gColType Then
                    stb.Append(HTML_StartCell("tablecolumn", 1, , True) & vbCrLf)
                    jqb.name = "sortbut6"
                    jqb.id = "sortbut6"
                    jqb.label = "Type"
                    If sortby = "type" Then
                        jqb.url = "deviceutility?sortby=type" & sortURLASC
                    Else
                        jqb.url = "deviceutility?sortby=type" & sortURLDEC
                    End If
                    stb.Append(jqb.Build)
                    stb.Append("</td>")
                End If
                If gColLastChange Then
                    stb.Append(HTML_StartCell("tablecolumn", 1, , True) & vbCrLf)
                    jqb.name = "sortbut7"
                    jqb.id = "sortbut7"
                    jqb.label = "Last Change"
                    If sortby = "lastchange" Then
                        jqb.url = "deviceutility?sortby=lastchange" & sortURLASC
                    Else
                        jqb.url = "deviceutility?sortby=lastchange" & sortURLDEC
                    End If
                    stb.Append(jqb.Build)
                    stb.Append("</td>")
                End If
                stb.Append(HTML_StartCell("tablecolumn", 1, , True) & vbCrLf)
                stb.Append("Control" & vbCrLf)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

                ' dls receives the sorted top-level result. devs_already_listed records every ref
                ' already written, so the second grouping pass can find devices not yet shown.
                Dim dls As New MySortedListWDupes
                Dim devs_already_listed As New hsSortedList

                ' Passing no root device makes SortDevices collect every visible,
                ' selector-matching device.
                If DeviceListSync.Count > 0 Then
                    SortDevices(UserName, VD, Nothing, dls)
                End If
                Try
                    ' Any failure while clearing the view data is ignored, so rendering still
                    ' proceeds.
                    VD.VDDClear()
                Catch
                End Try

                If dls.Count() > 0 Then
                    Dim i As Integer
                    Dim First As Integer
                    Dim last As Integer
                    Dim dir As Integer

                    ' Direction is handled by the index walk instead of re-sorting. Ascending
                    ' reads from 0 up to CountMinusOne; descending reads back from the end.
                    ' Example: with 3 entries, descending visits 2, 1, 0.
                    If VD.bSortASC Then
                        First = 0
                        last = dls.CountMinusOne
                        dir = 1
                    Else
                        First = dls.CountMinusOne
                        last = 0
                        dir = -1
                    End If

                    ' In grouped mode a blank row opens the table body, and each group below ends
                    ' with one.
                    If groupPhysical = True Then
                        stb.Append(GetBlankStatusRow())
                    End If

                    Dim style As String = ""
                    For i = First To last Step dir
                        Try
                            ' A failed lookup becomes Nothing and that entry is skipped, so one
                            ' bad index does not abort the table.
                            dc = dls.GetByIndex(i)
                        Catch ex As Exception
                            dc = Nothing
                        End Try

                        If dc Is Nothing Then Continue For

                        If groupPhysical = True Then
                            ' A root whose associated devices pass the filters is shown as a
                            ' block: root row styled first, its children inside, the final child
                            ' last, then a blank separator row. Each root triggers another full
                            ' enumeration through SortDevices. Its children are always read in
                            ' ascending index order, regardless of bSortASC.
                            If dc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                Dim dls_children As New MySortedListWDupes
                                SortDevices(UserName, VD, dc, dls_children)

                                If dls_children.Count() > 0 Then

                                    stb.Append(GetStatusRow(dc, VD, "tablecellfirst"))
                                    Try
                                        ' Any exception from Add is discarded, so a ref recorded
                                        ' twice does not stop rendering.
                                        devs_already_listed.Add(dc.HSRef, dc.HSRef)
                                    Catch
                                    End Try

                                    Dim j As Integer
                                    Dim dc_child As DeviceClass
                                    Dim counter As Integer = 0
                                    style = ""
                                    For j = 0 To dls_children.Count() - 1
                                        Try
                                            dc_child = dls_children.GetByIndex(j)
                                        Catch ex As Exception
                                            Console.WriteLine("dls_index:" & j.ToString)
                                            dc_child = Nothing
                                        End Try
                                        If dc_child IsNot Nothing Then
                                            ' Example: three children get the styles inside,
                                            ' inside, last.
                                            If j = dls_children.Count() - 1 Then
                                                style = "tablecelllast"
                                            Else
                                                style = "tablecellinside"
                                            End If
                                            stb.Append(GetStatusRow(dc_child, VD, style))
                                            Try
                                                devs_already_listed.Add(dc_child.HSRef, dc_child.HSRef)
                                            Catch
                                            End Try
                                        End If
                                    Next
                                    stb.Append(GetBlankStatusRow())
                                Else
                                    ' A root with no matching children forms its own one-row
                                    ' block.
                                    stb.Append(GetStatusRow(dc, VD, "tablecellfirstlast"))
                                    Try
                                        devs_already_listed.Add(dc.HSRef, dc.HSRef)
                                    Catch
                                    End Try
                                    stb.Append(GetBlankStatusRow())
                                End If
                            ElseIf dc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                                ' Children are not written here. They appear under their root, or,
                                ' if no root listed them, in the second pass below.
                                Continue For
                            Else
                                ' Devices that are neither root nor child each get a single-row
                                ' block.
                                stb.Append(GetStatusRow(dc, VD, "tablecellfirstlast"))
                                Try
                                    devs_already_listed.Add(dc.HSRef, dc.HSRef)
                                Catch
                                End Try
                                stb.Append(GetBlankStatusRow())
                            End If
                        Else
                            ' Without grouping, every device is a plain row in sort order.
                            stb.Append(GetStatusRow(dc, VD, "tablecell"))
                        End If
                    Next
                    ' Second pass: every device from dls not yet listed goes into col_associate in
                    ' visit order. Right after it come any other unlisted devices whose first
                    ' associated ref equals its own, so devices sharing that ref end up adjacent.
                    If groupPhysical = True Then
                        Dim col_associate As New SortedList
                        Dim associate_index As Integer = 1

                        Dim dls_addi As DeviceClass
                        Dim assoc_lo_find As Integer
                        For i = First To last Step dir
                            Try
                                dc = dls.GetByIndex(i)
                            Catch ex As Exception
                                dc = Nothing
                            End Try
                            If dc Is Nothing Then Continue For
                            If devs_already_listed.ContainsKey(dc.HSRef) Then Continue For
                            ' Keys are consecutive integers starting at 1, so index order in
                            ' col_associate equals the order in which devices were added.
                            col_associate.Add(associate_index, dc)
                            associate_index += 1
                            Try
                                devs_already_listed.Add(dc.HSRef, dc.HSRef)
                            Catch
                            End Try
                            dls_addi = Nothing
                            For assoc_lo_find = First To last Step dir
                                Try
                                    dls_addi = dls.GetByIndex(assoc_lo_find)
                                Catch ex As Exception
                                    dls_addi = Nothing
                                End Try
                                If dls_addi Is Nothing Then Continue For
                                If devs_already_listed.ContainsKey(dls_addi.HSRef) Then Continue For
                                If (dls_addi.HSAssociatedDevices IsNot Nothing) Then
                                    If dls_addi.HSAssociatedDevices.Count > 0 Then
                                        If dc.HSAssociatedDevices IsNot Nothing Then
                                            If dc.HSAssociatedDevices.Count > 0 Then
                                                ' Only the first element of each associated list is
                                                ' compared. Devices with an empty or missing list
                                                ' never join another device's run here.
                                                If dls_addi.HSAssociatedDevices.ElementAt(0) = dc.HSAssociatedDevices.ElementAt(0) Then
                                                    Try
                                                        col_associate.Add(associate_index, dls_addi)
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        devs_already_listed.Add(dls_addi.HSRef, dls_addi.HSRef)
                                                    Catch
                                                    End Try
                                                    associate_index += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        ' iAssociatedDeviceLoopStart holds the first associated ref of the run
                        ' currently open, or 0 when no run is open.
                        Dim iAssociatedDeviceLoopStart, iAssociatedDeviceLoopEnd As Integer
                        iAssociatedDeviceLoopEnd = 0 : iAssociatedDeviceLoopStart = 0
                        If col_associate.Count > 0 Then
                            For i = 0 To col_associate.Count - 1
                                Dim devprior As DeviceClass
                                Try
                                    devprior = col_associate.GetByIndex(i)
                                Catch ex As Exception
                                    devprior = Nothing
                                End Try
                                If devprior Is Nothing Then Continue For
                                iPriorAssociated = 0
                                If devprior.HSAssociatedDevices IsNot Nothing Then
                                    If devprior.HSAssociatedDevices.Count > 0 Then
                                        iPriorAssociated = devprior.HSAssociatedDevices.ElementAt(0)
                                    End If
                                End If
                                ' Looks ahead to the next device's first associated ref. For the
                                ' last item, or a next item without associations (the exception is
                                ' swallowed), the value is 0, which closes any open run.
                                If i < col_associate.Count - 1 Then
                                    iAssociatedDeviceLoopEnd = 0
                                    Try
                                        Dim devpost As DeviceClass
                                        devpost = col_associate.GetByIndex(i + 1)
                                        iAssociatedDeviceLoopEnd = devpost.HSAssociatedDevices.ElementAt(0)
                                    Catch ex As Exception
                                    End Try
                                Else
                                    iAssociatedDeviceLoopEnd = 0
                                End If
                                ' Example: A and B share ref 5 and C has 7. A opens a run (first);
                                ' B sees next ref 7 and closes it (last, then blank); C sees 0 and
                                ' gets firstlast plus a blank. A device whose ref is 0 never opens
                                ' a run.
                                If iPriorAssociated <> 0 AndAlso iPriorAssociated = iAssociatedDeviceLoopEnd Then
                                    If iAssociatedDeviceLoopStart = 0 Then
                                        stb.Append(GetStatusRow(devprior, VD, "tablecellfirst"))
                                    Else
                                        stb.Append(GetStatusRow(devprior, VD, "tablecellinside"))
                                    End If
                                    iAssociatedDeviceLoopStart = iPriorAssociated
                                Else
                                    If iAssociatedDeviceLoopStart <> 0 Then
                                        stb.Append(GetStatusRow(devprior, VD, "tablecelllast"))
                                    Else
                                        stb.Append(GetStatusRow(devprior, VD, "tablecellfirstlast"))
                                    End If
                                    stb.Append(GetBlankStatusRow())
                                    iAssociatedDeviceLoopStart = 0
                                End If
                            Next
                        End If
                    End If
                End If

                stb.Append("</table>" & vbCrLf)
                Return stb.ToString
            Catch ex As Exception
                ' The exception message and stack trace are returned as the page content for the
                ' table area.
                Return "Exception generating device utility page main view table (" & Erl() & "): " & ex.Message & "->" & ex.StackTrace
            End Try
        End Function

        ''' <summary>
        ''' Adds to DeviceListSort each device from the user's hierarchy enumeration that is visible
        ''' and matches the selectors, keyed by the column named in VD.DeviceSort.Name. With
        ''' RootDevice Nothing every device is a candidate; otherwise only devices whose ref is in
        ''' RootDevice's associated list are. It also writes SortString, SortCode and SortTime onto
        ''' each accepted device.
        ''' </summary>
        Private Sub SortDevices(username As String, ByRef VD As clsSelector.clsViewSortStateData, ByRef RootDevice As DeviceClass, ByRef DeviceListSort As MySortedListWDupes)
            Dim DevEn As clsDeviceEnumeration = Nothing

            Dim dc As DeviceClass = Nothing

            Dim stbSortString As New Text.StringBuilder
            Dim sTemp As String = ""
            Dim stbTempSort As New Text.StringBuilder

            DevEn = DV_Request(DeviceList_Request.GetHeirarchy, username)

            Dim isChild As Boolean

            While Not DevEn.Finished
                dc = DevEn.GetNext
                ' With a root, membership in the root's associated list decides, and a Nothing
                ' entry fails that test and is dropped. Without a root, every entry goes on to the
                ' null check below.
                If Not IsNothing(RootDevice) Then
                    If dc IsNot Nothing AndAlso RootDevice.HSAssociatedDevices IsNot Nothing AndAlso RootDevice.HSAssociatedDevices.Contains(dc.HSRef) Then
                        isChild = True
                    Else
                        isChild = False
                    End If
                Else
                    isChild = True
                End If
                If isChild = True Then
                    If dc Is Nothing Then Continue While

                    'sort them based on user input
                    'possible locations: dc.Location -> Location, dc.Address -> Code, dc.misc_Device_Type_String , dc.last_change
                    If dc.HSLocation2 Is Nothing Then dc.HSLocation2 = ""
                    If dc.HSLocation Is Nothing Then dc.HSLocation = ""

                    ' Same NoShow and access rule as in GetStatusPage_MatchCount, so the count and
                    ' the rows agree on hidden devices.
                    If (dc.Misc And DeviceClass.MISC_FLAG.NoShow) And (gHideDevices Or Not CheckUserAccess(UserAccess_Admin_Rankings.DevicesPage)) Then Continue While

                    If Not gSelectors.MatchesSelectors(dc, username) Then
                        Continue While
                    End If

                    stbTempSort.Length = 0
                    stbSortString.Length = 0
                    ' The status key is the rendered status markup with HTML stripped, so status
                    ' sorts by the text the user sees rather than by tags.
                    GetStatusPage_Status(dc, stbSortString)
                    dc.SortString = StripHTML(stbSortString.ToString, False)

                    stbTempSort.Length = 0
                    stbSortString.Length = 0

                    dc.SortCode = dc.HSAddress
                    ' SortTime is fixed-width with the most significant field first, so string
                    ' comparison of keys follows time order. A last change shown as "unknown"
                    ' (trimmed, any case) uses Date.MinValue, so those devices compare earliest.
                    If TimeLastChange(dc).Trim.ToLower = "unknown" Then
                        dc.SortTime = Date.MinValue.ToString("yyyyMMddHHmmssff")
                    Else
                        dc.SortTime = dc.HSLast_Change.ToString("yyyyMMddHHmmssff")
                    End If

                    'make sure these are not nothing
                    If dc.HSName Is Nothing Then dc.HSName = ""
                    If dc.HSLocation Is Nothing Then dc.HSLocation = ""
                    If dc.HSLocation2 Is Nothing Then dc.HSLocation2 = ""

                    ' The sort name is matched case-insensitively. Location keys append the device
                    ' name, so devices in one location are ordered by name within it. An
                    ' unrecognised sort name gives every device the same two-space key, leaving
                    ' the order to DeviceListSort itself.
                    Select Case VD.DeviceSort.Name.ToLower
                        Case "status"
                            DeviceListSort.Add(dc.SortString, dc)
                        Case "location"
                            DeviceListSort.Add(dc.HSLocation & " " & dc.HSName, dc)
                        Case "location2"
                            DeviceListSort.Add(dc.HSLocation2 & " " & dc.HSName, dc)
                        Case "name"
                            DeviceListSort.Add(dc.HSName, dc)
                        Case "address"
                            DeviceListSort.Add(dc.HSAddress, dc)
                        Case "type"
                            DeviceListSort.Add(dc.HSDevice_Type_String, dc)
                        Case "lastchange"
                            DeviceListSort.Add(dc.SortTime, dc)
                        Case Else 'default
                            DeviceListSort.Add("  ", dc)
                    End Select
                End If
            End While
        End Sub
    End Class
End Namespace

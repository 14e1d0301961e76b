' Handles form posts from a device's status and graphics editing page: it decodes the posted query
' string, looks up the device by its ref, and then edits that device's value/status pairs and
' value/graphic pairs by adding, deleting or changing fields. Id-based requests (deletes,
' graphic-path edits, adds) are checked first, and the action-based Select runs after them, so
' both can act on one post. Most changes re-render the pairs block through divToUpdate, and the
' device is then saved through the database helper. The file-selection dialog posts back with
' action setvsgpath, which the Select handles. Any exception is caught and written to the monitor
' log.
#Region "Imports"
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports SyvoNia.AlvoTra

#End Region

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder

#Region "Status Graphics Subs"
#Region "Post Back Functions"


        ''' <summary>
        ''' Handles the post back notifications for the Status Graphics.
        ''' </summary>
        ''' <param name="state">The state of the Socket</param>
        ''' <param name="data">The form data that was posted</param>
        ''' <remarks></remarks>
        Private Sub postBackProcStatusGraphics(ByRef state As StateObject, ByVal data As String)
            ' Exceptions raised inside are caught below and logged instead of reaching the caller.
            ' These include an index past the end of GetAllPairs and posted text that will not
            ' convert to a number.
            Try

                Dim parts As Collections.Specialized.NameValueCollection
                parts = HttpUtility.ParseQueryString(data)
                ' Convert.ToInt32 on a missing key (a null string) gives 0, so a post without
                ' "index" edits the first pair.
                Dim refId As Integer = Convert.ToInt32(parts("ref"))
                Dim dv As Classes.DeviceClass = GetDeviceByRef(refId)
                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim eventId As String = parts("id")

                ' If no device matches the ref, nothing is edited and nothing is saved.
                If dv IsNot Nothing Then


                    'Graphics Pairs
                    If eventId IsNot Nothing Then

                        ' index is a position in the array returned by GetAllPairs, which is read
                        ' again on every access. The position the page posted must therefore still
                        ' point at the same pair.
                        If eventId.StartsWith("deletevsg_") Then

                            'delete clicked
                            If dv.VGPairs.GetAllPairs()(index).PairType = VSVGPairs.VSVGPairType.SingleValue Then
                                ' Each pair is cleared by the value that identifies it: Value for
                                ' a single-value pair, RangeStart for a range.
                                dv.VGPairs.ClearValue(dv.VGPairs.GetAllPairs()(index).Value)
                            Else
                                dv.VGPairs.ClearValue(dv.VGPairs.GetAllPairs()(index).RangeStart)
                            End If

                            ' The whole pairs block is re-rendered, so the deleted row disappears
                            ' and the remaining rows get fresh positions.
                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        End If

                        ' The file dialog opens pre-filled with the current graphic. Its hidden
                        ' fields action=setvsgpath, ref and index send the submit back to the
                        ' setvsgpath case below. The sizing fields are disabled here.
                        If eventId.StartsWith("editvsg_") Then
                            'path editing

                            Dim hsi As String = dv.VGPairs.GetAllPairs()(index).GetGraphic(dv.VGPairs.GetAllPairs()(index).Value)
                            Dim v As New clsPageBuilder.clsKeyValueCollection
                            v.Add("action", "setvsgpath")
                            v.Add("ref", refId.ToString)
                            v.Add("index", index.ToString)

                            BuildAndShowFileSelectionDialogStatusGraphics(hsi, "textinputdialog", "status", v, 32, 32, False)

                        End If

                        'Values pairs

                        If eventId.StartsWith("delvsp") Then
                            'delete requested
                            If dv.VSPairs.GetAllPairs()(index).PairType = VSVGPairs.VSVGPairType.SingleValue Then
                                ' Pairs at the same value can differ only in ControlStatus, so the
                                ' clear call matching this pair's setting is used to remove just
                                ' this pair.
                                Select Case dv.VSPairs.GetAllPairs()(index).ControlStatus
                                    Case HomeSeerAPI.ePairStatusControl.Both
                                        dv.VSPairs.ClearBothOnlyValue(dv.VSPairs.GetAllPairs()(index).Value)
                                    Case HomeSeerAPI.ePairStatusControl.Control
                                        dv.VSPairs.ClearControlOnlyValue(dv.VSPairs.GetAllPairs()(index).Value)
                                    Case HomeSeerAPI.ePairStatusControl.Status
                                        dv.VSPairs.ClearStatusOnlyValue(dv.VSPairs.GetAllPairs()(index).Value)
                                End Select

                            Else
                                ' A range pair takes the same three-way choice, keyed by
                                ' RangeStart.
                                Select Case dv.VSPairs.GetAllPairs()(index).ControlStatus
                                    Case HomeSeerAPI.ePairStatusControl.Both
                                        dv.VSPairs.ClearBothOnlyValue(dv.VSPairs.GetAllPairs()(index).RangeStart)
                                    Case HomeSeerAPI.ePairStatusControl.Control
                                        dv.VSPairs.ClearControlOnlyValue(dv.VSPairs.GetAllPairs()(index).RangeStart)
                                    Case HomeSeerAPI.ePairStatusControl.Status
                                        dv.VSPairs.ClearStatusOnlyValue(dv.VSPairs.GetAllPairs()(index).RangeStart)
                                End Select
                            End If

                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        End If

                        'add value single
                        If (parts("id") = "addvspsingle") Then
                            ' A new single pair starts at value 0, is marked Both and is rendered
                            ' as a button.
                            Dim vsp2 As HomeSeerAPI.VSVGPairs.VSPair = Nothing
                            Dim newVSP As New VSVGPairs.VSPair(ePairStatusControl.Both)
                            newVSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                            newVSP.Value = 0
                            newVSP.Status = "Change Me"
                            newVSP.Render = Enums.CAPIControlType.Button

                            Do
                                ' Value is bumped by 1 until no pair with the same value and
                                ' ControlStatus exists. For example, with Both pairs at 0 and 1
                                ' the new pair gets 2.
                                vsp2 = dv.VSPairs.GetPairByValue(newVSP.Value, newVSP.ControlStatus)
                                If vsp2 Is Nothing Then Exit Do
                                newVSP.Value += 1
                            Loop

                            Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, newVSP)
                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        End If

                        'add value range
                        If (parts("id") = "addvsprange") Then
                            ' A new range starts as 0 to 1. Both ends slide up together until the
                            ' start value is free, so the width stays 1.
                            Dim vsp2 As HomeSeerAPI.VSVGPairs.VSPair = Nothing
                            Dim newVSP As New VSVGPairs.VSPair(ePairStatusControl.Both)
                            newVSP.PairType = VSVGPairs.VSVGPairType.Range
                            newVSP.RangeStart = 0
                            newVSP.RangeEnd = 1
                            newVSP.Status = "Change Me"
                            newVSP.Render = Enums.CAPIControlType.ValuesRange
                            newVSP.RangeStatusPrefix = "Value"
                            newVSP.RangeStatusSuffix = ""

                            ' The stopwatch caps the free-slot search at 10 seconds.
                            Dim sw As System.Diagnostics.Stopwatch
                            sw = New Stopwatch
                            sw.Start()

                            Dim quit As Boolean

                            Do

                                vsp2 = dv.VSPairs.GetPairByValue(newVSP.RangeStart, newVSP.ControlStatus)
                                If vsp2 Is Nothing Then Exit Do
                                newVSP.RangeStart += 1
                                newVSP.RangeEnd += 1

                                ' When the cap is reached, a warning is logged and quit blocks the
                                ' add. The block is still re-rendered afterwards.
                                If sw.ElapsedMilliseconds > 10000 Then
                                    sw.Stop()
                                    WriteMon("Warning", "Unable to add new value range pair, no space.", "", 0, "HomeSeer", 0, True, 0, 0)
                                    quit = True
                                    Exit Do
                                End If

                            Loop

                            If quit = False Then
                                Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, newVSP)
                            End If

                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        End If

                        'adding new Graphics Pair (single value)
                        If (parts("id") = "addvsgsingle") Then
                            Dim vsp2 As HomeSeerAPI.VSVGPairs.VGPair = Nothing
                            ' For graphics pairs the value is written through Set_Value and read
                            ' back through Value. GetPairByValue takes only the value here, with
                            ' no control/status argument.
                            Dim newVSG As New VSVGPairs.VGPair
                            newVSG.pairType = VSVGPairs.VSVGPairType.SingleValue
                            newVSG.Set_Value = 0
                            newVSG.Graphic = "/images/HomeSeer/status/custom.gif"
                            Do
                                vsp2 = dv.VGPairs.GetPairByValue(newVSG.Value)
                                If vsp2 Is Nothing Then Exit Do
                                newVSG.Set_Value = newVSG.Value + 1
                            Loop

                            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, newVSG)
                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        End If

                        'Adding new VSG range.
                        If (parts("id") = "addvsgrange") Then
                            Dim vsp2 As HomeSeerAPI.VSVGPairs.VGPair = Nothing
                            Dim newVSG As New VSVGPairs.VGPair
                            newVSG.pairType = VSVGPairs.VSVGPairType.Range
                            newVSG.RangeStart = 0
                            newVSG.RangeEnd = 1
                            newVSG.Graphic = "/images/HomeSeer/status/custom.gif"

                            Do
                                vsp2 = dv.VGPairs.GetPairByValue(newVSG.RangeStart)
                                If vsp2 Is Nothing Then Exit Do

                                ' A range that ends above 500000 would take too many single steps
                                ' to pass. So the search stops and offers 0 to 100 instead, and a
                                ' False result from the add call at 201 becomes a warning popup.
                                If vsp2.pairType = VSVGPairs.VSVGPairType.Range And vsp2.RangeEnd > 500000 Then
                                    'there is already a range that starts at 0
                                    newVSG.RangeStart = 0
                                    newVSG.RangeEnd = 100
                                    Exit Do

                                End If
                                newVSG.RangeStart += 1
                                newVSG.RangeEnd += 1
                            Loop

                            If Not Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, newVSG) Then
                                pageCommands.Add("popwarningmessage", "Unable to add range, could not find a free range to add. Adjust current ranges first to create space.")
                            End If

                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                        End If


                    End If

                    ' These action cases run after the id checks. Most of them edit the pair at
                    ' index in place.
                    Select Case parts("action")
                        Case "SetControlStatus"

                            Dim nameID As String = parts("id")
                            Dim fieldToChange As String = ""
                            Dim valueToSet As String = ""

                            ' The first posted key that begins with "StatusControl" supplies the
                            ' new setting. Its value is trimmed before the comparisons below.
                            For i As Integer = 0 To parts.Count - 1
                                fieldToChange = parts.GetKey(i)
                                valueToSet = parts(fieldToChange).Trim

                                If fieldToChange.StartsWith("StatusControl") Then
                                    Exit For
                                End If
                            Next

                            Dim ps As VSVGPairs.VSPair = dv.VSPairs.GetAllPairs()(index)
                            Dim controlStatus As ePairStatusControl = -1

                            Dim allPairs As VSVGPairs.VSPair() = dv.VSPairs.GetAllPairs

                            If valueToSet = "Control" Then controlStatus = ePairStatusControl.Control
                            If valueToSet = "Status" Then controlStatus = ePairStatusControl.Status
                            If valueToSet = "Both" Then controlStatus = ePairStatusControl.Both

                            ' Any value other than Control, Status or Both leaves -1, so the
                            ' Select exits without changing or re-rendering anything. The device
                            ' is still saved at 383.
                            If controlStatus = -1 Then Exit Select

                            ' Another pair at the same value is a clash if it already has the
                            ' requested setting, or if Both is requested. For example, a Status
                            ' pair at 5 cannot become Control while a Control pair sits at 5, and
                            ' it cannot become Both while any other pair sits at 5.
                            For Each vsp2 As VSVGPairs.VSPair In allPairs

                                If vsp2.Value = ps.Value Then
                                    If vsp2.Value = ps.Value And vsp2.ControlStatus = ps.ControlStatus Then
                                        'skip this.
                                    Else
                                        If vsp2.ControlStatus = controlStatus Or controlStatus = ePairStatusControl.Both Then
                                            'we cannot have two pairs with the same status value
                                            pageCommands.Add("popwarningmessage", "Cannot have two equal values with the same status/control setting. Please delete or modify an existing value.")
                                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                                            Exit Select
                                        End If
                                    End If
                                End If
                            Next

                            dv.VSPairs.ChangePairStatusControl(dv.VSPairs.GetAllPairs()(index), controlStatus)
                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        Case "setvsgpath"

                            ' The path comes from the dialog's text box. Only the preview cell for
                            ' this row, keyed "image" plus the index, is refreshed.
                            dv.VGPairs.GetAllPairs()(index).Graphic = parts("path")
                            divToUpdate.Add("image" & parts("index"), HTML_Graphic(dv.VGPairs.GetAllPairs()(index).GetGraphic(dv.VGPairs.GetAllPairs()(index).Value), 0, 0))

                        Case "setsinglevalue"

                            Dim ps As VSVGPairs.VSPair = dv.VSPairs.GetAllPairs()(index)
                            Dim allPairs As VSVGPairs.VSPair() = dv.VSPairs.GetAllPairs
                            ' The new value is checked against every pair before it is applied.
                            ' Here a clash exists if the two pairs share a setting or either of
                            ' them is Both. For example, moving a Status pair to 7 is allowed when
                            ' only a Control pair is at 7, but refused if a Status or Both pair is
                            ' there.
                            Dim newValue As Double = Convert.ToDouble(getValue("setsinglevalue", parts))

                            For Each vsp2 As VSVGPairs.VSPair In allPairs

                                If vsp2.Value = newValue Then
                                    'found something at this value.
                                    If vsp2.Value = ps.Value And vsp2.ControlStatus = ps.ControlStatus Then
                                        'editing the same pair.  This is okay.
                                    Else
                                        'might be an error, or we might allow this.
                                        If vsp2.ControlStatus = ps.ControlStatus Or vsp2.ControlStatus = ePairStatusControl.Both Or ps.ControlStatus = ePairStatusControl.Both Then
                                            'cannot allow adding a value of the same value for the same status/control type
                                            pageCommands.Add("popwarningmessage", "Value already exists. Please delete the current value first or choose a different value.")
                                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))
                                            Exit Select
                                        End If

                                    End If
                                End If
                            Next

                            ' The pair is removed under its old value, changed, and then stored
                            ' again with SetValue under the new value.
                            dv.VSPairs.ClearValue(ps.Value)
                            ps.Value = newValue
                            dv.VSPairs.SetValue(ps)
                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        Case "setstring"

                            dv.VSPairs.GetAllPairs()(index).Status = getValue("setstring", parts)
                            ' A setstring post also updates ControlUse from the same form data.
                            dv.VSPairs.GetAllPairs()(index).ControlUse = CInt(getValue("controluse", parts))

                        Case "SetControlUse"

                            dv.VSPairs.GetAllPairs()(index).ControlUse = CInt(getValue("controluse", parts))

                        Case "setrangestart"

                            ' Changing RangeStart goes through the same clear-then-SetValue step,
                            ' because RangeStart identifies a range pair. RangeEnd (setrangeend)
                            ' is only set in place.
                            Dim ps = dv.VSPairs.GetAllPairs()(index)
                            dv.VSPairs.ClearValue(ps.RangeStart)
                            ps.RangeStart = Convert.ToDouble(getValue("setrangestart", parts))
                            dv.VSPairs.SetValue(ps)

                        Case "setrangeend"

                            dv.VSPairs.GetAllPairs()(index).RangeEnd = CDbl(getValue("setrangeend", parts))

                        Case "RangeStatusPrefix"

                            dv.VSPairs.GetAllPairs()(index).RangeStatusPrefix = getValue("RangeStatusPrefix", parts)

                        Case "RangeStatusSufix"

                            dv.VSPairs.GetAllPairs()(index).RangeStatusSuffix = getValue("RangeStatusSufix", parts)

                        Case "RangeStatusDecimals"

                            dv.VSPairs.GetAllPairs()(index).RangeStatusDecimals = Convert.ToInt32(getValue("RangeStatusDecimals", parts))

                        Case "IncludeValues"

                            ' A checkbox counts as True only when its posted value is "checked".
                            ' Any other value, including the "" returned for a missing key, gives
                            ' False.
                            dv.VSPairs.GetAllPairs()(index).IncludeValues = Convert.ToBoolean(IIf(getValue("IncludeValues", parts) = "checked", True, False))

                        Case "ValueOffset"

                            dv.VSPairs.GetAllPairs()(index).ValueOffset = Convert.ToDouble(getValue("ValueOffset", parts))

                        Case "HasAdditionalData"

                            dv.VSPairs.GetAllPairs()(index).HasAdditionalData = Convert.ToBoolean(IIf(getValue("HasAdditionalData", parts) = "checked", True, False))

                        Case "HasScale"

                            dv.VSPairs.GetAllPairs()(index).HasScale = Convert.ToBoolean(IIf(getValue("HasScale", parts) = "checked", True, False))

                        Case "ControlType"

                            ' Render is changed only for pairs used as controls (Control or Both).
                            ' For status-only pairs the post is ignored.
                            If dv.VSPairs.GetAllPairs()(index).ControlStatus = ePairStatusControl.Both Or dv.VSPairs.GetAllPairs()(index).ControlStatus = ePairStatusControl.Control Then
                                dv.VSPairs.GetAllPairs()(index).Render = CInt(getValue("controltype", parts))
                            End If

                        Case "setrow"

                            ' The row, column and column-span cases each set one Render_Location
                            ' field from an integer in the post.
                            dv.VSPairs.GetAllPairs()(index).Render_Location.Row = CInt(getValue("setrow", parts))

                        Case "setcol"

                            dv.VSPairs.GetAllPairs()(index).Render_Location.Column = CInt(getValue("setcol", parts))

                        Case "setcolspan"

                            dv.VSPairs.GetAllPairs()(index).Render_Location.ColumnSpan = CInt(getValue("setcolspan", parts))

                            'Graphics

                        Case "setsinglevaluevg"

                            ' A graphics pair's single value is re-keyed the same way as a value
                            ' pair's: clear the old value, Set_Value, then SetValue. This path has
                            ' no conflict check.
                            Dim ps = dv.VGPairs.GetAllPairs()(index)
                            dv.VGPairs.ClearValue(ps.Value)
                            ps.Set_Value = Convert.ToDouble(getValue("setsinglevaluevg", parts))
                            dv.VGPairs.SetValue(ps)
                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        Case "setrangestartvg"

                            Dim ps = dv.VGPairs.GetAllPairs()(index)
                            dv.VGPairs.ClearValue(ps.RangeStart)
                            ps.RangeStart = Convert.ToDouble(getValue("setrangestartvg", parts))
                            dv.VGPairs.SetValue(ps)
                            divToUpdate.Add("StatusGraphicsID", StatusGraphicsContent(dv))

                        Case "setrangeendvg"

                            'set the RangeEnd property only
                            dv.VGPairs.GetAllPairs()(index).RangeEnd = CDbl(getValue("setrangeendvg", parts))

                    End Select

                    ' The device is saved after every post whose device was found. That includes
                    ' posts that changed nothing or only showed a conflict warning.
                    AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.dbSaveOrUpdate, dv, dv.HSRef)

                End If


            Catch ex As Exception
                ' The log entry carries the exception message, which includes failed conversions
                ' and out-of-range pair positions.
                WriteMon("Error", "Editing status/value/graphics pairs: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub


        ''' <summary>
        ''' Used to get the value from a name value collection given a key that is an id with index on the end.
        ''' </summary>
        ''' <param name="id">Id part of the key</param>
        ''' <param name="parts">the name value collection holding the keys and values</param>
        ''' <returns>The value of the key</returns>
        ''' <remarks></remarks>
        Private Function getValue(ByVal id As String, ByRef parts As Collections.Specialized.NameValueCollection) As String
            ' getValue returns the first key, in collection order, that begins with id. For
            ' example, "setstring" finds "setstring4". If no key matches it returns "", and
            ' callers that convert "" to a number then throw into the caller's Catch.
            Dim index As Integer = Convert.ToInt32(parts("index"))
            For Each key As String In parts.AllKeys
                If key.StartsWith(id) Then 'key : id & index
                    Return parts(key)
                End If
            Next
            Return ""
        End Function

#End Region

#Region "HTML Functions"

#End Region

#Region "File System"
        ''' <summary>
        ''' The dialog HTML is not returned; the function always returns "". The HTML is placed in
        ''' divToUpdate under dialogDIV, and an opendialog command shows it. The script roots the
        ''' jQuery file tree at html/images/, and when a file is picked it strips the leading
        ''' "html/" and writes the result into the path box and the preview image.
        ''' </summary>
        Private Function BuildAndShowFileSelectionDialogStatusGraphics(ByVal path As String, ByVal dialogDIV As String, ByVal page As String, ByVal values As clsPageBuilder.clsKeyValueCollection, ByVal size_width As String, ByVal size_height As String, ByVal enablesizing As Boolean) As String
            Dim stb As New StringBuilder
            stb.Append("<script>" & vbCrLf)
            stb.Append("$(function() {" & vbCrLf)
            stb.Append("$('#files').fileTree({ root: 'html/images/',script: 'status'  }, function(file) {" & vbCrLf)
            stb.Append(" file=file.replace('html/','');" & vbCrLf)
            stb.Append(" $('#_filepath').val(file);" & vbCrLf)
            stb.Append(" $('#image').attr('src', file);" & vbCrLf)
            stb.Append(" });" & vbCrLf)
            stb.Append("});" & vbCrLf)
            stb.Append("</script>" & vbCrLf)

            stb.Append(FormStart("fileselectiondialog", "controlform", "post", ""))

            ' An empty path becomes "/", so the preview check below always runs.
            If path = "" Then path = "/" 'sets the path to the default folder.

            Dim val As clsPageBuilder.clsKeyValue = Nothing
            If Not values Is Nothing Then
                For Each val In values.col
                    ' The caller's key/value pairs become HTML-encoded hidden inputs that are
                    ' submitted along with the chosen path.
                    stb.Append("<input  name='" & HttpUtility.HtmlAttributeEncode(val.Key) & "' value='" & HttpUtility.HtmlAttributeEncode(val.Value) & "' type='hidden'>")
                Next
            End If

            stb.Append("Current status image:<br>" & vbCrLf)

            'textbox for showing file chosen
            stb.Append("<input id='_filepath' name='path' value='" & HttpUtility.HtmlAttributeEncode(path) & "'>")

            If enablesizing Then
                'show image sizing options
                stb.Append("<br>Image Width:<br>")
                stb.Append("<input id='_sizewidth' name='sizewidth' value='" & HttpUtility.HtmlAttributeEncode(size_width) & "'>")
                stb.Append("<br>Image Height:<br>")
                stb.Append("<input id='_sizeheight' name='sizeheight' value='" & HttpUtility.HtmlAttributeEncode(size_height) & "'>")
            End If

            stb.Append("<br><br>")

            If path <> "" Then
                'checks that the file exists in the folders. If it doesnt, then the unknown status icon is used instead.
                If System.IO.File.Exists(FixPath(gExePath & "\html\" & path)) = False Then
                    path = "images\HomeSeer\status\unknown.gif"
                End If
                'Shows a preview of the currently selected image at 64x64.
                stb.Append("<img id='image' class='filetree-image' height='64' width='64' src=" & """" & HttpUtility.HtmlAttributeEncode(path) & """" & "/>")
            End If

            stb.Append("<br><br>")
            stb.Append(DivStart("files", "class='filetreeview'"))

            stb.Append(DivEnd())
            ' The form is wrapped in a jQuery dialog titled "Select Status Graphic Image" with a
            ' Submit button, and it posts the form fields back to this page.
            stb.Append(clsJQuery.AddDialog(dialogDIV, "", 0, True, PAGE_NAME, "", "Select Status Graphic Image", "Submit", -1, -1, False, False, False))
            stb.Append(FormEnd())
            Me.divToUpdate.Add(dialogDIV, stb.ToString)
            ' The dialog is opened by a page command after its HTML has been queued under the same
            ' div id.
            Me.pageCommands.Add("opendialog", dialogDIV)
            Return ""
        End Function

#End Region

#End Region


    End Class
End Namespace

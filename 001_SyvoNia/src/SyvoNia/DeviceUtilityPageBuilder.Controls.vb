' Builds the HTML fragments for a device's entry on a status screen: a form for one CAPI control,
' the device's status box, and a client-side script that refreshes that entry later. Every control
' form posts hidden fields for the device reference, the action "devicecontrol" and the control's
' CCIndex, so a single handler can tell which device and control were used. The caller's cref
' counter is passed by reference and names each form and widget. The status box and image sizing
' read shared globals for the web root (gExePath) and status image limits. The update script
' relies on page elements whose ids embed the device reference.
Imports System.Text
Imports System.IO
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.Enums
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits clsPageBuilder

#Region "Screen Status Page Builder"

    ''' <summary>
    ''' Returns the markup for one control, chosen by CC.ControlType, wrapped in its own form. Any
    ''' exception inside the Select is written to the monitor log and an empty string is returned,
    ''' as it is for any control type not handled here. CCValues supplies the sibling controls for
    ''' the list-style types (Values, Radio_Option, Single_Text_from_List).
    ''' </summary>
    Public Shared Function BuildCAPIControlForScreen(ByRef CC As CAPIControl, ByRef dv As DeviceClass, ByRef cref As Integer, strPageName As String, ByRef CCValues As List(Of CAPIControl), ByVal inline As Boolean) As String
        Dim st_Control As New System.Text.StringBuilder
        Dim CCIndex As String = ""
        Dim formStyle As String = ""
        ' Inline controls sit side by side as inline-block forms; otherwise each form is centred
        ' on its own line.
        If inline Then
            formStyle = "display: inline-block;"
        Else
            formStyle = "text-align:center;"
        End If

        Try

            Select Case CC.ControlType
                Case CAPIControlType.Color_Picker
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    st_Control.Append("<input name='CAPIControl' value='" & CC.CCIndex.ToString & "' type='hidden'>")
                    ' The device value is read as a packed colour integer and shown as six
                    ' uppercase hex digits. For example, 16711680 becomes "FF0000", and 255 is
                    ' zero-padded to "0000FF".
                    Dim clr As Integer = Convert.ToInt32(dv.HSdevValue)
                    Dim clrPicker As New clsJQuery.jqColorPicker("colorpicker_" & dv.HSRef.ToString, strPageName, 8, clr.ToString("X6"))
                    ' With submitForm set, picking a colour posts the enclosing form without a
                    ' separate submit button.
                    clrPicker.submitForm = True
                    st_Control.Append(clrPicker.Build)
                    st_Control.Append(clsPageBuilder.FormEnd())
                    Return st_Control.ToString
                Case CAPIControlType.TextBox_Number, CAPIControlType.TextBox_String
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    CCIndex = CC.CCIndex.ToString
                    st_Control.Append("<input name='CAPIControl' value='" & CCIndex & "' type='hidden'>")

                    Dim tb As clsJQuery.jqTextBox

                    ' Number boxes show the device value formatted by SetDecPlacesForDouble for
                    ' this device, while string boxes show the device string. Both share the id
                    ' "textbox_" plus the device reference.
                    If CC.ControlType = CAPIControlType.TextBox_Number Then
                        tb = New clsJQuery.jqTextBox("textbox_" & dv.HSRef.ToString, "text", Global_Utils.SetDecPlacesForDouble(dv.HSRef, dv.HSdevValue).ToString, strPageName, 20, True)
                    Else
                        tb = New clsJQuery.jqTextBox("textbox_" & dv.HSRef.ToString, "text", dv.HSdevString, strPageName, 20, True)
                    End If

                    tb.label = CC.Label
                    tb.editable = True

                    st_Control.Append(tb.Build)
                    ' cref is advanced so the submit button gets a different id from the form
                    ' built with the old value. Because cref is ByRef, the caller sees the bump
                    ' and moves on from the new number.
                    cref += 1

                    Dim jq_Submit As New clsJQuery.jqButton(cref.ToString, "Submit", strPageName, True)
                    st_Control.Append(jq_Submit.Build)
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString

                Case CAPIControlType.Button, CAPIControlType.Button_Script
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    CCIndex = CC.CCIndex.ToString
                    st_Control.Append("<input name='CAPIControl' value='" & CCIndex & "' type='hidden'>")

                    Dim xCaption As String = ""
                    ' A button whose value matches the device's current value is wrapped in a
                    ' "button_selected" span to mark it as active. Script buttons are never marked
                    ' this way, since their value does not reflect a device state.
                    If dv.HSdevValue = CC.ControlValue AndAlso CC.ControlType <> CAPIControlType.Button_Script Then
                        xCaption = "<span class='button_selected'>" & CC.Label & "</span>"
                    Else
                        xCaption = CC.Label
                    End If

                    Dim jqCommand As New clsJQuery.jqButton(cref.ToString, xCaption, strPageName, True)

                    ' Three sizing paths follow: a custom image file, the image from the status
                    ' graphic pair for the control value, or no image. Each path falls back to a
                    ' fixed width of 100 for short labels in block layout when no image size is
                    ' found.
                    If CC.ControlButtonType = CAPIControlButtonImage.Use_Custom Then
                        ' A missing custom path is turned into an empty string so the Trim calls
                        ' below cannot fail on Nothing.
                        If CC.ControlButtonCustom Is Nothing Then CC.ControlButtonCustom = ""
                        If Not String.IsNullOrEmpty(CC.ControlButtonCustom.Trim) Then
                            jqCommand.imagePathNormal = CC.ControlButtonCustom
                            jqCommand.imagePathPressed = CC.ControlButtonCustom

                            'set the width and height
                            Dim xPath As String = gExePath & "\HTML"

                            ' The web path is mapped to a file under the HTML folder of gExePath.
                            ' The leading-slash check keeps a second separator from being
                            ' inserted, so "/images/a.png" and "images/a.png" map to the same file
                            ' before FixPath runs.
                            If CC.ControlButtonCustom.Trim.StartsWith("/") Or CC.ControlButtonCustom.Trim.StartsWith("\") Then
                                xPath = xPath & CC.ControlButtonCustom.Trim
                            Else
                                xPath = xPath & "/" & CC.ControlButtonCustom.Trim
                            End If
                            xPath = FixPath(xPath)

                            ' The button only takes the image's real width and height when the
                            ' file exists and reports a positive width. Otherwise the button keeps
                            ' its default size while still showing the image path.
                            If File.Exists(xPath) Then
                                Dim ss As New Global_Utils.ImageDimensions
                                ss = Global_Utils.GetGraphicDimensions(xPath)
                                If ss.Width > 0 Then
                                    jqCommand.width = ss.Width
                                    jqCommand.height = ss.Height
                                End If
                            End If
                        Else
                            ' Labels under six characters are stretched to 100 wide in block
                            ' layout, so short captions such as "On" and "Off" get equal-width
                            ' buttons. Inline buttons keep their natural width.
                            If Not inline And CC.Label.Length < 6 Then jqCommand.width = 100
                        End If
                    ElseIf CC.ControlButtonType = CAPIControlButtonImage.Use_Status_Value Then

                        Dim vgp As VSVGPairs.VGPair = Nothing

                        If dv Is Nothing Then
                            Try
                                dv = GetDeviceByRef(CC.Ref)
                            Catch ex As Exception
                                dv = Nothing
                            End Try
                        End If
                        If dv Is Nothing Then
                            If Not inline And CC.Label.Length < 6 Then jqCommand.width = 100
                        Else
                            Dim xImageFile As String = ""
                            ' The graphic is looked up by the control's own value, not the
                            ' device's current value, so each button shows the image for the state
                            ' it sets.
                            xImageFile = dv.VGPairs.GetGraphic(CC.ControlValue)

                            If xImageFile Is Nothing OrElse String.IsNullOrEmpty(xImageFile.Trim) Then
                                If Not inline And CC.Label.Length < 6 Then jqCommand.width = 100
                            Else
                                jqCommand.imagePathNormal = xImageFile
                                jqCommand.imagePathPressed = xImageFile

                                'set the width and height
                                Dim xPath As String = gExePath & "\HTML"

                                ' The same path mapping as for custom images is applied, this time
                                ' to the graphic file from the pairs.
                                If xImageFile.Trim.StartsWith("/") Or xImageFile.Trim.StartsWith("\") Then
                                    xPath = xPath & xImageFile.Trim
                                Else
                                    xPath = xPath & "/" & xImageFile.Trim
                                End If
                                xPath = FixPath(xPath)

                                If File.Exists(xPath) Then
                                    Dim ss As New Global_Utils.ImageDimensions
                                    ss = Global_Utils.GetGraphicDimensions(xPath)
                                    If ss.Width > 0 Then
                                        jqCommand.width = ss.Width
                                        jqCommand.height = ss.Height
                                    End If
                                End If
                            End If
                        End If
                    Else
                        If Not inline And CC.Label.Length < 6 Then jqCommand.width = 100
                    End If

                    st_Control.Append(jqCommand.Build)
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString
                Case CAPIControlType.ValuesRange
                    ' The builder is cleared before use, so this case starts from an empty string
                    ' regardless of earlier appends.
                    st_Control.Length = 0
                    Dim jqd As New clsJQuery.jqDropList("droplist_" & cref.ToString, strPageName, True)
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString(), "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    CCIndex = CC.CCIndex.ToString
                    st_Control.Append("<input name='CAPIControl' value='" & CCIndex & "' type='hidden'>")

                    If CC.Range IsNot Nothing Then
                        Dim rangeStart As Double = CC.Range.RangeStart
                        ' The range is expanded into the discrete values offered in the drop list,
                        ' using the range start, end and status divisor. With no Range the form is
                        ' emitted holding an empty list.
                        Dim rangeStringList As Double() = DropListRangeCalculator(CC.Range.RangeStart, CC.Range.RangeEnd, CC.Range.RangeStatusDivisor)

                        Dim jqSelected As Boolean
                        For i = 0 To rangeStringList.Length - 1
                            ' An item is preselected only when it exactly equals the device value
                            ' as a Double. A device value falling between two steps leaves nothing
                            ' selected.
                            If dv.HSdevValue = rangeStringList(i) Then
                                jqSelected = True
                            Else
                                jqSelected = False
                            End If

                            ' Each entry's caption is the control text the value/status pairs give
                            ' for that number, with the device's scale text and additional display
                            ' data, and its value is the number itself.
                            jqd.AddItem(dv.VSPairs.GetStringControl(rangeStringList(i), dv.HSScaleText, dv.HSAdditionalDisplayData),
                                        rangeStringList(i),
                                        jqSelected)
                        Next
                    End If

                    st_Control.Append(jqd.Build)
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString
                Case CAPIControlType.ValuesRangeSlider
                    st_Control.Append(web_ui_util.AddNBSP(3))
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString, "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    CCIndex = CC.CCIndex.ToString
                    st_Control.Append("<input name='CAPIControl' value='" & CCIndex & "' type='hidden'>")

                    ' The slider starts at the device value. When a control pair covers the range
                    ' start, the value is mapped back through that pair from status scale to
                    ' control scale, so the handle position matches the numbers the slider sends.
                    Dim sliderCurValue As Double = dv.HSdevValue

                    If CC.Range IsNot Nothing Then
                        Dim vsp As VSVGPairs.VSPair = Nothing
                        vsp = dv.VSPairs.GetPairByValue(CC.Range.RangeStart, ePairStatusControl.Control)
                        If vsp IsNot Nothing Then
                            sliderCurValue = vsp.ReverseRangeStatusToControl(sliderCurValue)
                        End If
                    End If

                    ' The slider spans RangeStart to RangeEnd. The current value is rounded to an
                    ' integer with Convert.ToInt32, which rounds halves to even, so 42.5 gives 42
                    ' and 43.5 gives 44.
                    Dim jqSlider1 As New clsJQuery.jqSlider("slider_" & cref.ToString, CC.Range.RangeStart, CC.Range.RangeEnd, Convert.ToInt32(sliderCurValue), clsJQuery.jqSlider.jqSliderOrientation.horizontal, 95, strPageName, True)
                    st_Control.Append(jqSlider1.build)

                    ' Inline sliders get trailing spaces to match the three leading ones added
                    ' before the form.
                    If inline Then
                        st_Control.Append(web_ui_util.AddNBSP(3))
                    End If
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString

                Case CAPIControlType.Values
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString(), "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    st_Control.Append("<input name='CAPIControl' value='" & CC.CCIndex.ToString & "' type='hidden'>")
                    Dim jqb As New clsJQuery.jqDropList("droplist_" & dv.HSRef.ToString, strPageName, True)
                    ' One drop list is built from every sibling control. Each item has the
                    ' control's label as text and its value as a string, and is marked selected
                    ' when the value equals the device value. A control that throws is logged and
                    ' skipped, so the others are still listed.
                    For Each CC In CCValues
                        Try
                            jqb.AddItem(CC.Label, CC.ControlValue.ToString, IIf(CC.ControlValue = dv.HSdevValue, True, False))
                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next
                    st_Control.Append(jqb.Build)
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString
                Case CAPIControlType.Radio_Option
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString(), "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    CCIndex = CC.CCIndex.ToString
                    st_Control.Append("<input name='CAPIControl' value='" & CCIndex & "' type='hidden'>")
                    ' The radio group takes its id from the device reference. Each option uses the
                    ' control value both as its key and as its value.
                    Dim jqr As New clsJQuery.jqRadioButton("capi_action_radio_" & dv.HSRef.ToString, strPageName, True)
                    For Each CC In CCValues
                        Try

                            jqr.values.Add(CC.ControlValue.ToString, CC.ControlValue)
                            ' The checked option is stored as the value's string form. If several
                            ' controls share the device value, the last one in CCValues wins.
                            If dv.HSdevValue = CC.ControlValue Then
                                jqr.checked = CC.ControlValue.ToString
                            End If
                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next
                    st_Control.Append(jqr.Build)
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString
                Case CAPIControlType.List_Text_from_List
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString(), "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    CCIndex = CC.CCIndex.ToString
                    st_Control.Append("<input name='CAPIControl' value='" & CCIndex & "' type='hidden'>")

                    Dim jqr As New clsJQuery.jqMultiSelect("multiselect_" & dv.HSRef.ToString, strPageName, True)

                    ' The multi-select lists each caption from the control's string list. A
                    ' caption is selected when it appears in the device's selected strings, and
                    ' duplicates there make no difference. If that list is absent, or comparing
                    ' against it throws, the caption is added unselected.
                    For Each xCaption As String In CC.ControlStringList
                        Try
                            If dv.HSStringSelected IsNot Nothing Then
                                Try
                                    Dim blSelected As Boolean = False
                                    For Each s As String In dv.HSStringSelected
                                        If s = xCaption Then
                                            blSelected = True
                                        End If
                                    Next
                                    jqr.AddItem(xCaption, xCaption, blSelected)
                                Catch ex As Exception
                                    jqr.AddItem(xCaption, xCaption, 0)
                                End Try
                            Else
                                jqr.AddItem(xCaption, xCaption, 0)
                            End If
                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next

                    st_Control.Append(jqr.Build)
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString
                Case CAPIControlType.Single_Text_from_List
                    st_Control.Append(clsPageBuilder.FormStart("devicecontrol_" & cref.ToString(), "controlform", "post", formStyle))
                    st_Control.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
                    st_Control.Append("<input name='action' value='devicecontrol' type='hidden'>")
                    CCIndex = CC.CCIndex.ToString
                    st_Control.Append("<input name='CAPIControl' value='" & CCIndex & "' type='hidden'>")
                    ' Works like the Values drop list, except that the control value is passed to
                    ' AddItem as is rather than converted to a string first.
                    Dim jqd As New clsJQuery.jqDropList("droplist_" & dv.HSRef.ToString, strPageName, True)
                    For Each CC In CCValues
                        Try
                            jqd.AddItem(CC.Label, CC.ControlValue, IIf(CC.ControlValue = dv.HSdevValue, True, False))
                        Catch ex As Exception
                            fDEBUG_SERVER("Exception serializing CAPIControl object for " & CC.ControlType.ToString & ". Ex=" & ex.Message)
                        End Try
                    Next
                    st_Control.Append(jqd.Build)
                    st_Control.Append(clsPageBuilder.FormEnd)
                    Return st_Control.ToString
            End Select

        Catch ex As Exception
            WriteMon("Error", "Building CAPI control for screen: " & ex.Message)
        End Try

        ' Reached for control types with no case above and after a logged exception.
        Return ""

    End Function

    ''' <summary>
    ''' Appends the device's status box to st_Status, using the status computed by CAPIGetStatus for
    ''' the device. It does nothing when the device or its status is Nothing. The box's div carries
    ''' the status class name alongside "device_status_box".
    ''' </summary>
    Friend Sub GetStatusPage_Status(ByRef dv As DeviceClass, ByRef st_Status As System.Text.StringBuilder)
        If dv Is Nothing Then Exit Sub

        Dim cst As CAPIStatus = CAPICode.CAPIGetStatus(dv)

        If cst Is Nothing Then Exit Sub

        st_Status.Append("<div class='device_status_box " & cst.ClassName & "'>")

        ' Status HTML that already contains an "img" tag is emitted by itself, and both the
        ' attention tooltip and the separate image table are skipped. The match ignores case, so
        ' "<IMG" counts too.
        If Not StringIsNullOrEmpty(cst.StatusHTML) AndAlso cst.StatusHTML.ToLower.Contains("img") Then
            st_Status.Append(cst.StatusHTML)
        Else
            ' A non-empty attention text is shown as a caution-icon tooltip ahead of the status.
            If dv.HSAttention <> "" Then
                Dim cjt As New clsJQuery.jqToolTip(dv.HSAttention)
                cjt.image = "images/HomeSeer/ui/Caution-yellow.png"
                st_Status.Append(cjt.build)
            End If
            ' Without an image file, the status HTML is preferred and the plain status text is
            ' used only when there is no HTML.
            If StringIsNullOrEmpty(cst.ImageFile) Then
                If Not StringIsNullOrEmpty(cst.StatusHTML) Then
                    st_Status.Append(cst.StatusHTML)
                Else
                    st_Status.Append(cst.Status)
                End If
            Else
                ' img_size starts with the global status image size attribute string and is
                ' replaced only when the file's real dimensions can be read.
                Dim img_size As String = gStatusImageSize
                Dim xPath As String = gExePath & "/HTML"
                If cst.ImageFile.Trim.StartsWith("/") Or cst.ImageFile.Trim.StartsWith("\") Then
                    xPath = xPath & cst.ImageFile
                Else
                    xPath = xPath & "/" & cst.ImageFile.Trim
                End If
                xPath = FixPath(xPath)

                If File.Exists(xPath) Then
                    Dim ss As Global_Utils.ImageDimensions = Global_Utils.GetGraphicDimensions(xPath)
                    If ss.Height > 0 And ss.Width > 0 Then
                        ' If either global size limit is zero, the image keeps its real size.
                        ' Otherwise it is scaled down, keeping its aspect ratio, first to fit the
                        ' height limit and then the width limit. For example, a 200x100 image with
                        ' limits of 80 wide and 50 high becomes 100x50 after the height pass
                        ' (ratio 2), then 80x40 after the width pass (ratio 1.25).
                        If gStatusImageSizeHeight = 0 Or gStatusImageSizeWidth = 0 Then
                            img_size = " width=""" & ss.Width.ToString & """ height=""" & ss.Height.ToString & """"
                        Else
                            Dim imHeight As Integer = ss.Height
                            Dim imWidth As Integer = ss.Width
                            Dim ratio As Double
                            If imHeight > gStatusImageSizeHeight Then
                                ratio = imHeight / gStatusImageSizeHeight
                                imHeight = gStatusImageSizeHeight
                                imWidth = Convert.ToInt32(imWidth / ratio)
                            End If
                            If imWidth > gStatusImageSizeWidth Then
                                ratio = imWidth / gStatusImageSizeWidth
                                imWidth = gStatusImageSizeWidth
                                imHeight = Convert.ToInt32(imHeight / ratio)
                            End If
                            img_size = " width=""" & imWidth.ToString & """ height=""" & imHeight.ToString & """"
                        End If
                    End If
                End If

                ' The image and the status text sit in a two-cell table, and the text cell is
                ' padded 5px from the image.
                st_Status.Append(web_ui_util.HTML_StartTable(, , , , "device_status_image_table"))
                st_Status.Append(web_ui_util.HTML_StartRow)
                st_Status.Append(web_ui_util.HTML_StartCell("device_status_image", 1, HTML_Align.left, False, , "", HTML_VertAlign.top))
                ' The src is the image path as given, not the mapped file path, so the browser
                ' resolves it against the web root.
                st_Status.Append("<img align=""absmiddle"" src=""" & cst.ImageFile & """ " & img_size & ">")
                st_Status.Append("</td>")
                st_Status.Append(web_ui_util.HTML_StartCell("device_status_image", 1, HTML_Align.left, False, , "padding-left:5px", HTML_VertAlign.top))
                If Not StringIsNullOrEmpty(cst.StatusHTML) Then
                    If Not cst.StatusHTML.ToLower.Contains("img") Then
                        st_Status.Append(cst.StatusHTML)
                    End If
                Else
                    st_Status.Append(cst.Status)
                End If
                st_Status.Append("</td>")
                st_Status.Append("</tr>" & vbNewLine)
                st_Status.Append("</table>" & vbNewLine)
            End If
        End If
        st_Status.Append("</div>")
    End Sub

    ''' <summary>
    ''' Returns a script block that defines a JavaScript function named "updatedev" plus the device
    ''' reference. The function takes new status, time and control HTML and a class name, and writes
    ''' them into the page elements dv_Status, dv_Time and dv_Control plus the reference, and into
    ''' the class of dv plus the reference, under window.top. Those elements must exist on the top
    ''' window for the function to work.
    ''' </summary>
    Friend Function GetStatusPage_UpdateScript(ByRef dv As DeviceClass) As String
        Dim sResult As New System.Text.StringBuilder

        On Error Resume Next

        sResult.Append("<Script Language=""JavaScript"">" & vbNewLine)
        sResult.Append("function updatedev" & dv.HSRef.ToString & "( NewST, NewTI, NewCT, NewCL ) {" & vbNewLine)
        ' The status, time and control arguments arrive escaped and are unescaped before use. The
        ' class name is used as passed.
        sResult.Append("        uNewST = unescape(NewST);" & vbNewLine)
        sResult.Append("        uNewTI = unescape(NewTI);" & vbNewLine)
        sResult.Append("        uNewCT = unescape(NewCT);" & vbNewLine)
        ' The page is rewritten only when the time, the class or the status differs from what is
        ' shown. A change to the control HTML alone does not trigger a rewrite, although the
        ' control is replaced whenever the rewrite runs.
        sResult.Append("    if((window.top.dv_Time" & dv.HSRef.ToString & ".innerHTML != uNewTI) || (window.top.dv" & dv.HSRef.ToString & ".className != NewCL) || (window.top.dv_Status" & dv.HSRef.ToString & ".innerHTML != uNewST)) {" & vbNewLine)
        sResult.Append("        window.top.dv_Time" & dv.HSRef.ToString & ".innerHTML = uNewTI;" & vbNewLine)
        sResult.Append("        window.top.dv_Status" & dv.HSRef.ToString & ".innerHTML = uNewST;" & vbNewLine)
        sResult.Append("        window.top.dv_Control" & dv.HSRef.ToString & ".innerHTML = uNewCT;" & vbNewLine)
        sResult.Append("        window.top.dv" & dv.HSRef.ToString & ".className = NewCL;" & vbNewLine)
        sResult.Append("    }" & vbNewLine)
        sResult.Append("}" & vbNewLine)
        sResult.Append("</SCRIPT>" & vbNewLine)
        Return sResult.ToString
    End Function

#End Region

End Class
End Namespace

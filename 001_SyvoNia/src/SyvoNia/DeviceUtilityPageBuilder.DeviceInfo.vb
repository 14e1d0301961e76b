' Renders a read-only device details panel as an HTML string for one device: a two-column
' label/value table followed by a small form. Each row is built in the same sequence: start row,
' label cell, value cell spanning nine columns, close cell and row. Many rows are optional; a
' property read that throws or comes back empty leaves its row out rather than aborting the page.
' Property reads that can fail are wrapped in Try blocks that fall back to an empty string.
' Free-text values are HTML-encoded before they go into the markup. The form at the end posts the
' device reference with an edit action, and its buttons and the device type text box post to
' PAGE_NAME.
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums

Namespace SyvoNia

    Partial Public Class DeviceUtilityPageBuilder
        Inherits clsPageBuilder

        ''' <summary>
        ''' Returns the table and form markup as one string and never writes to the device. The
        ''' caller must pass a non-null device, because several rows read its members outside any
        ''' Try block.
        ''' </summary>
        Private Function DeviceInfo(ByVal dv As DeviceClass) As String

            ' One builder accumulates every row in page order, so the order of the Append calls is
            ' the display order.
            Dim stb As New System.Text.StringBuilder
            ' Reused scratch value for each optional row. Every section assigns it before testing
            ' it, so a value left over from an earlier row never leaks into a later one.
            Dim sString As String = ""
            Dim stmp As String = ""

            ' Becomes True only when the device has no thumbnail of its own and one had to be
            ' derived. This changes the thumbnail row's caption.
            Dim valueUsedForModeStatus As Boolean = False

            stb.Append("<br>" & vbCrLf & vbCrLf)
            ' Full-width table with no border or padding. The first label cell fixes the label
            ' column at 150px, and every later row inherits that width.
            stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100, "", "", HTML_TableAlign.NotSpecified, -1, -1) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "width:150px", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append("Reference ID")
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append(dv.HSRef.ToString)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            ' Reading the address may throw for some devices. Both a failure and an empty result
            ' hide the Technology Address row.
            Try
                sString = dv.HSAddress
            Catch ex As Exception
                sString = ""
            End Try
            If sString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append("Technology Address")
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(HttpUtility.HtmlEncode(sString))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append("Status")
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            ' Maps the raw value to a word. 0 gives OFF; 1 to 98 gives Dim; 99, 100 or 255 gives
            ' ON; anything else gives Unknown. For example, 50 shows "50 = Dim", 101 shows "101 =
            ' Unknown", and -1 also shows Unknown.
            Select Case dv.HSdevValue
                Case 99, 100, 255
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = ON"))
                Case 0
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = OFF"))
                Case 1 To 98
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = Dim"))
                Case Else
                    stb.Append(HttpUtility.HtmlEncode(dv.HSdevValue.ToString & " = Unknown"))
            End Select
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append("Value")
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            ' The raw value is always shown. A quoted status text follows only when the device has
            ' status value/string pairs and the lookup returns text, e.g. 0 with a text of Off
            ' becomes 0 = "Off".
            stb.Append(dv.HSdevValue.ToString)
            If dv.VSPairs.CountStatus > 0 Then
                ' The lookup uses the current value, scale text and additional display data, so
                ' its output can depend on all three. A failed lookup is treated as no text.
                Try
                    stmp = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                Catch ex As Exception
                    stmp = ""
                End Try
                If String.IsNullOrEmpty(stmp) Then
                    stb.Append("&nbsp;")
                Else
                    stb.Append(HttpUtility.HtmlEncode(" = """ & stmp & """"))
                End If
            End If
            ' Separates the value text from the status image that the next block may add to the
            ' same cell.
            stb.Append("&nbsp;")

            Dim sv As CAPI.CAPIStatus = Nothing
            ' If the status query throws, sv stays Nothing and the cell ends with a non-breaking
            ' space instead of an image.
            Try
                sv = CAPICode.CAPIGetStatus(dv)
            Catch ex As Exception
                sv = Nothing
            End Try
            If sv IsNot Nothing Then
                If String.IsNullOrEmpty(sv.ImageFile) Then
                    stb.Append("&nbsp;")
                Else
                    ' Starts from the global size attribute string. This default is kept whenever
                    ' the file's dimensions cannot be read or come back as zero.
                    Dim _MaxSizes As String = gStatusImageSize
                    Dim gImgPath As String = ""
                    ' The image file is searched for in three places, in this order: the
                    ' html\images folder under the executable path, the executable path joined
                    ' directly to the name, then the name as given. The first match is used for
                    ' measuring.
                    If System.IO.File.Exists(gExePath & "\html\images\" & sv.ImageFile.Trim) Then
                        gImgPath = gExePath & "\html\images\" & sv.ImageFile.Trim
                    ElseIf System.IO.File.Exists(gExePath & sv.ImageFile.Trim) Then
                        gImgPath = gExePath & sv.ImageFile.Trim
                    ElseIf System.IO.File.Exists(sv.ImageFile.Trim) Then
                        gImgPath = sv.ImageFile.Trim
                    Else
                        ' If no file is found, measuring is skipped. The display block below
                        ' repeats the same three checks, also fails them, and emits a blank
                        ' instead of an img tag.
                        GoTo DispImage
                    End If
                    If System.IO.File.Exists(gImgPath) Then
                        Dim imgDims As ImageDimensions = GetGraphicDimensions(gImgPath)
                        If imgDims.Height > 0 And imgDims.Width > 0 Then
                            ' A zero height or width limit means no limit, so the image's native
                            ' size is written out.
                            If gStatusImageSizeHeight = 0 Or gStatusImageSizeWidth = 0 Then
                                _MaxSizes = " width=""" & imgDims.Width.ToString & """ height=""" & imgDims.Height.ToString & """" ' use original image size
                            Else
                                ' Shrinks the image to fit both limits and keeps its proportions.
                                ' Height is fitted first, then width. For example, a 200x100 image
                                ' with a height limit of 50 and a width limit of 40 first becomes
                                ' 50 high and 100 wide (scale 2), then 40 wide and 20 high (scale
                                ' 2.5). Images already inside the limits keep their size.
                                ' Assigning a Double to an Integer rounds to the nearest whole
                                ' number.
                                Dim scale As Double
                                Dim hgt As Integer = imgDims.Height
                                Dim wth As Integer = imgDims.Width
                                If hgt > gStatusImageSizeHeight Then
                                    scale = hgt / gStatusImageSizeHeight
                                    hgt = gStatusImageSizeHeight
                                    wth = wth / scale
                                End If
                                If wth > gStatusImageSizeWidth Then
                                    scale = wth / gStatusImageSizeWidth
                                    wth = gStatusImageSizeWidth
                                    hgt = hgt / scale
                                End If
                                _MaxSizes = " width=""" & wth.ToString & """ height=""" & hgt.ToString & """"
                            End If
                        End If
                    End If
DispImage:
                    ' The same search order chooses the src. A file under html\images is
                    ' referenced through the web /images/ path. The other two matches use the
                    ' configured name unchanged as the src, and all three add the size attributes
                    ' computed above.
                    If System.IO.File.Exists(gExePath & "\html\images\" & sv.ImageFile.Trim) Then
                        stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""/images/" & HttpUtility.HtmlAttributeEncode(sv.ImageFile.Trim) & """ " & _MaxSizes & ">")
                    ElseIf System.IO.File.Exists(gExePath & sv.ImageFile.Trim) Then
                        stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""" & HttpUtility.HtmlAttributeEncode(sv.ImageFile.Trim) & """ " & _MaxSizes & ">")
                    ElseIf System.IO.File.Exists(sv.ImageFile.Trim) Then
                        stb.Append("<img align=""absmiddle"" class=""stat_image"" src=""" & HttpUtility.HtmlAttributeEncode(sv.ImageFile.Trim) & """ " & _MaxSizes & ">")
                    Else
                        stb.Append("&nbsp;")
                    End If
                End If
            Else
                stb.Append("&nbsp;")
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            ' The label is a resource string looked up by key. The value cell shows the device
            ' string exactly as GetDeviceStringPure returns it, or a non-breaking space when that
            ' is empty, so the cell never collapses.
            stb.Append(RM.GS("Stringx"))
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            sString = GetDeviceStringPure(dv)
            If String.IsNullOrEmpty(sString) Then
                stb.Append("&nbsp;")
            Else
                stb.Append(sString)
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append(RM.GS("Supports_Status"))
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            ' Shows the status-support flag and dimmable flag as their default ToString text.
            stb.Append(dv.HSStatus_Support.ToString)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append(RM.GS("Dimmable"))
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append(dv.HSCan_Dim.ToString)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            ' The interface row and the Extra Data Store row both appear only when the device
            ' names an interface.
            If Not String.IsNullOrEmpty(dv.HSInterface) Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(RM.GS("Interface1"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(HttpUtility.HtmlEncode(dv.HSInterface))
                ' The instance suffix is added only when the instance exists and is not just
                ' whitespace, giving text such as "Name (Instance=Two)".
                If dv.HSInterfaceInstance IsNot Nothing AndAlso Not String.IsNullOrEmpty(dv.HSInterfaceInstance.Trim) Then
                    stb.Append(" (" & "Instance" & "=" & HttpUtility.HtmlEncode(dv.HSInterfaceInstance) & ")")
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append("Extra Data Store")
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                ' Shows only counts of the named and unnamed entries in the extra data store, not
                ' their contents.
                sString = dv.HSPlugExtraData.NamedCount.ToString & " Named entries, " & dv.HSPlugExtraData.UnNamedCount.ToString & " UnNamed entries."
                stb.Append(HttpUtility.HtmlEncode(sString))
                sString = ""
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            Try
                ' Reads one named entry from the device's extra data. A missing entry can convert
                ' to Nothing, which is mapped to empty. A throw, such as from a failed conversion,
                ' also hides the row.
                sString = CStr(dv.HSPlugExtraData.GetNamed("iomisc"))
                If sString Is Nothing Then sString = ""
            Catch ex As Exception
                sString = ""
            End Try
            If sString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(RM.GS("Misc_IO"))
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(HttpUtility.HtmlEncode(sString))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            ' All three descriptions are joined into one line such as "API, Type: T, SubType: S".
            ' If any part throws, the whole row is dropped rather than shown partly filled.
            Try
                sString = dv.HSDeviceType.Device_API_Description
                sString = sString & ", " & "Type" & ": " & dv.HSDeviceType.Device_Type_Description
                sString = sString & ", " & "SubType" & ": " & dv.HSDeviceType.Device_SubType_Description
            Catch ex As Exception
                sString = ""
            End Try
            If sString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append("Device Type Internal")
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(HttpUtility.HtmlEncode(sString))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            ' A Nothing type string becomes empty so the text box below shows an empty field
            ' instead of failing.
            sString = dv.HSDevice_Type_String
            If sString Is Nothing Then
                sString = ""
            End If
            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append("Device Type (String)")
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            ' The box id carries the device reference after "devicetypestring_", so the handler
            ' for PAGE_NAME can tell which device a posted change belongs to.
            Dim Dev_type As New clsJQuery.jqTextBox("devicetypestring_" & dv.HSRef.ToString, "text", sString, PAGE_NAME, 30, False)
            Dev_type.toolTip = "Change the device type string for this device. Warning, changing this for plugin owned devices may cause the device to stop working."
            stb.Append(Dev_type.Build)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append(RM.GS("Misc_Settings"))
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            sString = ""
            ' Checks every value of the dvMISC enum against the device and builds a
            ' comma-separated list of the names of the ones that are set. If none are set, the
            ' cell is left empty with no placeholder.
            For Each foo As dvMISC In System.Enum.GetValues(GetType(dvMISC))
                If dv.dvMISC_Check(foo) = True Then
                    If String.IsNullOrEmpty(sString) Then
                        sString = dvMISCName(foo)
                    Else
                        sString = sString & ", " & dvMISCName(foo)
                    End If
                End If
            Next
            stb.Append(sString)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            Try
                ' The large image row is shown only when the device has a non-empty value and
                ' reading it does not throw.
                sString = dv.HSImageLarge
            Catch ex As Exception
                sString = ""
            End Try
            If sString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append("Device Image File")
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(HttpUtility.HtmlEncode(sString))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            Try
                ' When the device has no thumbnail of its own, a path is derived from its images
                ' and the flag is set. If the derivation also produces nothing, the string stays
                ' empty and the row is hidden even though the flag is set.
                sString = dv.HSImage
                If sString = "" Then
                    valueUsedForModeStatus = True
                    Dim pt1 As String = ""
                    Dim pt2 As String = ""
                    GetDeviceImagePathsForHTML(dv, pt1, pt2)
                    If pt2 <> "" Then
                        sString = pt2
                    End If
                End If
            Catch ex As Exception
                sString = ""
            End Try

            If sString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append("Thumbnail Image File")
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                ' A derived thumbnail is captioned in words instead of showing its path. In both
                ' cases a preview of at most 16x16 pixels follows, using the path as its src.
                If valueUsedForModeStatus Then
                    stb.Append("Auto generated based on device image")
                Else
                    stb.Append(HttpUtility.HtmlEncode(sString))
                End If
                stb.Append("&nbsp&nbsp<img  style='max-width:16px; max-height:16px;'  src=""" & HttpUtility.HtmlAttributeEncode(sString) & """/>")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            stb.Append("Relationship Status")
            stb.Append("</td>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
            ' The relationship value's enum name is shown with underscores replaced by spaces.
            stb.Append(dv.HSRelationship.ToString.Replace("_", " "))
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            ' Lists associated devices as "name (ref)", separated by commas. References below 1
            ' are skipped. For example, refs {0, 12, 15} give "NameA (12), NameB (15)". If every
            ' ref is below 1, the string stays empty and no row is written.
            If dv.HSAssociatedDevices_Count > 0 Then
                sString = ""
                For Each sbyt As Integer In dv.HSAssociatedDevices
                    If sbyt < 1 Then
                    ElseIf String.IsNullOrEmpty(sString.Trim) Then
                        sString = DeviceName(sbyt) & " (" & sbyt.ToString & ")"
                    Else
                        sString = sString & ", " & DeviceName(sbyt) & " (" & sbyt.ToString & ")"
                    End If
                Next
                If Not String.IsNullOrEmpty(sString) Then
                    stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                    stb.Append("Associated Devices")
                    stb.Append("</td>" & vbCrLf)
                    stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                    stb.Append(HttpUtility.HtmlEncode(sString))
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                End If
            End If

            Try
                ' The scale text shown here is also one of the inputs to the value/string lookup
                ' above.
                sString = dv.HSScaleText
            Catch ex As Exception
                sString = ""
            End Try
            If sString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append("Scale Display Text")
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(HttpUtility.HtmlEncode(sString))
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            Try
                sString = ""
                ' Each entry that is not null and not blank is encoded on its own and followed by
                ' a line break. The combined string is then appended without further encoding. An
                ' exception anywhere in the loop drops the whole row.
                If (Not (dv.HSAdditionalDisplayData Is Nothing)) AndAlso (dv.HSAdditionalDisplayData.Count > 0) Then
                    For Each sbyt As String In dv.HSAdditionalDisplayData
                        If sbyt Is Nothing Then
                        ElseIf String.IsNullOrEmpty(sbyt.Trim) Then
                        Else
                            sString = sString & HttpUtility.HtmlEncode(sbyt) & "<br>" & vbCrLf
                        End If
                    Next
                End If
            Catch ex As Exception
                sString = ""
            End Try
            If sString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NotSpecified, "", HTML_VertAlign.NotSpecified) & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell_label", 1, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append("Additional Display Data")
                stb.Append("</td>" & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 9, HTML_Align.LEFT, False, 0, "", HTML_VertAlign.NotSpecified, 0, ""))
                stb.Append(sString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            ' The table is closed before the form opens, so the form and its buttons sit below the
            ' table and not inside a cell.
            stb.Append("</table>" & vbCrLf & vbCrLf)
            stb.Append("<br>")
            stb.Append(clsPageBuilder.FormStart("mod_device_info", "ModDeviceInfo", "Post", ""))
            ' Hidden fields give the post an edit_device action and the device reference. Without
            ' them the receiving handler could not tell which device the form refers to.
            stb.Append("<input name='action' value='edit_device' type='hidden'>")
            stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
            ' Two buttons, one to choose a thumbnail image and one labelled Done, post to
            ' PAGE_NAME.
            stb.Append((New clsJQuery.jqButton("deveditdeviceimagesmall", "Select Thumbnail Image", PAGE_NAME, True)).Build)
            stb.Append((New clsJQuery.jqButton("devdoneadvanced", "Done", PAGE_NAME, True)).Build)
            stb.Append(clsPageBuilder.FormEnd())
            Return stb.ToString
        End Function

    End Class

End Namespace

Imports System.Text
Imports System.Web

Namespace Global.Scheduler.Classes

    ''' <summary>
    ''' Horizontal alignment of a table cell or row. NONE (also NotSpecified, NotSet) writes no align
    ''' attribute; al_LEFT and al_RIGHT are older spellings of LEFT and RIGHT.
    ''' </summary>
    Public Enum HTML_Align As Integer
        ''' <summary>
        ''' NONE, NotSpecified and NotSet share 0, and the other aliases share their values. Code
        ''' that converts these to text goes by the number, so any alias gives the same attribute.
        ''' </summary>
        NONE = 0
        NotSpecified = 0
        NotSet = 0
        LEFT = 1
        al_LEFT = 1
        CENTER = 2
        RIGHT = 3
        al_RIGHT = 3
    End Enum

    ''' <summary>
    ''' The values 1 to 3 line up with VAlignName, which turns them into top, middle and bottom. A
    ''' value of 0 writes no valign attribute.
    ''' </summary>
    Public Enum HTML_VertAlign As Integer
        NONE = 0
        NotSpecified = 0
        NotSet = 0
        TOP = 1
        MIDDLE = 2
        BOTTOM = 3
    End Enum

    ''' <summary>
    ''' The numbers match HTML_Align, so AlignName serves table, row and cell alignment alike.
    ''' </summary>
    Public Enum HTML_TableAlign As Integer
        NONE = 0
        NotSpecified = 0
        NotSet = 0
        LEFT = 1
        CENTER = 2
        RIGHT = 3
    End Enum

End Namespace

Namespace Global.Scheduler

    ''' <summary>
    ''' HTML helpers for the pages and event forms that are built as strings. Empty or negative
    ''' arguments leave their attribute out.
    ''' </summary>
    Public Module Web_UI_Util

        ''' <summary>
        ''' A Nothing or empty value returns "", which is how every optional attribute gets dropped.
        ''' The value is encoded and any "&gt;" is escaped as well, while the name is written as
        ''' given. For example, HtmlAttr("title", "a&gt;b") gives ' title="a&amp;gt;b"'.
        ''' </summary>
        Friend Function HtmlAttr(ByVal sName As String, ByVal sValue As String) As String
            If String.IsNullOrEmpty(sValue) Then Return ""
            Return " " & sName & "=""" & HttpUtility.HtmlAttributeEncode(sValue).Replace(">", "&gt;") & """"
        End Function

        ''' <summary>A style argument is either plain CSS or a whole style='...' attribute.</summary>
        Friend Function HtmlStyleAttr(ByVal sStyle As String) As String
            ' A Nothing, empty or blank style gives "".
            If String.IsNullOrEmpty(sStyle) OrElse sStyle.Trim = "" Then Return ""
            ' The test ignores case, so "STYLE='x'" also passes through, trimmed and not encoded.
            ' A plain value such as "color:red" becomes ' style="color:red"'.
            If sStyle.Trim.ToLower.StartsWith("style=") Then Return " " & sStyle.Trim
            Return HtmlAttr("style", sStyle.Trim)
        End Function

        ''' <summary>
        ''' The parameter is an Integer so that all three alignment enums can be passed. Any value
        ''' other than 1 to 3 gives "", and HtmlAttr then leaves the align attribute out.
        ''' </summary>
        Private Function AlignName(ByVal a As Integer) As String
            Select Case a
                Case 1 : Return "left"
                Case 2 : Return "center"
                Case 3 : Return "right"
            End Select
            Return ""
        End Function

        Private Function VAlignName(ByVal a As Integer) As String
            Select Case a
                Case 1 : Return "top"
                Case 2 : Return "middle"
                Case 3 : Return "bottom"
            End Select
            Return ""
        End Function

        Public Function HTML_StartTable(Optional ByVal iBorder As Integer = 0, Optional ByVal iCellPadding As Integer = -1,
                                        Optional ByVal iWidthPercent As Integer = -1, Optional ByVal sStyle As String = "",
                                        Optional ByVal sClass As String = "", Optional ByVal Align As Classes.HTML_TableAlign = Classes.HTML_TableAlign.NONE,
                                        Optional ByVal iCellSpacing As Integer = -1, Optional ByVal iHeight As Integer = -1) As String
            ' For example, HTML_StartTable(1, 2, 100) gives '<table border="1" cellpadding="2"
            ' width="100%">' followed by a line break.
            Dim sb As New StringBuilder("<table")
            sb.Append(HtmlAttr("class", sClass))
            ' The border attribute is always written, and a negative border is clamped to 0.
            sb.Append(" border=""" & Math.Max(iBorder, 0).ToString & """")
            ' Padding and spacing are written from 0 up, so 0 is a real value here. The default of
            ' -1 leaves them out.
            If iCellPadding >= 0 Then sb.Append(" cellpadding=""" & iCellPadding.ToString & """")
            If iCellSpacing >= 0 Then sb.Append(" cellspacing=""" & iCellSpacing.ToString & """")
            ' The width is always written as a percentage, and only when it is above 0.
            If iWidthPercent > 0 Then sb.Append(" width=""" & iWidthPercent.ToString & "%""")
            If iHeight > 0 Then sb.Append(" height=""" & iHeight.ToString & """")
            sb.Append(HtmlAttr("align", AlignName(Align)))
            sb.Append(HtmlStyleAttr(sStyle))
            sb.Append(">" & vbCrLf)
            Return sb.ToString
        End Function

        Public Function HTML_StartRow(Optional ByVal sClass As String = "", Optional ByVal sID As String = "",
                                      Optional ByVal Align As Classes.HTML_Align = Classes.HTML_Align.NONE, Optional ByVal sStyle As String = "",
                                      Optional ByVal VertAlign As Classes.HTML_VertAlign = Classes.HTML_VertAlign.NONE) As String
            ' Attributes come in the order class, id, align, valign, style. Unlike
            ' HTML_StartTable, no line break follows the tag.
            Return "<tr" & HtmlAttr("class", sClass) & HtmlAttr("id", sID) & HtmlAttr("align", AlignName(Align)) &
                   HtmlAttr("valign", VAlignName(VertAlign)) & HtmlStyleAttr(sStyle) & ">"
        End Function

        Public Function HTML_StartCell(Optional ByVal sClass As String = "", Optional ByVal iColSpan As Integer = 0,
                                       Optional ByVal Align As Classes.HTML_Align = Classes.HTML_Align.NONE, Optional ByVal bNoWrap As Boolean = False,
                                       Optional ByVal iRowSpan As Integer = 0, Optional ByVal sStyle As String = "",
                                       Optional ByVal VertAlign As Classes.HTML_VertAlign = Classes.HTML_VertAlign.NONE,
                                       Optional ByVal iWidth As Integer = 0, Optional ByVal sID As String = "") As String
            ' For example, HTML_StartCell("x", 2, HTML_Align.RIGHT) gives '<td class="x"
            ' colspan="2" align="right">'.
            Dim sb As New StringBuilder("<td")
            sb.Append(HtmlAttr("class", sClass))
            sb.Append(HtmlAttr("id", sID))
            ' Spans are written only above 1, because 0 and 1 both mean a single cell.
            If iColSpan > 1 Then sb.Append(" colspan=""" & iColSpan.ToString & """")
            If iRowSpan > 1 Then sb.Append(" rowspan=""" & iRowSpan.ToString & """")
            sb.Append(HtmlAttr("align", AlignName(Align)))
            sb.Append(HtmlAttr("valign", VAlignName(VertAlign)))
            ' The cell width is a percentage, matching the table width.
            If iWidth > 0 Then sb.Append(" width=""" & iWidth.ToString & "%""")
            If bNoWrap Then sb.Append(" nowrap")
            sb.Append(HtmlStyleAttr(sStyle))
            sb.Append(">")
            Return sb.ToString
        End Function

        ''' <summary>Opens a font tag; the caller closes it with &lt;/font&gt;.</summary>
        Public Function HTML_StartFont(ByVal sColor As String) As String
            Return "<font" & HtmlAttr("color", sColor) & ">"
        End Function

        ''' <summary>Opens a font tag with colour, size and class; the caller closes it.</summary>
        Public Function HTML_Font(Optional ByVal sColor As String = "", Optional ByVal sSize As String = "", Optional ByVal sClass As String = "") As String
            Return "<font" & HtmlAttr("color", sColor) & HtmlAttr("size", sSize) & HtmlAttr("class", sClass) & ">"
        End Function

        Public Function HTML_Graphic(ByVal sURL As String, Optional ByVal iWidth As Integer = 0, Optional ByVal iHeight As Integer = 0) As String
            ' A Nothing or empty URL gives an img tag without a src attribute.
            Dim s As String = "<img" & HtmlAttr("src", sURL)
            If iWidth > 0 Then s &= " width=""" & iWidth.ToString & """"
            If iHeight > 0 Then s &= " height=""" & iHeight.ToString & """"
            ' The border is always set to 0, whatever the size arguments.
            Return s & " border=""0"">"
        End Function

        ''' <summary>Wraps content in a span with the given id, so a page update can replace it.</summary>
        Public Function HTML_WrapSpan(ByVal sID As String, ByVal sContent As String, Optional ByVal bNoWrap As Boolean = False, Optional ByVal bHidden As Boolean = False) As String
            ' With both flags False the style stays empty and HtmlAttr drops the attribute, so a
            ' plain span with only an id is written.
            Dim sStyle As String = ""
            If bNoWrap Then sStyle &= "white-space:nowrap;"
            If bHidden Then sStyle &= "display:none;"
            ' The content is inserted as given, so callers pass ready-made HTML.
            Return "<span" & HtmlAttr("id", sID) & HtmlAttr("style", sStyle) & ">" & sContent & "</span>"
        End Function

        ''' <summary>
        ''' A count of 0 or less skips the loop and gives "".
        ''' </summary>
        Public Function AddNBSP(ByVal iCount As Integer) As String
            Dim sb As New StringBuilder
            For i As Integer = 1 To iCount
                sb.Append("&nbsp;")
            Next
            Return sb.ToString
        End Function

        Public Function AddHidden(ByVal sName As String, ByVal sValue As String) As String
            ' Id and name both come from sName. The value attribute is always written, even as
            ' value="" for Nothing, unlike the optional attributes that HtmlAttr drops.
            Return "<input type=""hidden""" & HtmlAttr("id", sName) & HtmlAttr("name", sName) & " value=""" & HttpUtility.HtmlAttributeEncode(If(sValue, "")) & """>"
        End Function

        ''' <summary>
        ''' A text area posted with its form under sName. With bAutoPostBack the area also posts its
        ''' text to the current page when it changes.
        ''' </summary>
        Public Function FormTextArea(ByVal sLabel As String, ByVal sName As String, ByVal sValue As String, ByVal iRows As Integer, ByVal iCols As Integer, Optional ByVal bAutoPostBack As Boolean = False) As String
            Dim sb As New StringBuilder
            ' The label text is inserted unencoded, while sName is encoded for the for attribute,
            ' so the label points at the textarea's id.
            If Not String.IsNullOrEmpty(sLabel) Then sb.Append("<label for=""" & HttpUtility.HtmlAttributeEncode(sName) & """>" & sLabel & "</label>")
            sb.Append("<textarea" & HtmlAttr("id", sName) & HtmlAttr("name", sName))
            ' Rows and columns are written only when above 0; otherwise the browser's defaults
            ' apply.
            If iRows > 0 Then sb.Append(" rows=""" & iRows.ToString & """")
            If iCols > 0 Then sb.Append(" cols=""" & iCols.ToString & """")
            If bAutoPostBack Then sb.Append(" data-jq=""text"" onchange=""jqAction(this)""")
            ' The value is HTML-encoded, so any markup in it, including a closing textarea tag,
            ' shows up as text inside the area.
            sb.Append(">" & HttpUtility.HtmlEncode(If(sValue, "")) & "</textarea>")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Start of a plain page: head with title, extra head tags and the widget script, then the
        ''' body with a title bar (title and user). HeadContentOnly, BodyContentOnly and
        ''' BodyOnLoadOnly return just that part; NoHeader leaves the title bar out. Navigation links
        ''' are the page builder's (its AddMenuBar), so ExcludeNavLinks and page change nothing here.
        ''' </summary>
        Public Function PageTitle(ByVal pageName As String, ByVal title As String, ByVal user As String,
                                  Optional ByVal extra_meta As String = "", Optional ByVal HSOnload As String = "",
                                  Optional ByVal ExcludeNavLinks As Boolean = False, Optional ByVal NoHeader As Boolean = False,
                                  Optional ByVal HeadContentOnly As Boolean = False, Optional ByVal BodyContentOnly As Boolean = False,
                                  Optional ByVal BodyOnLoadOnly As Boolean = False, Optional ByVal sTableClass As String = "",
                                  Optional ByVal page As Object = Nothing) As String
            ' The part flags are checked in a fixed order, so BodyOnLoadOnly wins over
            ' HeadContentOnly, which wins over BodyContentOnly.
            If BodyOnLoadOnly Then Return If(HSOnload, "")
            ' The title is encoded, while extra_meta is inserted as raw head markup.
            Dim sHead As String = "<title>" & HttpUtility.HtmlEncode(If(title, "")) & "</title>" & vbCrLf & If(extra_meta, "") & clsJQuery.AddCommonJavaScript()
            If HeadContentOnly Then Return sHead
            Dim sBody As String = ""
            If Not NoHeader Then
                ' The title bar uses the class "titlebar" unless sTableClass is given.
                sBody = "<table" & HtmlAttr("class", If(String.IsNullOrEmpty(sTableClass), "titlebar", sTableClass)) & " width=""100%""><tr>" &
                        "<td class=""titlebar_title"">" & HttpUtility.HtmlEncode(If(title, "")) & "</td>" &
                        "<td class=""titlebar_user"" align=""right"">" & HttpUtility.HtmlEncode(If(user, "")) & "</td></tr></table>" & vbCrLf
            End If
            If BodyContentOnly Then Return sBody
            ' The body tag is left open and PageFooter closes it. HSOnload becomes the onload
            ' attribute only when it is not empty.
            Return "<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf & "<head>" & vbCrLf & sHead & "</head>" & vbCrLf &
                   "<body" & HtmlAttr("onload", HSOnload) & ">" & vbCrLf & sBody
        End Function

        Public Function PageFooter(Optional ByVal NoEndTags As Boolean = False, Optional ByVal sExtra As String = "") As String
            ' With NoEndTags only sExtra is returned, and Nothing becomes "". Otherwise sExtra
            ' comes before the closing body and html tags.
            If NoEndTags Then Return If(sExtra, "")
            Return If(sExtra, "") & "</body>" & vbCrLf & "</html>" & vbCrLf
        End Function

        ''' <summary>One line of the updater listing (see WebUIInterfaces' updater page).</summary>
        Public Class clsUpdaterLine
            ''' <summary>Values of field 9 of an updater line.</summary>
            Public Enum UpdateItemType As Integer
                ''' <summary>
                ''' The numbering starts at 1, so a field value of 0 matches none of these types.
                ''' </summary>
                updIT_EXE = 1
                updIT_Install = 2
                updIT_Script = 3
                updIT_PlugIn = 4
                updIT_Other = 5
            End Enum

            Public Key As String = ""
            Public Index As Integer
            Public RawLine As String = ""
            Public LineSource As String()
            Public RestOfLine As String = ""
            Public filename As String = ""
            Public version As String = ""
            Public STDHeader As String = ""
            Public STDHeaderID As Integer
            Public SubCatHeader As String = ""
            Public SubCatHeaderID As Integer
            Public ProductMask As Integer
            Public IsDownloadPending As Boolean
            Public rcol As Boolean
            Public Invalid As Boolean
        End Class

        ''' <summary>One changed view of a plugin settings or device config page, as the page posts it.</summary>
        Public Class JuiViewChange
            Public PageId As String
            Public Id As String
            Public Value As String
        End Class

        ''' <summary>Named by an import alias of the bootstrap pages; holds nothing they call.</summary>
        Public NotInheritable Class JavascriptHelpers
        End Class

    End Module

End Namespace

Imports System.Text
Imports System.Web

Namespace Global.Scheduler

    ''' <summary>
    ''' Form widgets for the pages and event forms. Each Build returns plain HTML: the control's name
    ''' is the field it posts, its id (the name unless set) the element id, and data-jq, data-page and
    ''' data-submit tell the page script (html/js/jqaction.js, function jqAction) what to post where.
    ''' A control that posts calls jqAction(this,event); the script then posts, url-encoded, to the
    ''' page: id=&lt;id&gt; (data-id when set) and the control's name and value (button "submit", check
    ''' box "checked"/"unchecked", others their value), with data-submit="1" instead the fields of the
    ''' enclosing form (check boxes as checked/unchecked, each field once) plus the clicked button.
    ''' </summary>
    Public Class clsJQuery

        ''' <summary>
        ''' Builds the attributes the page script reads to decide how a control posts. sKind goes in
        ''' as given, and every caller here passes a fixed word. When bSubmit is False nothing is
        ''' written for data-submit, so only the control's own field is posted. Example:
        ''' PostAttrs("list","Events",True) gives ` data-jq="list"`, then the data-page attribute
        ''' from HtmlAttr, then ` data-submit="1"`.
        ''' </summary>
        Friend Shared Function PostAttrs(ByVal sKind As String, ByVal sPage As String, ByVal bSubmit As Boolean) As String
            Return " data-jq=""" & sKind & """" & HtmlAttr("data-page", sPage) & If(bSubmit, " data-submit=""1""", "")
        End Function

        ''' <summary>
        ''' Gives every control the same attribute order: id, name, class, style, title, then a bare
        ''' `disabled` when bEnabled is False. The name written here is the field name that gets
        ''' posted, so two controls that share sName post into the same field.
        ''' </summary>
        Friend Shared Function CommonAttrs(ByVal sID As String, ByVal sName As String, ByVal sClass As String, ByVal sStyle As String, ByVal sToolTip As String, ByVal bEnabled As Boolean) As String
            Return HtmlAttr("id", sID) & HtmlAttr("name", sName) & HtmlAttr("class", sClass) & HtmlStyleAttr(sStyle) &
                   HtmlAttr("title", sToolTip) & If(bEnabled, "", " disabled")
        End Function

        ''' <summary>
        ''' Makes an event attribute that first runs the caller's script and then jqAction. sBefore
        ''' may be Nothing or blank. A missing ";" is added so the two statements stay apart.
        ''' Examples: "doX()" gives "doX();jqAction(this,event)", "doX();" is left as it is, and "
        ''' " gives just "jqAction(this,event)".
        ''' </summary>
        Friend Shared Function OnEvent(ByVal sEvent As String, ByVal sBefore As String) As String
            Dim s As String = If(sBefore, "").Trim
            If s <> "" AndAlso Not s.EndsWith(";") Then s &= ";"
            Return HtmlAttr(sEvent, s & "jqAction(this,event)")
        End Function

        ''' <summary>
        ''' Returns "" for an empty or Nothing label, so callers can always concatenate the result.
        ''' sLabel is written as markup, not encoded, and the for attribute points the label at the
        ''' control with id sID.
        ''' </summary>
        Friend Shared Function LabelTag(ByVal sID As String, ByVal sLabel As String, Optional ByVal sStyle As String = "") As String
            If String.IsNullOrEmpty(sLabel) Then Return ""
            Return "<label" & HtmlAttr("for", sID) & HtmlStyleAttr(sStyle) & ">" & sLabel & "</label>"
        End Function

        ''' <summary>
        ''' Nothing for text or value counts as "". The value is attribute-encoded and the text is
        ''' HTML-encoded, so item texts show literally inside the list.
        ''' </summary>
        Friend Shared Function OptionTag(ByVal sText As String, ByVal sValue As String, ByVal bSelected As Boolean) As String
            Return "<option value=""" & HttpUtility.HtmlAttributeEncode(If(sValue, "")) & """" & If(bSelected, " selected", "") & ">" &
                   HttpUtility.HtmlEncode(If(sText, "")) & "</option>"
        End Function

        ''' <summary>A time span as TimeSpan.Parse reads it back: [d.]hh:mm[:ss].</summary>
        Friend Shared Function FormatSpan(ByVal ts As TimeSpan, ByVal bDays As Boolean, ByVal bSeconds As Boolean) As String
            ' A negative span is written as its positive form with a leading "-", e.g. -1h30m
            ' gives "-01:30".
            If ts < TimeSpan.Zero Then Return "-" & FormatSpan(ts.Negate, bDays, bSeconds)
            Dim s As String = ""
            ' Days are written whenever they are not zero, even with bDays False, so no part of
            ' the span is lost. Example: 1 day 2h 5m with bDays False gives "1.02:05". Hours come
            ' from ts.Hours, which is 0–23 because the days carry the rest.
            If bDays OrElse ts.Days <> 0 Then s = ts.Days.ToString & "."
            s &= ts.Hours.ToString("00") & ":" & ts.Minutes.ToString("00")
            ' Seconds follow the same rule. 30 seconds with bSeconds False still gives "00:00:30",
            ' and 2h exactly with bSeconds True gives "02:00:00".
            If bSeconds OrElse ts.Seconds <> 0 Then s &= ":" & ts.Seconds.ToString("00")
            Return s
        End Function

        ''' <summary>The script include the widgets need (the page script defines jqAction).</summary>
        Public Shared Function AddCommonJavaScript() As String
            ' jqBlockUI.Build calls jqAction in an inline script, so this include has to appear in
            ' the page before any such block.
            Return "<script type=""text/javascript"" src=""/js/jqaction.js""></script>" & vbCrLf
        End Function

        ''' <summary>
        ''' A div; draggable ones post &lt;id&gt;=dragged and the one they are dropped on
        ''' &lt;id&gt;=dropped (only when it matches the accept selector) to the page.
        ''' </summary>
        Public Shared Function DivStart(ByVal sID As String, ByVal sClass As String, Optional ByVal bDraggable As Boolean = False,
                                        Optional ByVal bDroppable As Boolean = False, Optional ByVal sAccept As String = "",
                                        Optional ByVal sStyle As String = "", Optional ByVal sPage As String = "") As String
            ' Writes the opening tag only. The caller must close it with DivEnd, because nothing
            ' here tracks nesting.
            Dim sb As New StringBuilder("<div" & HtmlAttr("id", sID) & HtmlAttr("class", sClass) & HtmlStyleAttr(sStyle))
            ' Draggable and droppable divs share the kind "drag", so one div can be both. Drag
            ' posts never send the whole form.
            If bDraggable Or bDroppable Then sb.Append(PostAttrs("drag", sPage, False))
            ' The native HTML draggable attribute is set, and ondragstart hands the element to
            ' jqAction.
            If bDraggable Then sb.Append(" draggable=""true""" & OnEvent("ondragstart", ""))
            ' Both ondragover and ondrop go to jqAction. The accept selector is only stored in
            ' data-accept and is checked on the client.
            If bDroppable Then sb.Append(HtmlAttr("data-accept", sAccept) & OnEvent("ondragover", "") & OnEvent("ondrop", ""))
            sb.Append(">")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Closes a div opened by DivStart.
        ''' </summary>
        Public Shared Function DivEnd() As String
            Return "</div>"
        End Function

        ''' <summary>
        ''' Dialog buttons for the div sDivID (opened by the page command opendialog). Ok posts the
        ''' enclosing form to the page and closes the dialog; with bShowCancel a Cancel button closes
        ''' it, and with bPostCancel closing it posts the form with Cancel=True.
        ''' </summary>
        Public Shared Function AddDialog(ByVal sDivID As String, ByVal sClass As String, ByVal iPosition As Integer, ByVal bModal As Boolean,
                                         ByVal sPage As String, ByVal sOnSubmit As String, ByVal sTitle As String, ByVal sOkLabel As String,
                                         Optional ByVal iWidth As Integer = -1, Optional ByVal iHeight As Integer = -1,
                                         Optional ByVal bShowCancel As Boolean = False, Optional ByVal bPostCancel As Boolean = False,
                                         Optional ByVal bResizable As Boolean = False) As String
            ' Writes only the button bar. The dialog div itself is referred to by sDivID through
            ' data-dialog and is not written here.
            Dim sb As New StringBuilder
            ' The fixed class jqdialog_buttons always comes first. The caller's class is
            ' attribute-encoded and added after a space only when it is given.
            sb.Append("<div class=""jqdialog_buttons" & If(String.IsNullOrEmpty(sClass), "", " " & HttpUtility.HtmlAttributeEncode(sClass)) & """")
            ' The bar always carries data-submit="1", so the dialog's post sends the fields of the
            ' form it sits in.
            sb.Append(PostAttrs("dialog", sPage, True) & HtmlAttr("data-dialog", sDivID) & HtmlAttr("data-title", sTitle))
            sb.Append(If(bModal, " data-modal=""1""", "") & If(bPostCancel, " data-postcancel=""1""", "") & If(bResizable, " data-resizable=""1""", ""))
            ' A position of 0 is left out; any other value, negative ones too, is written as it
            ' is.
            If iPosition <> 0 Then sb.Append(" data-position=""" & iPosition.ToString & """")
            ' Width and height are written only when above 0. The default of -1 therefore leaves
            ' the size to the page script.
            If iWidth > 0 Then sb.Append(" data-width=""" & iWidth.ToString & """")
            If iHeight > 0 Then sb.Append(" data-height=""" & iHeight.ToString & """")
            sb.Append(">")
            ' The Ok button's id is sDivID & "_ok" and its kind is dialogok. sOnSubmit runs before
            ' jqAction. An empty or Nothing label shows "Ok", and the label is written as markup.
            sb.Append("<button type=""button""" & HtmlAttr("id", sDivID & "_ok") & PostAttrs("dialogok", sPage, True) & HtmlAttr("data-dialog", sDivID) & OnEvent("onclick", sOnSubmit) & ">" & If(String.IsNullOrEmpty(sOkLabel), "Ok", sOkLabel) & "</button>")
            If bShowCancel Then
                ' Written only with bShowCancel. The id is sDivID & "_cancel", and the kind
                ' dialogcancel lets the script tell it apart from Ok, even though both share
                ' data-dialog.
                sb.Append(" <button type=""button""" & HtmlAttr("id", sDivID & "_cancel") & PostAttrs("dialogcancel", sPage, True) & HtmlAttr("data-dialog", sDivID) & OnEvent("onclick", "") & ">Cancel</button>")
            End If
            sb.Append("</div>" & vbCrLf)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Field bag for one button. Build reads the fields at call time, so set them before
        ''' calling it.
        ''' </summary>
        Public Class jqButton
            Public name As String
            Public id As String
            Public label As String
            Public pageName As String
            Public submitForm As Boolean
            Public enabled As Boolean = True
            Public visible As Boolean = True
            Public toolTip As String = ""
            Public style As String = ""
            Public className As String = ""
            ''' <summary>
            ''' With imagePathNormal set, the button shows an image in place of the label. The
            ''' pressed path is carried in data-pressed.
            ''' </summary>
            Public imagePathNormal As String = ""
            Public imagePathPressed As String = ""
            ''' <summary>
            ''' Without an image, width and height become CSS pixel sizes. With an image they become
            ''' img attributes.
            ''' </summary>
            Public width As Integer
            Public height As Integer
            ''' <summary>Navigate here instead of posting (a link when hyperlink is set).</summary>
            Public url As String = ""
            Public urlNewWindow As Boolean
            Public hyperlink As Boolean
            ''' <summary>False makes a plain submit button: the browser submits the form itself.</summary>
            Public stayOnPage As Boolean = True
            ''' <summary>Script run before the post, e.g. jqBlockUI.functionDisplayMessage.</summary>
            Public functionToCallOnClick As String = ""

            ''' <summary>
            ''' The id starts out equal to the name. Set id after construction when the element id
            ''' must differ from the posted field name.
            ''' </summary>
            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.label = label
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' Produces one of three shapes, checked in this order: a link when hyperlink is set, a
            ''' plain submit button when stayOnPage is False, otherwise a jqAction button.
            ''' </summary>
            Public Function Build() As String
                ' Nothing counts as "". Later parts are appended straight after the caller's
                ' style.
                Dim sStyle As String = If(style, "")
                ' A hidden button is still written, with display:none, so the page script can show
                ' it later by id.
                If Not visible Then sStyle &= "display:none;"
                ' The size goes into CSS only for text buttons. For image buttons it is put on the
                ' img tag below.
                If width > 0 AndAlso imagePathNormal = "" Then sStyle &= "width:" & width.ToString & "px;"
                If height > 0 AndAlso imagePathNormal = "" Then sStyle &= "height:" & height.ToString & "px;"
                ' Trim drops the trailing space when className is empty, so the class is just
                ' "jqbutton".
                Dim sCommon As String = CommonAttrs(id, name, Trim("jqbutton " & className), sStyle, toolTip, enabled)
                Dim sInner As String = If(label, "")
                ' Backslashes in the image paths become "/" so Windows-style paths work as URLs.
                ' The label moves into alt, so the image button still has text.
                If imagePathNormal <> "" Then
                    sInner = "<img" & HtmlAttr("src", imagePathNormal.Replace("\", "/")) & HtmlAttr("data-pressed", If(imagePathPressed, "").Replace("\", "/")) & HtmlAttr("alt", label) & " border=""0""" &
                             If(width > 0, " width=""" & width.ToString & """", "") & If(height > 0, " height=""" & height.ToString & """", "") & ">"
                End If
                ' Only the default button shape uses the navigation attributes built here.
                Dim sNav As String = HtmlAttr("data-url", url) & If(urlNewWindow, " data-newwindow=""1""", "")
                ' A link with a url just navigates and gets no jqAction handler. A link with no
                ' url points at "#" and posts like a button, running functionToCallOnClick first.
                If hyperlink Then
                    Return "<a" & sCommon & " href=""" & HttpUtility.HtmlAttributeEncode(If(url = "", "#", url)) & """" & If(urlNewWindow, " target=""_blank""", "") &
                           If(url = "", PostAttrs("button", pageName, submitForm) & OnEvent("onclick", functionToCallOnClick), "") & ">" & sInner & "</a>"
                End If
                ' Has no data-jq and no jqAction, so the page script plays no part. The onclick
                ' script runs, then the browser submits the enclosing form. url and pageName are
                ' ignored in this shape.
                If Not stayOnPage Then
                    Return "<button type=""submit""" & sCommon & " value=""submit""" & HtmlAttr("onclick", functionToCallOnClick) & ">" & sInner & "</button>"
                End If
                ' The default shape: type="button" so the browser never submits by itself.
                ' value="submit" is the value the script posts for the button, and data-url tells
                ' it where to navigate instead when a url is set.
                Return "<button type=""button""" & sCommon & " value=""submit""" & PostAttrs("button", pageName, submitForm) & sNav &
                       OnEvent("onclick", functionToCallOnClick) & ">" & sInner & "</button>"
            End Function
        End Class

        ''' <summary>
        ''' A check box whose posted value is always the word "checked", never a boolean.
        ''' </summary>
        Public Class jqCheckBox
            Public name As String
            Public id As String
            Public label As String
            Public pageName As String
            Public autoPostBack As Boolean
            Public submitForm As Boolean
            Public checked As Boolean
            Public enabled As Boolean = True
            Public toolTip As String = ""
            Public className As String = ""
            Public LabelOnLeft As Boolean
            Public labelStyle As String = ""
            ''' <summary>Draw the box as an on/off switch (class jqswitch).</summary>
            Public sliderStyle As Boolean
            Public functionToCallOnClick As String = ""

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal autoPostBack As Boolean, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.label = label
                Me.pageName = pageName
                Me.autoPostBack = autoPostBack
                Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' Builds the check box and puts its label on the side that LabelOnLeft chooses.
            ''' </summary>
            Public Function Build() As String
                ' Trim removes the trailing space left by "jqswitch " when className is empty,
                ' e.g. "jqcheckbox jqswitch".
                Dim sClass As String = Trim("jqcheckbox " & If(sliderStyle, "jqswitch ", "") & className)
                ' Carries PostAttrs even without autoPostBack, so the box still takes part when
                ' another control submits the form.
                Dim sBox As String = "<input type=""checkbox""" & CommonAttrs(id, name, sClass, "", toolTip, enabled) & " value=""checked""" &
                                     If(checked, " checked", "") & PostAttrs("check", pageName, submitForm)
                ' Only autoPostBack posts on change, after the caller's script. Otherwise the
                ' script, if any, runs on click with no post, and with neither set the box has no
                ' handler.
                If autoPostBack Then
                    sBox &= OnEvent("onchange", functionToCallOnClick)
                ElseIf functionToCallOnClick <> "" Then
                    sBox &= HtmlAttr("onclick", functionToCallOnClick)
                End If
                sBox &= ">"
                ' The label's for attribute is the box id, so clicking the label toggles the box
                ' on either side.
                If LabelOnLeft Then Return LabelTag(id, label, labelStyle) & sBox
                Return sBox & LabelTag(id, label, labelStyle)
            End Function
        End Class

        Public Class jqDropList
            Public name As String
            Public id As String
            Public pageName As String
            Public submitForm As Boolean
            ''' <summary>
            ''' Defaults to posting on every change of selection, unlike the other widgets here.
            ''' </summary>
            Public autoPostBack As Boolean = True
            Public enabled As Boolean = True
            Public style As String = ""
            Public className As String = ""
            ''' <summary>
            ''' Each Pair holds the shown text in Name and the posted value in Value.
            ''' </summary>
            Public items As New List(Of Classes.Pair)
            ''' <summary>Index into items of the selected entry; the last AddItem with selected wins.</summary>
            Public selectedItemIndex As Integer = -1

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' Items keep the order they are added in. Passing selected=True moves
            ''' selectedItemIndex to this item, even if an earlier one was selected.
            ''' </summary>
            Public Sub AddItem(ByVal text As String, ByVal value As String, Optional ByVal selected As Boolean = False)
                Dim p As New Classes.Pair
                p.Name = text
                p.Value = value
                items.Add(p)
                If selected Then selectedItemIndex = items.Count - 1
            End Sub

            Public Function Build() As String
                Dim sb As New StringBuilder("<select" & CommonAttrs(id, name, Trim("jqdroplist " & className), style, "", enabled) & PostAttrs("list", pageName, submitForm))
                ' Without autoPostBack the list posts nothing by itself. Its value only travels
                ' when another control submits the form.
                If autoPostBack Then sb.Append(OnEvent("onchange", ""))
                sb.Append(">")
                ' Compares each position with selectedItemIndex, so at most one option is written
                ' as selected. An index outside the list selects none.
                For i As Integer = 0 To items.Count - 1
                    sb.Append(OptionTag(items(i).Name, items(i).Value, i = selectedItemIndex))
                Next
                sb.Append("</select>")
                Return sb.ToString
            End Function
        End Class

        ''' <summary>
        ''' A text box that posts its text when it changes. With a dialogCaption a click asks for the
        ''' text in a dialog of that caption; editable False makes the box itself read-only.
        ''' </summary>
        Public Class jqTextBox
            ''' <summary>
            ''' Several fields are read when Build runs, so the subclass shares them through
            ''' InputTag.
            ''' </summary>
            Public name As String
            Public id As String
            Public type As String
            Public value As String
            Public pageName As String
            Public size As Integer
            Public submitForm As Boolean
            Public label As String = ""
            Public toolTip As String = ""
            Public enabled As Boolean = True
            Public editable As Boolean = True
            Public dialogCaption As String = ""

            Public Sub New(ByVal name As String, ByVal type As String, ByVal value As String, ByVal pageName As String, ByVal size As Integer, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.type = type
                Me.value = value
                Me.pageName = pageName
                Me.size = size
                Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' Shared by jqTextBox and jqTextBoxBootstrap so both write the same attributes and
            ''' differ only in class and wrapping. An empty or Nothing type becomes "text".
            ''' </summary>
            Protected Function InputTag(ByVal sClass As String) As String
                Dim sType As String = If(String.IsNullOrEmpty(type), "text", type)
                ' The value is attribute-encoded. Size is written only when above 0. A read-only
                ' box (editable False) still belongs to the form and keeps its change handler.
                Dim s As String = "<input" & HtmlAttr("type", sType) & CommonAttrs(id, name, sClass, "", toolTip, enabled) &
                                  " value=""" & HttpUtility.HtmlAttributeEncode(If(value, "")) & """" & If(size > 0, " size=""" & size.ToString & """", "") &
                                  If(editable, "", " readonly")
                ' With a caption, the kind becomes textdialog and a click also calls jqAction, so
                ' the script can ask for the text in a dialog titled by data-caption.
                If dialogCaption <> "" Then
                    s &= PostAttrs("textdialog", pageName, submitForm) & HtmlAttr("data-caption", dialogCaption) & OnEvent("onclick", "")
                Else
                    s &= PostAttrs("text", pageName, submitForm)
                End If
                ' Every text box, dialog or not, also posts when its value changes.
                Return s & OnEvent("onchange", "") & ">"
            End Function

            ''' <summary>
            ''' The label comes first and points at the box id.
            ''' </summary>
            Public Overridable Function Build() As String
                Return LabelTag(id, label) & InputTag("jqtextbox")
            End Function
        End Class

        Public Class jqTextBoxBootstrap
            Inherits jqTextBox

            Public Sub New(ByVal name As String, ByVal type As String, ByVal value As String, ByVal pageName As String, ByVal size As Integer, ByVal submitForm As Boolean)
                MyBase.New(name, type, value, pageName, size, submitForm)
            End Sub

            ''' <summary>
            ''' Same input as the base class but with class form-control in place of jqtextbox,
            ''' wrapped in a form-group div. The data-jq kind is unchanged, so the script handles
            ''' both alike.
            ''' </summary>
            Public Overrides Function Build() As String
                Return "<div class=""form-group"">" & LabelTag(id, label) & InputTag("form-control") & "</div>"
            End Function
        End Class

        ''' <summary>A time span box; posts [d.]hh:mm[:ss] as TimeSpan.Parse reads it.</summary>
        Public Class jqTimeSpanPicker
            Public name As String
            Public id As String
            Public label As String
            Public pageName As String
            Public submitForm As Boolean
            Public showDays As Boolean
            Public showSeconds As Boolean
            Public defaultTimeSpan As TimeSpan
            ''' <summary>Width of each part in characters.</summary>
            Public width As Integer

            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.label = label
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' The box is four characters per part, never fewer than 8. Examples: width 0 uses 2
            ''' and gives 8, width 3 gives 12, width 1 gives 4 and is raised to 8.
            ''' </summary>
            Public Function Build() As String
                Dim iSize As Integer = Math.Max(If(width > 0, width, 2) * 4, 8)
                ' Always enabled and without a tool tip. The placeholder matches the format
                ' FormatSpan writes, e.g. "d.hh:mm:ss" with both flags set. The value holds only
                ' digits, ".", ":" and "-".
                Return LabelTag(id, label) & "<input type=""text""" & CommonAttrs(id, name, "jqtimespan", "", "", True) &
                       " value=""" & FormatSpan(defaultTimeSpan, showDays, showSeconds) & """ size=""" & iSize.ToString & """" &
                       HtmlAttr("placeholder", If(showDays, "d.", "") & "hh:mm" & If(showSeconds, ":ss", "")) &
                       PostAttrs("timespan", pageName, submitForm) & OnEvent("onchange", "") & ">"
            End Function
        End Class

        ''' <summary>
        ''' A date box; posts the date text (several dates joined by the separator when
        ''' multipleDates is set).
        ''' </summary>
        Public Class jqDatePicker
            Public name As String
            Public id As String
            Public label As String
            Public pageName As String
            Public submitForm As Boolean
            Public separator As String
            Public allowWildcards As Boolean
            Public multipleDates As Boolean
            Public defaultDate As String = ""
            Public size As Integer
            ''' <summary>Width in characters; wins over size.</summary>
            Public width As Integer

            ''' <summary>
            ''' The separator defaults to "," and is written in data-separator even when
            ''' multipleDates is off.
            ''' </summary>
            Public Sub New(ByVal name As String, ByVal label As String, ByVal pageName As String, ByVal submitForm As Boolean, Optional ByVal separator As String = ",")
                Me.name = name
                Me.id = name
                Me.label = label
                Me.pageName = pageName
                Me.submitForm = submitForm
                Me.separator = separator
            End Sub

            Public Function Build() As String
                ' width wins over size, and 12 is used when neither is above 0. Example: width 0,
                ' size 20 gives 20; width 15, size 20 gives 15.
                Dim iSize As Integer = If(width > 0, width, If(size > 0, size, 12))
                ' defaultDate is attribute-encoded. The flags are written only when set, so their
                ' absence means single date and no wildcards.
                Return LabelTag(id, label) & "<input type=""text""" & CommonAttrs(id, name, "jqdatepicker", "", "", True) &
                       " value=""" & HttpUtility.HtmlAttributeEncode(If(defaultDate, "")) & """ size=""" & iSize.ToString & """" &
                       PostAttrs("date", pageName, submitForm) & If(multipleDates, " data-multiple=""1""", "") &
                       If(allowWildcards, " data-wildcards=""1""", "") & HtmlAttr("data-separator", separator) & OnEvent("onchange", "") & ">"
            End Function
        End Class

        ''' <summary>A path box with a Browse button that opens a file tree of the server at path.</summary>
        Public Class jqLocalFileSelector
            Public name As String
            Public id As String
            Public pageName As String
            Public submitForm As Boolean
            Public path As String = ""
            Public dialogCaption As String = ""

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' The text box always starts empty with size 40, and path goes only into the button's
            ''' data-path as the tree's starting folder. The button's id is id &amp; "_browse" and
            ''' its data-for points back at the box. The caption is HTML-encoded as the button text,
            ''' with "Browse" when empty. The box posts with kind "text" like any text box.
            ''' </summary>
            Public Function Build() As String
                Return "<input type=""text""" & CommonAttrs(id, name, "jqfileselector", "", "", True) & " value="""" size=""40""" &
                       PostAttrs("text", pageName, submitForm) & OnEvent("onchange", "") & ">" &
                       "<button type=""button""" & HtmlAttr("id", id & "_browse") & PostAttrs("file", pageName, submitForm) & HtmlAttr("data-for", id) &
                       HtmlAttr("data-path", path) & HtmlAttr("data-caption", dialogCaption) & OnEvent("onclick", "") & ">" &
                       HttpUtility.HtmlEncode(If(String.IsNullOrEmpty(dialogCaption), "Browse", dialogCaption)) & "</button>"
            End Function
        End Class

        ''' <summary>
        ''' A multiple choice list. The hidden field &lt;name&gt; holds the chosen values joined by
        ''' "|" and goes with its form; closing the list (leaving it) posts &lt;name&gt;.close=values.
        ''' </summary>
        Public Class jqMultiSelect
            Public name As String
            Public id As String
            Public pageName As String
            Public submitForm As Boolean
            Public label As String = ""
            Public width As Integer
            ''' <summary>
            ''' Each entry is {text, value, flag}, where the flag is "1" when selected and ""
            ''' otherwise.
            ''' </summary>
            Private items As New List(Of String())

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
                items.Add(New String() {text, value, If(selected, "1", "")})
            End Sub

            Public Function Build() As String
                Dim sb As New StringBuilder
                Dim lSel As New List(Of String)
                ' Collects the selected values in the order they were added. These seed the hidden
                ' field below.
                For Each it As String() In items
                    If it(2) <> "" Then lSel.Add(it(1))
                Next
                ' The label targets the visible list, whose id is "ms_" & id & "_1", not the
                ' hidden field.
                sb.Append(LabelTag("ms_" & id & "_1", label))
                ' Only this hidden field has a name, so it is the only part that goes with a
                ' submitted form. Example: values "3" and "7" selected give value="3|7"; none
                ' selected gives "".
                sb.Append("<input type=""hidden""" & HtmlAttr("id", id) & HtmlAttr("name", name) & " value=""" & HttpUtility.HtmlAttributeEncode(String.Join("|", lSel)) & """>")
                ' The list has no name attribute; data-for and data-name tie it to the hidden
                ' field. Both onchange and onblur call jqAction, so the script can update the
                ' hidden field on every change and post when the list is left.
                sb.Append("<select multiple" & HtmlAttr("id", "ms_" & id & "_1") & " class=""jqmultiselect""" & If(width > 0, " style=""width:" & width.ToString & "px;""", "") &
                          PostAttrs("multi", pageName, submitForm) & HtmlAttr("data-for", id) & HtmlAttr("data-name", name) &
                          OnEvent("onchange", "") & OnEvent("onblur", "") & ">")
                For Each it As String() In items
                    sb.Append(OptionTag(it(0), it(1), it(2) <> ""))
                Next
                sb.Append("</select>")
                Return sb.ToString
            End Function
        End Class

        ''' <summary>Radio buttons; values maps each label to the value it posts.</summary>
        Public Class jqRadioButton
            Public name As String
            Public id As String
            Public pageName As String
            Public submitForm As Boolean
            ''' <summary>
            ''' Maps each shown label to the value it posts. The buttons are written in the
            ''' dictionary's enumeration order.
            ''' </summary>
            Public values As New Dictionary(Of String, String)
            ''' <summary>The value checked (compared without case).</summary>
            Public checked As String = ""
            Public enabled As Boolean = True
            Public buttonset As Boolean = True

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            ''' <summary>
            ''' All buttons go inside a span with id id &amp; "_set". The class jqbuttonset is added
            ''' only when buttonset is True.
            ''' </summary>
            Public Function Build() As String
                Dim sb As New StringBuilder("<span" & HtmlAttr("id", id & "_set") & " class=""jqradio" & If(buttonset, " jqbuttonset", "") & """>")
                Dim i As Integer = 0
                For Each kv As KeyValuePair(Of String, String) In values
                    ' Each button's element id is id_0, id_1 and so on, counting from 0. All share
                    ' name, so the browser keeps one checked.
                    Dim sID As String = id & "_" & i.ToString
                    ' Marks a button checked when its value equals checked without regard to case,
                    ' with Nothing counted as "". data-id carries the group id, so the post names
                    ' the group and not the single button.
                    sb.Append("<input type=""radio""" & CommonAttrs(sID, name, "", "", "", enabled) & " value=""" & HttpUtility.HtmlAttributeEncode(If(kv.Value, "")) & """" &
                              If(String.Equals(If(kv.Value, ""), If(checked, ""), StringComparison.OrdinalIgnoreCase), " checked", "") &
                              HtmlAttr("data-id", id) & PostAttrs("radio", pageName, submitForm) & OnEvent("onchange", "") & ">" & LabelTag(sID, kv.Key))
                    i += 1
                Next
                sb.Append("</span>")
                Return sb.ToString
            End Function
        End Class

        ''' <summary>
        ''' Two lists, available and selected, with buttons to move items between them; the hidden
        ''' field named by id holds the selected values joined by ",".
        ''' </summary>
        Public Class jqSelector
            Public name As String
            Public id As String
            Public pageName As String
            Public submitForm As Boolean
            Public label As String = ""
            Public labelLeft As String = ""
            Public labelRight As String = ""
            ''' <summary>
            ''' When False, data-single is written so the script limits moving items into the
            ''' selected list.
            ''' </summary>
            Public allowAddingMoreSelections As Boolean = True
            ''' <summary>Post values only; otherwise text=value for each selected item.</summary>
            Public JustValues As Boolean
            ''' <summary>
            ''' Each entry is {text, value, flag}, where the flag is "1" when selected and ""
            ''' otherwise.
            ''' </summary>
            Private items As New List(Of String())

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
                items.Add(New String() {text, value, If(selected, "1", "")})
            End Sub

            Public Function Build() As String
                Dim sbAvail As New StringBuilder
                Dim sbSel As New StringBuilder
                Dim lSel As New List(Of String)
                ' Splits the items into the two lists by their flag. No option is marked selected,
                ' since a list's side shows the state.
                For Each it As String() In items
                    If it(2) <> "" Then
                        sbSel.Append(OptionTag(it(0), it(1), False))
                        ' Example: selected ("Lamp","12") and ("Fan","7") give "Lamp=12,Fan=7", or
                        ' "12,7" with JustValues.
                        lSel.Add(If(JustValues, it(1), it(0) & "=" & it(1)))
                    Else
                        sbAvail.Append(OptionTag(it(0), it(1), False))
                    End If
                Next
                ' Both move buttons share these attributes. Only data-move ("add" or "remove")
                ' tells them apart, and data-for names the hidden field to rewrite.
                Dim sMove As String = PostAttrs("selector", pageName, submitForm) & HtmlAttr("data-for", id) & If(JustValues, " data-justvalues=""1""", "") &
                                      If(allowAddingMoreSelections, "", " data-single=""1""") & OnEvent("onclick", "")
                ' The label div is written only when label is not empty. The two lists have no
                ' name, so only the hidden field travels with a form, and its posted name is id,
                ' not name.
                Return If(label = "", "", "<div class=""jqselector_label"">" & label & "</div>") &
                       "<table class=""jqselector""><tr><td>" & labelLeft & "<br><select multiple" & HtmlAttr("id", id & "_avail") & ">" & sbAvail.ToString & "</select></td>" &
                       "<td><button type=""button"" data-move=""add""" & sMove & ">&gt;&gt;</button><br><button type=""button"" data-move=""remove""" & sMove & ">&lt;&lt;</button></td>" &
                       "<td>" & labelRight & "<br><select multiple" & HtmlAttr("id", id & "_sel") & ">" & sbSel.ToString & "</select></td></tr></table>" &
                       "<input type=""hidden""" & HtmlAttr("id", id) & HtmlAttr("name", id) & " value=""" & HttpUtility.HtmlAttributeEncode(String.Join(",", lSel)) & """>"
            End Function
        End Class

        Public Class jqSlider
            Public Enum jqSliderOrientation
                horizontal = 0
                vertical = 1
            End Enum

            Public name As String
            Public id As String
            Public min As Integer
            Public max As Integer
            Public value As Integer
            Public orientation As jqSliderOrientation
            ''' <summary>Length in pixels.</summary>
            Public size As Integer
            Public pageName As String
            Public submitForm As Boolean

            Public Sub New(ByVal name As String, ByVal min As Integer, ByVal max As Integer, ByVal value As Integer, ByVal orientation As jqSliderOrientation,
                           ByVal size As Integer, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.min = min
                Me.max = max
                Me.value = value
                Me.orientation = orientation
                Me.size = size
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            Public Function Build() As String
                Dim sStyle As String = ""
                ' Size becomes the height for a vertical slider and the width for a horizontal
                ' one. 0 or less writes no size.
                If size > 0 Then sStyle = If(orientation = jqSliderOrientation.vertical, "height:", "width:") & size.ToString & "px;"
                ' The step is fixed at 1. The browser clamps a value outside min..max to that
                ' range when it renders the slider.
                Return "<input type=""range""" & CommonAttrs(id, name, If(orientation = jqSliderOrientation.vertical, "jqslider jqslider_vertical", "jqslider"), sStyle, "", True) &
                       " min=""" & min.ToString & """ max=""" & max.ToString & """ step=""1"" value=""" & value.ToString & """" &
                       PostAttrs("slider", pageName, submitForm) & OnEvent("onchange", "") & ">"
            End Function
        End Class

        ''' <summary>A colour box; posts six hex digits (RRGGBB).</summary>
        Public Class jqColorPicker
            Public name As String
            Public id As String
            Public pageName As String
            Public size As Integer
            Public value As String
            Public submitForm As Boolean

            ''' <summary>
            ''' submitForm is not set here, so it stays False unless it is assigned later.
            ''' </summary>
            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal size As Integer, ByVal value As String)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
                Me.size = size
                Me.value = value
            End Sub

            Public Function Build() As String
                ' A leading "#" is removed, so "#FF8800" and "FF8800" both give "FF8800". Nothing
                ' counts as "".
                Dim sValue As String = If(value, "").TrimStart("#"c)
                ' A non-empty value also colours a 1.5em left border as a swatch. maxlength 6
                ' keeps typed input to the six digits.
                Return "<input type=""text""" & CommonAttrs(id, name, "jqcolorpicker", If(sValue = "", "", "border-left:1.5em solid #" & sValue & ";"), "", True) &
                       " value=""" & HttpUtility.HtmlAttributeEncode(sValue) & """ maxlength=""6""" & If(size > 0, " size=""" & size.ToString & """", "") &
                       PostAttrs("color", pageName, submitForm) & OnEvent("onchange", "") & ">"
            End Function
        End Class

        ''' <summary>Head of a sliding tab: the texts shown when open (Selected) and closed.</summary>
        Public Class tabNameText
            Public Selected As String = ""
            Public Unselected As String = ""
        End Class

        ''' <summary>The tab of a jqSlidingTab; name is what it posts: name_open or name_close.</summary>
        Public Class tabContent
            ''' <summary>
            ''' Defaults to "tab", so the posted values are tab_open and tab_close unless it is
            ''' renamed.
            ''' </summary>
            Public name As String = "tab"
            ''' <summary>
            ''' When not empty, this replaces the head's default id of id &amp; "_span".
            ''' </summary>
            Public ID As String = ""
            Public tabName As New tabNameText
            Public tabContent As String = ""

            ''' <summary>
            ''' Appends raw markup; repeated calls build the content in order.
            ''' </summary>
            Public Sub AddContent(ByVal s As String)
                tabContent &= s
            End Sub
        End Class

        ''' <summary>
        ''' A tab whose head (&lt;id&gt;_span) opens and closes its content. A click posts
        ''' &lt;name&gt;=&lt;tab name&gt;_open or _close; with callGetOnOpenClose the opening also
        ''' gets the content from &lt;page&gt;?&lt;name&gt;=&lt;tab name&gt;_open into
        ''' &lt;id&gt;_content. The head texts sit in &lt;id&gt;_sel and &lt;id&gt;_unsel.
        ''' </summary>
        Public Class jqSlidingTab
            Public name As String
            Public id As String
            Public pageName As String
            Public submitForm As Boolean
            Public tab As New tabContent
            Public width As Integer
            Public callGetOnOpenClose As Boolean
            Public initiallyOpen As Boolean
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal pageName As String, ByVal submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
                Me.submitForm = submitForm
            End Sub

            Public Function Build() As String
                ' An empty Selected text falls back to Unselected, so the open head never shows
                ' blank.
                Dim sOpen As String = If(String.IsNullOrEmpty(tab.tabName.Selected), tab.tabName.Unselected, tab.tabName.Selected)
                Dim sb As New StringBuilder("<div" & HtmlAttr("id", id) & " class=""jqslidingtab""" & If(width > 0, " style=""width:" & width.ToString & "px;""", "") & ">")
                ' The head carries the click. data-for gives the outer id, from which the _sel,
                ' _unsel and _content parts are found, and data-get and data-open are written only
                ' when set.
                sb.Append("<div" & HtmlAttr("id", If(tab.ID = "", id & "_span", tab.ID)) & " class=""jqslidingtab_head""" & HtmlAttr("title", toolTip) &
                          PostAttrs("slide", pageName, submitForm) & HtmlAttr("data-for", id) & HtmlAttr("data-name", name) & HtmlAttr("data-tab", tab.name) &
                          If(callGetOnOpenClose, " data-get=""1""", "") & If(initiallyOpen, " data-open=""1""", "") & OnEvent("onclick", "") & ">")
                ' Exactly one of the two head texts starts visible: Selected when initiallyOpen is
                ' set, Unselected otherwise.
                sb.Append("<span" & HtmlAttr("id", id & "_sel") & If(initiallyOpen, "", " style=""display:none;""") & ">" & sOpen & "</span>")
                sb.Append("<span" & HtmlAttr("id", id & "_unsel") & If(initiallyOpen, " style=""display:none;""", "") & ">" & tab.tabName.Unselected & "</span>")
                sb.Append("</div>")
                ' The content starts hidden unless initiallyOpen is set, matching the head texts
                ' above.
                sb.Append("<div" & HtmlAttr("id", id & "_content") & " class=""jqslidingtab_content""" & If(initiallyOpen, "", " style=""display:none;""") & ">" & tab.tabContent & "</div>")
                sb.Append("</div>")
                Return sb.ToString
            End Function
        End Class

        ''' <summary>One page of a jqTabs; its content div gets tabDIVID (spaces as "_").</summary>
        Public Class Tab
            Public tabTitle As String = ""
            Public tabDIVID As String = ""
            Public tabContent As String = ""
        End Class

        ''' <summary>
        ''' Tabbed pages; defaultTab (a div id) is shown first, else the first tab. With
        ''' postOnTabClick a click posts id=&lt;tabDIVID&gt;.
        ''' </summary>
        Public Class jqTabs
            Public name As String
            Public id As String
            Public pageName As String
            Public tabs As New List(Of Tab)
            Public postOnTabClick As Boolean
            Public defaultTab As String = ""

            ''' <summary>
            ''' No submitForm here. Tab posts never send the form (PostAttrs with False below).
            ''' </summary>
            Public Sub New(ByVal name As String, ByVal pageName As String)
                Me.name = name
                Me.id = name
                Me.pageName = pageName
            End Sub

            Public Function Build() As String
                ' Falls back to the first tab. Spaces in defaultTab become "_" to match DivID, and
                ' case is ignored, e.g. "Day View" matches tabDIVID "day view". When several tabs
                ' match, the last one wins.
                Dim iShow As Integer = 0
                For i As Integer = 0 To tabs.Count - 1
                    If Not String.IsNullOrEmpty(defaultTab) AndAlso String.Equals(DivID(tabs(i)), defaultTab.Replace(" ", "_"), StringComparison.OrdinalIgnoreCase) Then iShow = i
                Next
                Dim sbHead As New StringBuilder("<ul class=""jqtabs_nav"">")
                Dim sbBody As New StringBuilder
                For i As Integer = 0 To tabs.Count - 1
                    Dim sDiv As String = DivID(tabs(i))
                    ' The link's href is "#" plus the panel id, and its own id is that panel id &
                    ' "_tab". data-post is written only with postOnTabClick, so without it a click
                    ' just switches panels.
                    sbHead.Append("<li" & If(i = iShow, " class=""selected""", "") & "><a href=""#" & HttpUtility.HtmlAttributeEncode(sDiv) & """" & HtmlAttr("id", sDiv & "_tab") &
                                  HtmlAttr("data-id", sDiv) & HtmlAttr("data-for", id) & PostAttrs("tab", pageName, False) & If(postOnTabClick, " data-post=""1""", "") &
                                  OnEvent("onclick", "") & ">" & tabs(i).tabTitle & "</a></li>")
                    ' Only the chosen panel starts visible. With no tabs, the result is an empty
                    ' nav list inside the outer div.
                    sbBody.Append("<div" & HtmlAttr("id", sDiv) & " class=""jqtabs_panel""" & If(i = iShow, "", " style=""display:none;""") & ">" & tabs(i).tabContent & "</div>")
                Next
                sbHead.Append("</ul>")
                Return "<div" & HtmlAttr("id", id) & " class=""jqtabs"">" & sbHead.ToString & sbBody.ToString & "</div>"
            End Function

            ''' <summary>
            ''' Nothing becomes "", and spaces become "_" so the id stays one word.
            ''' </summary>
            Private Shared Function DivID(ByVal t As Tab) As String
                Return If(t.tabDIVID, "").Replace(" ", "_")
            End Function
        End Class

        ''' <summary>Small hint: the image (or a "?") with the tool tip as its title.</summary>
        Public Class jqToolTip
            Public toolTip As String
            Public image As String = ""

            Public Sub New(ByVal toolTip As String)
                Me.toolTip = toolTip
            End Sub

            ''' <summary>
            ''' An image wins and is written even with an empty tool tip, with backslashes turned
            ''' into "/". With no image and no tool tip nothing is written.
            ''' </summary>
            Public Function Build() As String
                If Not String.IsNullOrEmpty(image) Then Return "<img class=""jqtooltip""" & HtmlAttr("src", image.Replace("\", "/")) & HtmlAttr("title", toolTip) & HtmlAttr("alt", toolTip) & " border=""0"">"
                If String.IsNullOrEmpty(toolTip) Then Return ""
                Return "<span class=""jqtooltip""" & HtmlAttr("title", toolTip) & ">?</span>"
            End Function
        End Class

        ''' <summary>
        ''' Covers the page with a wait message while it loads url into this div (the Energy page
        ''' loads its real content so).
        ''' </summary>
        Public Class jqBlockUI
            Public url As String
            Public pageName As String
            Public message As String

            Public Sub New(ByVal url As String, ByVal pageName As String, ByVal message As String)
                Me.url = url
                Me.pageName = pageName
                Me.message = message
            End Sub

            ''' <summary>Script that covers the page with a message (the page script's blockUI).</summary>
            Public Shared Function functionDisplayMessage(ByVal sMessage As String) As String
                ' The message is HTML-encoded first so it shows as text inside the h2, then
                ' JavaScript-encoded because it sits in a single-quoted script string. Example: "A
                ' & B" ends up as A &amp; B inside the string. Meant to be passed as a button's
                ' functionToCallOnClick.
                Return "$.blockUI({ message: '<h2>" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(If(sMessage, ""))) & "</h2>' });"
            End Function

            Public Function Build() As String
                ' The id is built from the page name, so one block per page. A Nothing page name
                ' gives "_blockui".
                Dim sID As String = If(pageName, "") & "_blockui"
                ' The inline script calls jqAction on the div as soon as it is parsed, so the page
                ' script must already be loaded. The message is written as markup, with
                ' "Loading..." when empty.
                Return "<div" & HtmlAttr("id", sID) & " class=""jqblockui""" & PostAttrs("blockui", pageName, False) & HtmlAttr("data-url", url) & ">" &
                       If(String.IsNullOrEmpty(message), "Loading...", message) & "</div>" &
                       "<script type=""text/javascript"">jqAction(document.getElementById('" & HttpUtility.JavaScriptStringEncode(sID) & "'));</script>"
            End Function
        End Class

        Public Class jqSpinner
            Public name As String
            Public Message As String
            Public imagePath As String

            Public Sub New(ByVal name As String, ByVal Message As String, ByVal imagePath As String)
                Me.name = name
                Me.Message = Message
                Me.imagePath = imagePath
            End Sub

            Public Function Build() As String
                ' A visible marker. Unlike jqButton, imagePath is used as it is, without turning
                ' backslashes into "/".
                Return "<span" & HtmlAttr("id", name) & " class=""jqspinner"">" & If(String.IsNullOrEmpty(imagePath), "", "<img" & HtmlAttr("src", imagePath) & " border=""0""> ") & Message & "</span>"
            End Function
        End Class

        ''' <summary>A hidden busy marker that the page script shows while a post is running.</summary>
        Public Class jqDynSpinner
            Public name As String
            Public left As Integer

            Public Sub New(ByVal name As String)
                Me.name = name
            End Sub

            Public Function Build() As String
                ' Starts hidden and absolutely placed, with data-jq="spinner" so the script can
                ' find it. left is written only when above 0.
                Return "<div" & HtmlAttr("id", name) & " class=""jqdynspinner"" data-jq=""spinner"" style=""display:none;position:absolute;" &
                       If(left > 0, "left:" & left.ToString & "px;", "") & """>Working...</div>"
            End Function
        End Class

        ''' <summary>A progress bar 0..100; the page command propertySet "progressbar=N" moves it.</summary>
        Public Class jqProgressBar
            Public name As String
            Public value As Integer
            Public className As String = ""

            Public Sub New(ByVal name As String, ByVal value As Integer)
                Me.name = name
                Me.value = value
            End Sub

            Public Function Build() As String
                ' The maximum is fixed at 100. The browser treats a value above max as max and a
                ' negative one as 0.
                Return "<progress" & HtmlAttr("id", name) & HtmlAttr("class", Trim("jqprogressbar " & className)) & " max=""100"" value=""" & value.ToString & """></progress>"
            End Function
        End Class

        Public Class jqScrollingRegion
            Public name As String
            Public className As String = ""
            Public width As Integer
            Public content As String = ""

            Public Sub New(ByVal name As String)
                Me.name = name
            End Sub

            Public Function Build() As String
                ' Always scrolls with overflow:auto. width is written only when above 0, and
                ' content is inserted as raw markup.
                Return "<div" & HtmlAttr("id", name) & HtmlAttr("class", Trim("jqscrollingregion " & className)) &
                       " style=""overflow:auto;" & If(width > 0, "width:" & width.ToString & "px;", "") & """>" & content & "</div>"
            End Function
        End Class

        ''' <summary>A link (label) that shows overlayHTML over the page, and hides it again.</summary>
        Public Class jqOverlay
            Public name As String
            Public pageName As String
            Public submitForm As Boolean
            Public className As String
            Public label As String = ""
            Public toolTip As String = ""
            Public overlayHTML As String = ""

            ''' <summary>
            ''' className may be left as "" or Nothing. Concatenating Nothing gives "", so the class
            ''' becomes just "jqoverlay".
            ''' </summary>
            Public Sub New(ByVal name As String, ByVal pageName As String, Optional ByVal submitForm As Boolean = False, Optional ByVal className As String = "")
                Me.name = name
                Me.pageName = pageName
                Me.submitForm = submitForm
                Me.className = className
            End Sub

            Public Function Build() As String
                ' The link's data-for names the overlay div (name & "_overlay"), which starts
                ' hidden. The link uses data-jq="overlay" directly, without PostAttrs, so it
                ' carries no data-page or data-submit.
                Return "<a href=""#""" & HtmlAttr("id", name) & HtmlAttr("title", toolTip) & " data-jq=""overlay""" & HtmlAttr("data-for", name & "_overlay") & OnEvent("onclick", "") & ">" & label & "</a>" &
                       "<div" & HtmlAttr("id", name & "_overlay") & HtmlAttr("class", Trim("jqoverlay " & className)) & " style=""display:none;"">" & overlayHTML & "</div>"
            End Function
        End Class

    End Class

End Namespace

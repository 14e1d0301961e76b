' Implements the scheduler action that sends an email, and stores its To, CC, BCC, From, subject,
' body and attachment for the event engine. BuildUI writes the HTML editor for those fields.
' ProcessPostUI parses each jQuery post back into the fields and into the text-box/drop-list
' flags, which the next BuildUI call reads and adjusts. FormatUI and FormatUIBS write read-only
' summaries, and ActionConfigured decides whether the action is ready. Where an action field is
' blank, the global defaults gSMTPTo, gSMTPDefSubj and gSMTPDefMess stand in for display and for
' the configured check.
Imports System.Text
Imports System.Web
Imports System.Collections.Specialized
Imports System.Runtime.Serialization
Imports Scheduler.clsJQuery
Imports HomeSeerAPI

''' <summary>
''' Serializable, so every instance field below is saved with the event, including the display flags
''' and the Misc bits.
''' </summary>
<Serializable()> Public Class EvACT_SEND_EMAIL
    Implements EvAct_BASE    ' for Action classes

    Dim mvarevref As Integer
    Dim mvaraction_order As Integer
    Dim mvarTriggerGroupID As Short
    Dim mvarActionAdvanced As Boolean
    ''' <summary>
    ''' Bit set of evActMISC flags, read and changed through MiscCheck, Misc_Set, Misc_Clear and the
    ''' Misc property.
    ''' </summary>
    Dim mvar_aMisc As UInt32

    ''' <summary>
    ''' True shows a free text box for the To address instead of a drop list; BuildUI forces it True
    ''' when there is no address list or the stored address is not in it, and ProcessPostUI clears
    ''' it before each post.
    ''' </summary>
    Dim email_to_textbox As Boolean = False
    ''' <summary>
    ''' Set by a post of the "Show List" checkbox and consumed once by the next BuildUI, which then
    ''' switches back to the drop list if the address list has entries; the CC and BCC pairs below
    ''' work the same way.
    ''' </summary>
    Dim email_to_textbox_reset As Boolean = False
    Dim email_to_textbox_CC As Boolean = False
    Dim email_to_textbox_CC_reset As Boolean = False
    Dim email_to_textbox_BCC As Boolean = False
    Dim email_to_textbox_BCC_reset As Boolean = False

    ''' <summary>
    ''' Field initializers do not run when the binary formatter rebuilds the object, and data saved
    ''' before version 2 lacks these fields, so they can arrive as Nothing; the methods below
    ''' replace Nothing with "" before trimming.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public email_subject As String = ""
    <OptionalField(VersionAdded:=2)> Public email_body As String = ""
    <OptionalField(VersionAdded:=2)> Public email_attachment As String = ""
    <OptionalField(VersionAdded:=2)> Public email_to As String = ""
    <OptionalField(VersionAdded:=2)> Public email_from As String = ""
    <OptionalField(VersionAdded:=2)> Public email_cc As String = ""
    <OptionalField(VersionAdded:=2)> Public email_bcc As String = ""

    Private mvarMessage As String = ""      'holds a string set and read by the web control - not saved between show calls of the UI

    ''' <summary>
    ''' Kept out of the JSON, so a value set by the web control is not stored with the action.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' Normalises Nothing on read as well as on write, because a deserialized instance can
            ' hold Nothing here despite the initializer.
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property

    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Send an Email"
        End Get
    End Property

    ''' <summary>
    ''' Any nonzero result of the bitwise And counts as True; for example, with Misc holding 5 (bits
    ''' 1 and 4) and a check for 4, the And gives 4, so the flag is reported as set.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) Then Return (True) Else Return (False)
    End Function

    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or adds the given bits and leaves every other bit as it was, so setting a flag twice has
        ' no further effect.
        mvar_aMisc = (mvar_aMisc Or Misc)
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not removes only the given bits; clearing a bit that is not set changes nothing.
        mvar_aMisc = (mvar_aMisc And Not Misc)
    End Sub

    Public Property Misc As UInteger Implements EvAct_BASE.Misc
        Get
            Return (mvar_aMisc)
        End Get
        Set(ByVal Value As UInteger)
            mvar_aMisc = Value
        End Set
    End Property

    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            Return (mvarevref)
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property

    ''' <summary>
    ''' With Json.NET's IgnoreAndPopulate, an order of 0 is left out of the JSON and filled back in
    ''' as 0 when the property is missing.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return (mvaraction_order)
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property

    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return (ACTION_TYPE.ACTION_SEND_EMAIL)
        End Get
    End Property

    Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True     'hard coded to TRUE, all events open in the trigger advanced mode
        End Get
        Set(value As Boolean)
            'does nothing
        End Set
    End Property

    ''' <summary>
    ''' Besides returning the result, this getter sets or clears the ACTION_CONFIGURED bit in Misc,
    ''' so reading it also updates the stored state.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            'returns True if the trigger is configured and ready to fire or be executed
            Dim Result As Boolean = True

            ' A blank action address is allowed as long as the global default To address is set;
            ' only both blank makes the action unconfigured.
            If email_to Is Nothing Then email_to = ""
            If gSMTPTo Is Nothing Then gSMTPTo = ""

            'EMAIL TO
            If String.IsNullOrEmpty(email_to.Trim) AndAlso String.IsNullOrEmpty(gSMTPTo.Trim) Then Result = False

            'SUBJECT
            If email_subject Is Nothing Then email_subject = ""
            ' As with the address, a blank subject is acceptable when the global default subject
            ' is set.
            If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
            If String.IsNullOrEmpty(email_subject.Trim()) AndAlso String.IsNullOrEmpty(gSMTPDefSubj.Trim) Then Result = False

            'MESSAGE
            If email_body Is Nothing Then email_body = ""
            ' The body is normalised but never checked, so an empty message does not make the
            ' action unconfigured.
            If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""

            'ATTACHMENT
            If email_attachment Is Nothing Then email_attachment = ""
            If String.IsNullOrEmpty(email_attachment.Trim()) = False Then
                ' An attachment is optional. Once one is set, its trimmed path must name an
                ' existing file, as stored or with gExePath in front, as the sender looks for it.
                If IO.File.Exists(email_attachment.Trim) = False AndAlso IO.File.Exists(gExePath & email_attachment.Trim) = False Then Result = False
            End If

            ' Keeps the Misc bit in step with the answer each time the property is read.
            If Result Then Misc_Set(evActMISC.ACTION_CONFIGURED) Else Misc_Clear(evActMISC.ACTION_CONFIGURED)
            Return (Result)
        End Get
    End Property

    ''' <summary>
    ''' Builds the editor as one HTML table. The To row is either a jqTextBox or a jqDropList,
    ''' depending on email_to_textbox after it has been adjusted against the address list and the
    ''' pending reset flags; then come CC, BCC and From rows, subject, body text area, a Save button
    ''' and the attachment selector. Any exception is logged and its message is returned inside the
    ''' HTML.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder
        Try
            stb.Append(HTML_StartTable(0, 0, 75))
            stb.Append(HTML_StartRow)

            ' Fields and globals may be Nothing after deserialization; replacing them with "" lets
            ' the Trim and ToLower calls below run without a null check each time.
            If email_to Is Nothing Then email_to = ""
            If email_from Is Nothing Then email_from = ""
            If gSMTPTo Is Nothing Then gSMTPTo = ""
            If email_cc Is Nothing Then email_cc = ""
            If email_bcc Is Nothing Then email_bcc = ""

            Dim sText As String = ""
            Dim chkbox_name As String = ""
            Dim EmailToList As SortedList = Nothing
            Dim data_value As Object = Nothing
            ' Get_Email_To returns Nothing, so here the list checks below see no entries and all
            ' three address flags are set to show text boxes.
            EmailToList = Get_Email_To()

            ' Stays False both for a missing list and for an empty one.
            Dim EmailToListPopulated As Boolean = False
            If EmailToList IsNot Nothing Then
                If EmailToList.Count > 0 Then
                    EmailToListPopulated = True
                Else
                    EmailToListPopulated = False
                End If
            End If
            ' With nothing to choose from, every address row must be a text box.
            If EmailToListPopulated = False Then
                email_to_textbox = True
                email_to_textbox_CC = True
                email_to_textbox_BCC = True
            End If

            Dim EmailTo_Found As Boolean = False
            Dim EmailCC_Found As Boolean = False
            Dim EmailBCC_Found As Boolean = False
            Dim Email_GSMTPTo_Found As Boolean = False
            If EmailToList IsNot Nothing Then
                If EmailToList.Count > 0 Then

                    For i = 0 To EmailToList.Count - 1
                        data_value = EmailToList.GetByIndex(i)
                        If data_value Is Nothing Then Continue For
                        Try
                            sText = data_value.ToString
                        Catch ex As Exception
                            Continue For
                        End Try
                        If sText Is Nothing Then Continue For
                        If String.IsNullOrEmpty(sText.Trim) Then Continue For

                        If String.IsNullOrEmpty(email_to.Trim) = False Then
                            If sText.Trim.ToLower = email_to.Trim.ToLower Then EmailTo_Found = True
                        End If
                        If String.IsNullOrEmpty(email_cc.Trim) = False Then
                            If sText.Trim.ToLower = email_cc.Trim.ToLower Then EmailCC_Found = True
                        End If
                        If String.IsNullOrEmpty(email_bcc.Trim) = False Then
                            If sText.Trim.ToLower = email_bcc.Trim.ToLower Then EmailBCC_Found = True
                        End If

                        If String.IsNullOrEmpty(gSMTPTo.Trim) = False Then
                            If sText.Trim.ToLower = gSMTPTo.Trim.ToLower Then Email_GSMTPTo_Found = True
                        End If

                        ' Stops scanning early only when all four addresses have been found;
                        ' otherwise the whole list is read.
                        If EmailTo_Found = True And EmailCC_Found = True And EmailBCC_Found = True And Email_GSMTPTo_Found = True Then Exit For

                    Next i

                    ' An address that is not in the list can only be shown in a text box,
                    ' otherwise the drop list would lose it.
                    If EmailTo_Found = False Then
                        email_to_textbox = True
                    End If
                    If EmailCC_Found = False Then
                        email_to_textbox_CC = True
                    End If
                    If EmailBCC_Found = False Then
                        email_to_textbox_BCC = True
                    End If
                End If
            End If

            ' The reset request is cleared even when the list is empty, so it applies to one
            ' BuildUI call only; it turns the text box off only when there is a list to return to.
            If email_to_textbox_reset = True Then
                email_to_textbox_reset = False
                If EmailToListPopulated = True Then
                    email_to_textbox = False
                End If
            End If
            If email_to_textbox_CC_reset = True Then
                email_to_textbox_CC_reset = False
                If EmailToListPopulated = True Then
                    email_to_textbox_CC = False
                End If
            End If
            If email_to_textbox_BCC_reset = True Then
                email_to_textbox_BCC_reset = False
                If EmailToListPopulated = True Then
                    email_to_textbox_BCC = False
                End If
            End If
            If email_to_textbox = True Then
                ' The text box shows the action's own address, or the global default To address
                ' when that is blank, so a saved post of the box copies the default into email_to.
                Dim jqTextBox_EmailTo = New jqTextBox("EmailTo" & sUnique, "text", IIf(String.IsNullOrEmpty(email_to.Trim) = True, gSMTPTo, email_to), "Events", 40, True)
                jqTextBox_EmailTo.dialogCaption = "Email To"
                jqTextBox_EmailTo.toolTip = "Enter ; between multiple addresses"
                stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                stb.Append("To:")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
                stb.Append(jqTextBox_EmailTo.Build)

                ' The "Show List" checkbox is offered only when there is a list to return to;
                ' posting it checked sets email_to_textbox_reset.
                If EmailToList IsNot Nothing Then
                    If EmailToList.Count > 0 Then
                        Dim jqCB_EmailTo_Reset As New jqCheckBox("Reset" & sUnique, "", "Events", True, True)
                        jqCB_EmailTo_Reset.checked = False
                        stb.Append(jqCB_EmailTo_Reset.Build & "Show List")
                    End If
                End If

                stb.Append("</td>")

                stb.Append("</tr>" & vbCrLf)

            Else
                ' The drop list starts with a blank item, selected by default, and an "(Enter An
                ' Address)" item whose value "-1" makes ProcessPostUI switch this row to a text
                ' box.
                Dim jqDropList_EmailTo As New jqDropList("EmailTo" & sUnique, "Events", True)
                jqDropList_EmailTo.AddItem(" ", " ", True)
                jqDropList_EmailTo.AddItem("(Enter An Address)", "-1", False)
                ' The default To address is offered as its own item, selected when the list search
                ' matched it.
                If String.IsNullOrEmpty(gSMTPTo.Trim) = False Then
                    jqDropList_EmailTo.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, Email_GSMTPTo_Found)
                End If

                For i = 0 To EmailToList.Count - 1
                    data_value = EmailToList.GetByIndex(i)
                    If data_value Is Nothing Then Continue For
                    Try
                        sText = data_value.ToString
                    Catch ex As Exception
                        Continue For
                    End Try
                    If sText Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sText.Trim) Then Continue For
                    chkbox_name = EmailToList.GetKey(i).ToString
                    ' Each list entry shows its key as the label and its value as the posted
                    ' address; the entry whose value matches email_to, ignoring case and spaces,
                    ' is selected.
                    jqDropList_EmailTo.AddItem(chkbox_name, sText, IIf(sText.Trim.ToLower = email_to.Trim.ToLower, True, False))
                Next i
                stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                stb.Append("To:")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
                stb.Append(jqDropList_EmailTo.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            ' The ActionAdvancedMode setter ignores its value, so this line does not change what
            ' the getter returns.
            If String.IsNullOrEmpty(email_cc.Trim) = False Or String.IsNullOrEmpty(email_bcc.Trim) = False Then ActionAdvancedMode = True


            ' ActionAdvancedMode always reads True, so the CC, BCC and From rows are built on
            ' every call.
            If ActionAdvancedMode = True Then
                ' CC follows the same text box or drop list choice as To, driven by
                ' email_to_textbox_CC and its reset flag.
                If email_to_textbox_CC = True Then
                    Dim jqTextBox_EmailToCC = New jqTextBox("EmailToCC" & sUnique, "text", email_cc.Trim, "Events", 40, True)
                    jqTextBox_EmailToCC.dialogCaption = "To CC"
                    stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("CC:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(jqTextBox_EmailToCC.Build)

                    If EmailToList IsNot Nothing Then
                        If EmailToList.Count > 0 Then
                            Dim jqCB_EmailTo_CC_Reset As New jqCheckBox("ResetCC" & sUnique, "", "Events", True, True)
                            jqCB_EmailTo_CC_Reset.checked = False
                            stb.Append(jqCB_EmailTo_CC_Reset.Build & "Show List")
                        End If
                    End If

                    stb.Append("</td>")

                    stb.Append("</tr>" & vbCrLf)
                Else
                    ' In the CC drop list, the default To address item is selected from the To
                    ' search result, and the list entry whose value matches email_cc is selected.
                    Dim jqDropList_EmailToCC As New jqDropList("EmailToCC" & sUnique, "Events", True)
                    jqDropList_EmailToCC.AddItem(" ", " ", True)
                    jqDropList_EmailToCC.AddItem("(Enter An Address)", "-1", False)
                    If String.IsNullOrEmpty(gSMTPTo.Trim) = False Then
                        jqDropList_EmailToCC.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, Email_GSMTPTo_Found)
                    End If

                    For i = 0 To EmailToList.Count - 1
                        data_value = EmailToList.GetByIndex(i)
                        If data_value Is Nothing Then Continue For
                        Try
                            sText = data_value.ToString
                        Catch ex As Exception
                            Continue For
                        End Try
                        If sText Is Nothing Then Continue For
                        If String.IsNullOrEmpty(sText.Trim) Then Continue For
                        chkbox_name = EmailToList.GetKey(i).ToString
                        jqDropList_EmailToCC.AddItem(chkbox_name, sText, IIf(sText.Trim.ToLower = email_cc.Trim.ToLower, True, False))
                    Next i
                    stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("CC:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(jqDropList_EmailToCC.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                End If

                ' BCC repeats the CC logic with its own flags and the "ResetBCC" checkbox.
                If email_to_textbox_BCC = True Then
                    Dim jqTextBox_EmailToBCC = New jqTextBox("EmailToBCC" & sUnique, "text", email_bcc.Trim, "Events", 40, True)
                    jqTextBox_EmailToBCC.dialogCaption = "To BCC"
                    stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("BCC:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(jqTextBox_EmailToBCC.Build)

                    If EmailToList IsNot Nothing Then
                        If EmailToList.Count > 0 Then
                            Dim jqCB_EmailTo_BCC_Reset As New jqCheckBox("ResetBCC" & sUnique, "", "Events", True, True)
                            jqCB_EmailTo_BCC_Reset.checked = False
                            stb.Append(jqCB_EmailTo_BCC_Reset.Build & "Show List")
                        End If
                    End If

                    stb.Append("</td>")

                    stb.Append("</tr>" & vbCrLf)
                Else
                    ' As for CC, the default To item takes its selection from the To search, and
                    ' the list entry matching email_bcc is selected.
                    Dim jqDropList_EmailToBCC As New jqDropList("EmailToBCC" & sUnique, "Events", True)
                    jqDropList_EmailToBCC.AddItem(" ", " ", True)
                    jqDropList_EmailToBCC.AddItem("(Enter An Address)", "-1", False)
                    If String.IsNullOrEmpty(gSMTPTo.Trim) = False Then
                        jqDropList_EmailToBCC.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, Email_GSMTPTo_Found)
                    End If

                    For i = 0 To EmailToList.Count - 1
                        data_value = EmailToList.GetByIndex(i)
                        If data_value Is Nothing Then Continue For
                        Try
                            sText = data_value.ToString
                        Catch ex As Exception
                            Continue For
                        End Try
                        If sText Is Nothing Then Continue For
                        If String.IsNullOrEmpty(sText.Trim) Then Continue For
                        chkbox_name = EmailToList.GetKey(i).ToString
                        jqDropList_EmailToBCC.AddItem(chkbox_name, sText, IIf(sText.Trim.ToLower = email_bcc.Trim.ToLower, True, False))
                    Next i

                    stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                    stb.Append("BCC:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
                    stb.Append(jqDropList_EmailToBCC.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                End If

            End If

            If ActionAdvancedMode = True Then
                stb.Append(HTML_StartRow)
                ' A blank From is stored as blank; the tooltip tells the user that blank means the
                ' default sender from setup.
                Dim jqTextBox_EmailFrom = New jqTextBox("EmailFrom" & sUnique, "text", email_from, "Events", 40, True)
                jqTextBox_EmailFrom.dialogCaption = "From address"
                jqTextBox_EmailFrom.toolTip = "Email From, leave blank to use default from setup, CAUTION: many ISP's will not allow random from addresses!"
                stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
                stb.Append("From:")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
                stb.Append(jqTextBox_EmailFrom.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If


            'EMAIL SUBJECT
            stb.Append(HTML_StartRow)

            If email_subject Is Nothing Then email_subject = ""
            If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
            ' Like the To box, the subject box shows the global default subject when the action's
            ' own subject is blank.
            Dim jqTextBox_Subject = New jqTextBox("EmailSubject" & sUnique, "text", IIf(String.IsNullOrEmpty(email_subject.Trim), gSMTPDefSubj, email_subject), "Events", 80, True)
            jqTextBox_Subject.dialogCaption = "Subject"

            stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append("Subject:")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
            stb.Append(jqTextBox_Subject.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            'EMAIL MESSAGE
            stb.Append(HTML_StartRow)

            If email_body Is Nothing Then email_body = ""
            If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""

            stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append("Message:")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
            ' The text area holds the default message when the body is blank, so posting it
            ' unchanged stores the default text as email_body.
            stb.Append(FormTextArea("", "EmailBody" & sUnique, IIf(String.IsNullOrEmpty(email_body.Trim), gSMTPDefMess, email_body), 20, 80, False))

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            'EMAIL MESSAGE SAVE BUTTON
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append(AddNBSP(1))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
            ' Its post is handled as a no-op in ProcessPostUI; it exists to send a post so the
            ' page refreshes with the text area's current contents.
            Dim jqButton_MessSave As New clsJQuery.jqButton("SaveBody" & sUnique, "Save Message", "Events", True)
            stb.Append(jqButton_MessSave.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            'EMAIL ATTACHMENT
            stb.Append(HTML_StartRow)

            If email_attachment Is Nothing Then email_attachment = ""

            ' The file browser starts at "/"; the chosen path is posted as "EmailAttach" and
            ' stored by ProcessPostUI with a leading slash.
            Dim jqFileSelect_EmailAttachment = New jqLocalFileSelector("EmailAttach" & sUnique, "Events", True)
            jqFileSelect_EmailAttachment.path = "/"
            jqFileSelect_EmailAttachment.dialogCaption = "Browse"

            stb.Append(HTML_StartCell("", 4, HTML_Align.RIGHT, True))
            stb.Append("Attach File:")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("", 26, HTML_Align.LEFT, True))
            stb.Append(jqFileSelect_EmailAttachment.Build)
            ' The current attachment is HTML-encoded because it is user-chosen text placed into
            ' the page.
            If String.IsNullOrEmpty(email_attachment.Trim) = False Then
                stb.Append(AddNBSP(4) & "Currently: " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment) & "</font>")
            End If

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            ' The table is closed before the optional advanced-mode button so the button is not
            ' placed inside the table.
            stb.Append("</table>" & vbCrLf & vbCrLf)    ' close the table in case the advanced mode button was displayed

            If ActionAdvancedMode = False Then    ' show the advanced mode button
                stb.Append("<br>" & vbCrLf)
                stb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
            End If

        Catch ex As Exception
            ' A failure is both logged to the monitor and returned as page text, so the editor
            ' shows the error instead of a blank area.
            WriteMon("Error", "Exception in Send E-Mail Action/Build UI: " & ex.Message)
            stb.Append("Exception in Send E-Mail Action/Build UI: " & ex.Message)
        End Try

        Return (stb.ToString)
    End Function

    ''' <summary>
    ''' Handles one jQuery post: Data is a query string, and each key is decoded by
    ''' Util_Get_Control_Info into a control name and an owner ID. Only keys for this ActionID are
    ''' applied, to the email fields or to the text-box and reset flags that the next BuildUI reads.
    ''' The returned text is empty on success and holds the error message after an exception.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' jQuery used

        ' handle web control (jQuery) changes
        ' all (most) good examples use jQuery controls, each posts back immediately upon the change
        Dim parts As NameValueCollection
        Dim RetStr As New StringBuilder

        ' An empty post changes nothing, including the text-box flags.
        If StringIsNullOrEmpty(Data) Then  ' nothing selected, go back
            Return ("")
        End If

        ' Text boxes are cleared on every post and only a "-1" choice below turns one back on;
        ' BuildUI then sets them again for any address that the list does not contain.
        email_to_textbox = False
        email_to_textbox_CC = False
        email_to_textbox_BCC = False

        Try
            ' ParseQueryString URL-decodes the keys and values, so addresses and paths arrive as
            ' typed.
            parts = HttpUtility.ParseQueryString(Data)

            If parts IsNot Nothing Then
                If parts.Count > 0 Then

                    Dim i As Integer
                    Dim pName As String
                    Dim pValue As String
                    Dim EWCI As eventsPageBuilder.EventWebControlInfo
                    Dim Name_or_ID As String    'name of the web control minus the unique ID portion at the end

                    For i = 0 To parts.Count - 1
                        pName = parts.GetKey(i)
                        pValue = parts(pName).Trim
                        If StringIsNullOrEmpty(pName) Then Continue For
                        If pName.Trim = "id" Then Continue For  'targets the page
                        ' Control names carry a unique suffix; the decoder splits it into the base
                        ' name compared below and the ID of the trigger or action that owns the
                        ' control.
                        EWCI = eventsPageBuilder.Util_Get_Control_Info(pName.Trim)
                        If EWCI.Decoded = False Then Continue For
                        ' Several actions can share one page, so posts from another action's
                        ' controls are ignored here.
                        If EWCI.TriggerORActionID <> ActionID Then Continue For   'skip, not for this action

                        Name_or_ID = EWCI.Name_or_ID

                        Select Case Name_or_ID
                            Case "EmailFrom"
                                If pValue Is Nothing Then pValue = ""
                                email_from = pValue.Trim

                            Case "EmailTo"
                                If pValue Is Nothing Then pValue = ""
                                ' "-1" is the value of the "(Enter An Address)" drop list item; it
                                ' switches the row to a text box and leaves the stored address
                                ' untouched.
                                If pValue.Trim = "-1" Then
                                    email_to_textbox = True
                                Else
                                    email_to = pValue.Trim
                                End If

                            Case "Reset"
                                ' Only a checked box sets a reset flag; an unchecked post leaves
                                ' the flag as it is.
                                If pValue.Trim.ToLower = "checked" Then
                                    email_to_textbox_reset = True
                                Else
                                End If

                            Case "EmailToCC"
                                If pValue Is Nothing Then pValue = ""
                                If pValue.Trim = "-1" Then
                                    email_to_textbox_CC = True
                                Else
                                    email_cc = pValue.Trim
                                End If

                            Case "ResetCC"
                                If pValue.Trim.ToLower = "checked" Then
                                    email_to_textbox_CC_reset = True
                                Else
                                End If

                            Case "EmailToBCC"
                                If pValue Is Nothing Then pValue = ""
                                If pValue.Trim = "-1" Then
                                    email_to_textbox_BCC = True
                                Else
                                    email_bcc = pValue.Trim
                                End If

                            Case "ResetBCC"
                                If pValue.Trim.ToLower = "checked" Then
                                    email_to_textbox_BCC_reset = True
                                Else
                                End If

                            ' Subject and body are stored as trimmed, which may be empty; the
                            ' blank case falls back to the global defaults at display time.
                            Case "EmailSubject"
                                email_subject = pValue

                            Case "EmailBody"
                                email_body = pValue

                            Case "SaveBody"
                                'a button was hit from the web page
                                'does nothing, just refreshes the page with the created text area contents available already for an update

                            Case "EmailAttach"
                                ' A leading "/" is added when missing, so "html/a.txt" becomes
                                ' "/html/a.txt" before FixPath rewrites it; the stored path is
                                ' later tested both as given and with gExePath in front.
                                If pValue.Trim.StartsWith("/") Then
                                    email_attachment = pValue.Trim
                                Else
                                    email_attachment = "/" & pValue.Trim
                                End If
                                email_attachment = FixPath(email_attachment)

                        End Select

                    Next

                End If
            End If
        Catch ex As Exception
            ' A failure part way through keeps the fields already applied from earlier keys of the
            ' same post.
            WriteMon("Error", "Exception in Send E-Mail Action/Process Post UI: " & ex.Message)
            RetStr.Append("Exception in Send E-Mail Action/Process Post UI: " & ex.Message)
        End Try

        Return RetStr.ToString
    End Function

    ''' <summary>
    ''' Writes a one-line HTML summary; every user value is HTML-encoded and the body text is never
    ''' included, only a note that one exists.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Dim stb As New StringBuilder
        stb.Append("Send an Email to " & HttpUtility.HtmlEncode(email_to))
        ' VB's <> on strings treats Nothing as equal to "", so a null field counts as empty in
        ' these tests.
        If email_cc <> "" Then
            stb.Append(" and CC " & HttpUtility.HtmlEncode(email_cc))
        End If
        If email_bcc <> "" Then
            stb.Append(" and BCC " & HttpUtility.HtmlEncode(email_bcc))
        End If

        If email_subject <> "" Then
            stb.Append("<br>With subject:" & HttpUtility.HtmlEncode(email_subject))
        End If
        ' Only the presence of a body is reported; the global default message is not considered
        ' here.
        If email_body <> "" Then
            stb.Append("<br>(Edit to see the message)")
        Else
            stb.Append(" with no message")
        End If

        If email_attachment <> "" Then
            stb.Append("<br>With attachment: " & HttpUtility.HtmlEncode(email_attachment))
        End If
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Writes the event-page summary. Blank To and subject fall back to the global defaults, and
    ''' only when both are blank is an error-styled note shown. The message is shown in full up to
    ''' six lines, otherwise as its first and last three lines around an "Edit" note. The attachment
    ''' is reported in error style when the file does not exist.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New StringBuilder
        Try

            stb.Append("Send an Email")

            ' The action address wins when set; otherwise the default To address is shown, and
            ' with both blank the red "(No Email TO Address Provided)" text appears.
            If email_to Is Nothing Then email_to = ""
            If gSMTPTo Is Nothing Then gSMTPTo = ""

            'EMAIL TO
            If String.IsNullOrEmpty(email_to.Trim) AndAlso String.IsNullOrEmpty(gSMTPTo.Trim) Then
                stb.Append(" to " & HTML_Font("", "", "event_Txt_Error") & "(No Email TO Address Provided)</font>")
            Else
                stb.Append(" to " & HTML_Font("", "", "event_Txt_Selection"))
                If String.IsNullOrEmpty(email_to.Trim) Then
                    stb.Append(HttpUtility.HtmlEncode(gSMTPTo.Trim))
                Else
                    stb.Append(HttpUtility.HtmlEncode(email_to.Trim))
                End If
                stb.Append("</font>")
            End If
            ' From is shown only when set; a blank From gets no mention.
            If email_from <> "" Then
                stb.Append(" From " & HttpUtility.HtmlEncode(email_from))
            End If

            ' CC and BCC share one indented line; bcc_exists records that CC was written, so BCC
            ' is joined with " and " instead of starting with "with".
            If ActionAdvancedMode = True Then
                'EMAIL CC and BCC
                If email_cc Is Nothing Then email_cc = ""
                If email_bcc Is Nothing Then email_bcc = ""
                If String.IsNullOrEmpty(email_cc.Trim) = False Or String.IsNullOrEmpty(email_bcc.Trim) = False Then
                    stb.Append("<br>" & vbCrLf & AddNBSP(4))
                    Dim bcc_exists As Boolean = False
                    If String.IsNullOrEmpty(email_cc.Trim) = False Then
                        stb.Append("with CC to " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_cc.Trim) & "</font>")
                        bcc_exists = True
                    End If
                    If String.IsNullOrEmpty(email_bcc.Trim) = False Then
                        If bcc_exists = True Then
                            stb.Append(" and BCC to " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_bcc.Trim) & "</font>")
                        Else
                            stb.Append("with BCC to " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_bcc.Trim) & "</font>")
                        End If
                    End If
                End If
            End If

            stb.Append("<br>" & vbCrLf)

            'EMAIL SUBJECT
            If email_subject Is Nothing Then email_subject = ""
            If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
            ' The subject follows the same fallback as the address: action subject, then the
            ' default subject, then a red note when both are blank.
            If String.IsNullOrEmpty(email_subject.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefSubj.Trim) Then
                stb.Append(AddNBSP(4) & "with the subject " & HTML_Font("", "", "event_Txt_Error") & "(No Email SUBJECT Provided)</font>")
            Else
                stb.Append(AddNBSP(4) & "with the subject " & HTML_Font("", "", "event_Txt_Selection"))
                If String.IsNullOrEmpty(email_subject.Trim) Then
                    stb.Append(HttpUtility.HtmlEncode(gSMTPDefSubj.Trim))
                Else
                    stb.Append(HttpUtility.HtmlEncode(email_subject.Trim))
                End If
                stb.Append("</font>")
            End If

            'EMAIL MESSAGE (doesnt show on action sensor summary (FormatBS), so we need to alert the user to the message structure)
            If email_attachment Is Nothing Then email_attachment = ""
            If email_body Is Nothing Then email_body = ""
            If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""

            ' The setter ignores this assignment, so it does not change the branches below.
            If String.IsNullOrEmpty(email_body.Trim) = True AndAlso String.IsNullOrEmpty(gSMTPDefMess.Trim) = True Then
                ActionAdvancedMode = True
            End If
            If ActionAdvancedMode = False Then
                If String.IsNullOrEmpty(email_attachment.Trim) = False Then
                    stb.Append(" " & HTML_Font("", "", "event_Txt_Option") & " and a file attachment</font>")
                End If
            End If
            If ActionAdvancedMode = True Then
                stb.Append("<br>" & vbCrLf)
                If String.IsNullOrEmpty(email_body.Trim) = True AndAlso String.IsNullOrEmpty(gSMTPDefMess.Trim) = True Then
                    stb.Append(AddNBSP(4) & "and message " & HTML_Font("", "", "event_Txt_Error") & "(No Email CONTENT Provided)</font>")
                Else
                    stb.Append("<br>" & vbCrLf)
                    stb.Append(HTML_StartTable(0, 0, 75))
                    stb.Append(HTML_StartRow)
                    stb.Append(HTML_StartCell("", 8, HTML_Align.RIGHT, False))
                    stb.Append(AddNBSP(4) & "Message:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 22, HTML_Align.LEFT, False))
                    stb.Append(HTML_Font("", "", "event_Txt_Selection"))

                    ' The body wins over the default message when it has non-blank text.
                    Dim MessTxt As String = IIf(String.IsNullOrEmpty(email_body.Trim), gSMTPDefMess, email_body)
                    If MessTxt Is Nothing Then MessTxt = ""
                    If String.IsNullOrEmpty(MessTxt.Trim) = True Then
                        stb.Append(AddNBSP(4))
                    Else
                        ' Encoding happens before the CRLF replacement, so the inserted <br> tags
                        ' stay real tags; HtmlEncode leaves line breaks unchanged, so the Replace
                        ' still finds them.
                        MessTxt = HttpUtility.HtmlEncode(MessTxt).Replace(vbCrLf, "<br>" & vbCrLf)
                        If MessTxt.Contains("<br>" & vbCrLf) = True Then
                            Dim MessParts() As String = Nothing
                            MessParts = Split(MessTxt, "<br>" & vbCrLf) 'find all lines
                            If MessParts Is Nothing Then
                                stb.Append(MessTxt)
                            Else
                                ' Up to six lines are shown in full. With more, for example ten
                                ' lines, parts 0, 1 and 2 are shown, then the "... (Edit the
                                ' Action to View Entire Message) ..." line, then parts 7, 8 and 9.
                                If MessParts.Length < 7 Then
                                    'dont show the ... line unless there are more than 6 lines, round the edges
                                    stb.Append(MessTxt)
                                Else
                                    ' MessTxt is rebuilt from the split parts, which are already
                                    ' encoded, so nothing is encoded twice.
                                    MessTxt = ""
                                    MessTxt = MessTxt & MessParts(0) & "<br>" & vbCrLf  'show the top three lines
                                    MessTxt = MessTxt & MessParts(1) & "<br>" & vbCrLf
                                    MessTxt = MessTxt & MessParts(2) & "<br>" & vbCrLf
                                    MessTxt = MessTxt & HTML_Font("", "", "event_Txt_String") & " ... (Edit the Action to View Entire Message) ...</font><br>" & vbCrLf
                                    MessTxt = MessTxt & MessParts(MessParts.Length - 3) & "<br>" & vbCrLf    'show the bottom three lines
                                    MessTxt = MessTxt & MessParts(MessParts.Length - 2) & "<br>" & vbCrLf
                                    MessTxt = MessTxt & MessParts(MessParts.Length - 1) & "<br>" & vbCrLf
                                    stb.Append(MessTxt)
                                End If
                            End If
                        Else
                            stb.Append(MessTxt)
                        End If
                    End If

                    stb.Append("</font>")
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                    stb.Append("</table>" & vbCrLf)
                End If

                'EMAIL ATTACHMENT
                If String.IsNullOrEmpty(email_attachment.Trim) = False Then
                    stb.Append("<br>" & vbCrLf)
                    ' The prefix test ignores case. A path that already starts with gExePath is
                    ' checked as stored; any other path is checked with gExePath in front,
                    ' matching the two forms ActionConfigured accepts.
                    If email_attachment.Trim.ToLower.StartsWith(gExePath.ToLower) = True Then
                        'file uses a full path from the homeseer root
                        If IO.File.Exists(email_attachment.Trim) = False Then
                            stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Error") & "(Email attachment " & HttpUtility.HtmlEncode(email_attachment.Trim) & " does not exist.)</font>")
                        Else
                            stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment.Trim) & "</font>")
                        End If
                    Else
                        'file was selected by the user from within the homeseer root, we dont save the exe path at the beginning of this user path string
                        If IO.File.Exists(gExePath & email_attachment.Trim) = False Then
                            ' The error names the combined path that was tested, while the success
                            ' line shows the path as stored.
                            stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Error") & "(Email attachment " & HttpUtility.HtmlEncode(gExePath & email_attachment.Trim) & " does not exist.)</font>")
                        Else
                            stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment.Trim) & "</font>")
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' As in BuildUI, the exception is logged and its message appended, so the summary
            ' still returns whatever text was built before the failure.
            WriteMon("Error", "Exception in Send E-Mail Action/Format UI: " & ex.Message)
            stb.Append("Exception in Send E-Mail Action/Format UI: " & ex.Message)
        End Try

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Supplies the address list used by BuildUI, with keys as labels and values as addresses; it
    ''' returns Nothing.
    ''' </summary>
    Private Function Get_Email_To() As SortedList
        Return Nothing
    End Function

End Class

' Defines an event trigger that fires when a received email passes configured sender, subject and
' body filters. The host renders the settings form with BuildUI and posts it back through
' ProcessPostUI. ProcessPostUI updates the filter fields and validates them. After any change it
' clears the last captured message and adds an email command action to the owning event if the
' event has none. FormatUI turns the same fields into a readable sentence, and TriggerTrue tests
' an incoming eMailEntry against them, storing the matched message in the TriggerTrue_ fields and
' its index in a global.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports System.Text
Imports System.Runtime.CompilerServices

''' <summary>
''' The email filter settings are public fields, so the host reads and writes them directly. The
''' private mvar fields back the EvTrig_BASE properties.
''' </summary>
<Serializable>
Public Class EvTrig_EMAIL
    Implements EvTrig_BASE

    ''' <summary>
    ''' The getter and the setter both keep this non-null. A Nothing passed to the setter, or left
    ''' by deserialization, becomes an empty string.
    ''' </summary>
    Private mvarMessage As String = ""

    ''' <summary>
    ''' Json.NET skips this property, so the message is not part of the trigger's JSON form.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
        Get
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

    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short

    ''' <summary>
    ''' Holds evTrigMISC bit flags. Misc tests them, Misc_Set and Misc_Clear change them bitwise,
    ''' and every read of TriggerConfigured rewrites the TRIGGER_CONFIGURED bit.
    ''' </summary>
    Private mvarTrigMISC As UInt32


    'mail trigger options
    Public EmailFrom As String = ""
    ''' <summary>
    ''' When True, EmailFrom is a regular expression tested with Regex.IsMatch rather than text
    ''' tested as a substring of the sender.
    ''' </summary>
    Public EmailFrom_RegEx As Boolean = False
    ''' <summary>
    ''' When True, the plain sender test is skipped, and BuildUI hides the From text box and its
    ''' RegEx checkbox.
    ''' </summary>
    Public EmailFrom_Anybody As Boolean = False
    Public EmailSubject As String = ""
    Public EmailSubject_RegEx As Boolean = False
    ''' <summary>
    ''' This flag only affects plain-text subject matching. Regex matching ignores it, and BuildUI
    ''' hides its checkbox while regex is on.
    ''' </summary>
    Public EmailSubject_CaseSensitive As Boolean = False
    Public EmailBody As String = ""
    Public EmailBody_RegEx As Boolean = False
    ''' <summary>
    ''' This follows the same rule as the subject flag: plain body matching only.
    ''' </summary>
    Public EmailBody_CaseSensitive As Boolean = False

    ''' <summary>
    ''' These fields hold the details of the last message that satisfied TriggerTrue. ProcessPostUI
    ''' empties them whenever the filters change, and TriggerTrue_Time is then set to Date.MinValue.
    ''' </summary>
    Public TriggerTrue_Body As String = ""
    Public TriggerTrue_BodyHTML As String = ""
    Public TriggerTrue_Subject As String = ""
    Public TriggerTrue_From As String = ""
    Public TriggerTrue_Time As Date

    ''' <summary>
    ''' Returns False for any TriggerNumber, while HasTriggers returns True.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return True
        End Get
    End Property

    Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            Return mvarTriggerSubType
        End Get
        Set(ByVal value As Integer)
            mvarTriggerSubType = value
        End Set
    End Property

    ''' <summary>
    ''' This trigger has no sub-triggers: the count is zero and both SubTriggerName forms return an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' The parameterless form delegates to the indexed form with -1, which yields an empty
            ' string like any other index.
            Return SubTriggerName(-1)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Evaluates every rule and returns True only if none fails. Unlike a plain getter, it also
    ''' writes the TRIGGER_CONFIGURED bit. A plain subject or body may be empty, which means that
    ''' part is not filtered.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            Dim Configured As Boolean = True

            ' A sender is required unless Anybody is on. With an empty EmailFrom and Anybody off,
            ' the result is False whatever else holds.
            If Global_Utils.StringIsNullOrEmpty(EmailFrom) And (EmailFrom_Anybody = False) Then
                'we need a from address
                Configured = False
            End If

            ' Only a non-empty plain sender reaches ValidEmailAddress, because the empty case was
            ' handled above.
            If (EmailFrom_Anybody = False) And (EmailFrom_RegEx = False) Then
                'We need a valid email address
                If (Global_Utils.StringIsNullOrEmpty(EmailFrom) = False) Then
                    If (Global_Utils.ValidEmailAddress(EmailFrom) = False) Then Configured = False
                End If
            End If

            ' A RegEx flag left on while Anybody is also on still demands a valid pattern here.
            ' This matches TriggerTrue, which applies the From pattern regardless of Anybody.
            If (EmailFrom_RegEx) Then
                If Global_Utils.StringIsNullOrEmpty(EmailFrom) Then
                    Configured = False
                Else
                    If (Not Global_Utils.RegExPatternValid(EmailFrom)) Then Configured = False
                End If
            End If

            If (EmailSubject_RegEx) Then
                If Global_Utils.StringIsNullOrEmpty(EmailSubject) Then
                    Configured = False
                Else
                    If (Not Global_Utils.RegExPatternValid(EmailSubject)) Then Configured = False
                End If
            End If

            If (EmailBody_RegEx) Then
                If Global_Utils.StringIsNullOrEmpty(EmailBody) Then
                    Configured = False
                Else
                    If (Not Global_Utils.RegExPatternValid(EmailBody)) Then Configured = False
                End If
            End If

            ' The flag is written on every read, so reading this property is what brings the
            ' stored bit up to date with the filter fields.
            If (Configured) Then
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If

            Return Configured
        End Get
    End Property

    Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
        Get
            Return "A Received Email..."
        End Get
    End Property

    ''' <summary>
    ''' With these attributes Json.NET omits the value when it is 0 and fills in 0 when the value is
    ''' absent on load.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return mvarTriggerGroupID
        End Get
        Set(ByVal value As Short)
            mvarTriggerGroupID = value
        End Set
    End Property

    ''' <summary>
    ''' This is the reference of the owning event. ProcessPostUI passes it to EventManager.GetEvent
    ''' to find the event it may add an action to.
    ''' </summary>
    Public Property evRef() As Integer Implements EvTrig_BASE.evRef
        Get
            Return mvarRef
        End Get
        Set(ByVal value As Integer)
            mvarRef = value
        End Set
    End Property

    Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_POP_MAIL
        End Get
    End Property

    ''' <summary>
    ''' This exposes the raw flags word. Json.NET skips it.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(ByVal value As UInteger)
            mvarTrigMISC = value
        End Set
    End Property

    ''' <summary>
    ''' ANDs the flags with CheckMisc and treats any nonzero result as True, which Option Strict Off
    ''' allows. Example: flags 5 (binary 101) with CheckMisc 4 gives 4, so True; with CheckMisc 2 it
    ''' gives 0, so False. If several bits are passed, any one being set returns True.
    ''' </summary>
    Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' ORs the bits in, so setting an already set bit changes nothing.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    ''' <summary>
    ''' Clears only the given bits. Example: 5 And Not 4 leaves 1.
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

#Region "UI"
    ''' <summary>
    ''' Builds a three-row HTML table for From, Subject and Body. Each row has a right-aligned label
    ''' cell and three left-aligned cells, so the columns line up. Every control id is a field name
    ''' plus sUnique, and ProcessPostUI decodes the posted ids back to the names in its Select Case,
    ''' so a rename here must be matched there. On an exception the error is logged and appended
    ''' after whatever HTML was already built.
    ''' </summary>
    Friend Overloads Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New StringBuilder
        Dim tb As clsJQuery.jqTextBox = Nothing
        Dim cb As clsJQuery.jqCheckBox = Nothing
        Try
            sb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.NONE, -1, -1))
            'from address/anybody checkbox/regex checkbox
            sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NONE, "", HTML_VertAlign.NONE))

            ' With Anybody on, the From text box and the RegEx checkbox are not rendered.
            ' ProcessPostUI then gets no value for them and leaves EmailFrom and EmailFrom_RegEx
            ' as they were. Non-breaking-space cells keep the row four cells wide.
            If Not EmailFrom_Anybody Then
                sb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                tb = New clsJQuery.jqTextBox("EmailFrom" & sUnique, "text", EmailFrom, "Events", 30, True)
                ' The label follows the current RegEx flag, so it tells the user whether the text
                ' is read as a pattern or as an address.
                If EmailFrom_RegEx Then
                    sb.Append("eMail From (Regular Expression):" & vbCrLf)
                Else
                    sb.Append("eMail From (eMail Address):" & vbCrLf)
                End If
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                sb.Append(tb.Build & vbCrLf)
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                cb = New clsJQuery.jqCheckBox("FromAnybody" & sUnique, "Anybody", "Events", True, True)
                cb.checked = EmailFrom_Anybody
                sb.Append(cb.Build)
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                cb = New clsJQuery.jqCheckBox("RegExFrom" & sUnique, "Regular Expression", "Events", True, True)
                cb.checked = EmailFrom_RegEx
                sb.Append(cb.Build)
                sb.Append("</td>")
            Else
                'anybody is checked
                sb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                sb.Append("An eMail is received from ")
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                cb = New clsJQuery.jqCheckBox("FromAnybody" & sUnique, "Anybody", "Events", True, True)
                cb.checked = EmailFrom_Anybody
                sb.Append(cb.Build)
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                sb.Append(Web_UI_Util.AddNBSP(1))
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                sb.Append(Web_UI_Util.AddNBSP(1))
                sb.Append("</td>")
            End If

            sb.Append("</tr>" & vbCrLf)
            sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NONE, "", HTML_VertAlign.NONE))
            'subject
            sb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
            tb = New clsJQuery.jqTextBox("SubjectText" & sUnique, "text", EmailSubject, "Events", 30, True)
            If EmailSubject_RegEx Then
                sb.Append("The eMail Subject Matches (Regular Expression):" & vbCrLf)
            Else
                sb.Append("The eMail Subject Contains (Matching Text):" & vbCrLf)
            End If
            sb.Append("</td>")
            sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
            sb.Append(tb.Build & vbCrLf)
            sb.Append("</td>")
            sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
            ' Case sensitivity has no effect on regex matching in TriggerTrue, so while regex is
            ' on its checkbox is replaced by a blank cell.
            If Not EmailSubject_RegEx Then
                cb = New clsJQuery.jqCheckBox("CaseSensitiveSubject" & sUnique, "Case Sensitive", "Events", True, True)
                cb.checked = EmailSubject_CaseSensitive
                sb.Append(cb.Build)
            Else
                sb.Append(Web_UI_Util.AddNBSP(1))
            End If
            sb.Append("</td>")
            sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
            cb = New clsJQuery.jqCheckBox("RegExSubject" & sUnique, "Regular Expression", "Events", True, True)
            cb.checked = EmailSubject_RegEx
            sb.Append(cb.Build)
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)
            'body
            sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NONE, "", HTML_VertAlign.NONE))

            sb.Append(Web_UI_Util.HTML_StartCell("", 4, HTML_Align.RIGHT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
            tb = New clsJQuery.jqTextBox("BodyText" & sUnique, "text", EmailBody, "Events", 30, True)
            If EmailBody_RegEx Then
                sb.Append("The Body of the eMail Matches (Regular Expression):" & vbCrLf)
            Else
                sb.Append("The Body of the eMail Contains (Matching Text):" & vbCrLf)
            End If

            sb.Append("</td>")
            sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
            sb.Append(tb.Build & vbCrLf)
            sb.Append("</td>")
            sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))

            ' The body row applies the same rule as the subject row.
            If Not EmailBody_RegEx Then
                cb = New clsJQuery.jqCheckBox("CaseSensitiveBody" & sUnique, "Case Sensitive", "Events", True, True)
                cb.checked = EmailBody_CaseSensitive
                sb.Append(cb.Build)
            Else
                sb.Append(Web_UI_Util.AddNBSP(1))
            End If

            sb.Append("</td>")
            sb.Append(Web_UI_Util.HTML_StartCell("", 2, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
            cb = New clsJQuery.jqCheckBox("RegExBody" & sUnique, "Regular Expression", "Events", True, True)
            cb.checked = EmailBody_RegEx
            sb.Append(cb.Build)
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)

            sb.Append("</table>" & vbCrLf)
        Catch ex As Exception
            ' The error is both logged to the monitor and shown inline, so the page still receives
            ' some markup.
            Global_Utils.WriteMon("Error", "Exception building email trigger UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("<br>" & vbCrLf & "Error building trigger UI: " & ex.Message & "<br>" & vbCrLf)
        End Try
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Interprets a posted checkbox value. It returns True only for "checked" or "on", ignoring
    ''' case and surrounding spaces; Nothing, empty, blank or any other text gives False. The ByRef
    ''' argument is never changed.
    ''' </summary>
    Private Function CheckOn(ByRef sIn As String) As Boolean
        If (sIn Is Nothing) Then Return False
        If String.IsNullOrEmpty(sIn) Then Return False
        If String.IsNullOrEmpty(sIn.Trim) Then Return False
        If sIn.Trim.ToLower = "checked" Then Return True
        If sIn.Trim.ToLower = "on" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Parses Data as a URL-encoded query string and applies each field whose decoded group and
    ''' trigger IDs belong to this trigger. bChanged records whether any setting ended up different.
    ''' Only keys present in Data are touched, so an omitted field keeps its value. The return is
    ''' empty when there is nothing to report, holds validation or error text otherwise, or is
    ''' "REFRESHACTIONS" when an email action was added and no other text was produced.
    ''' </summary>
    Friend Overloads Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim collection As Specialized.NameValueCollection
        Dim sb As New StringBuilder
        Dim key As String
        Dim value As String
        Dim EInfo As eventsPageBuilder.EventWebControlInfo
        Dim bChanged As Boolean = False

        Try
            collection = System.Web.HttpUtility.ParseQueryString(Data)
            If Not collection Is Nothing Then
                If collection.Count > 0 Then
                    For i As Integer = 0 To collection.Count - 1
                        key = collection.GetKey(i)
                        ' Values are trimmed before they are compared and stored. A posted " x "
                        ' therefore counts as no change from a stored "x".
                        value = collection(key).Trim
                        If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                        If key.Trim = "id" Then Continue For
                        ' Util_Get_Control_Info splits a control id back into its name and IDs.
                        ' Keys it cannot decode are skipped.
                        EInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                        If EInfo.Decoded Then
                            ' Fields decoded for another group or trigger ID are ignored. This is
                            ' why BuildUI's sUnique must carry the IDs that are checked here.
                            If (EInfo.EventTriggerGroupID = mvarTriggerGroupID) And (EInfo.TriggerORActionID = TriggerID) Then
                                'these are older settings...
                                Select Case EInfo.Name_or_ID
                                    ' Each case sets bChanged only when the new value differs,
                                    ' then assigns the value regardless.
                                    Case "EmailFrom"
                                        If EmailFrom <> value Then bChanged = True
                                        EmailFrom = value
                                    Case "FromAnybody"
                                        If CheckOn(value) Then
                                            If (Not EmailFrom_Anybody) Then bChanged = True
                                            EmailFrom_Anybody = True
                                        Else
                                            If EmailFrom_Anybody Then bChanged = True
                                            EmailFrom_Anybody = False
                                        End If
                                    Case "RegExFrom"
                                        If CheckOn(value) Then
                                            If (Not EmailFrom_RegEx) Then bChanged = True
                                            EmailFrom_RegEx = True
                                        Else
                                            If EmailFrom_RegEx Then bChanged = True
                                            EmailFrom_RegEx = False
                                        End If
                                    Case "SubjectText"
                                        If EmailSubject <> value Then bChanged = True
                                        EmailSubject = value
                                    Case "CaseSensitiveSubject"
                                        If CheckOn(value) Then
                                            If Not EmailSubject_CaseSensitive Then bChanged = True
                                            EmailSubject_CaseSensitive = True
                                        Else
                                            If EmailSubject_CaseSensitive Then bChanged = True
                                            EmailSubject_CaseSensitive = False
                                        End If
                                    Case "RegExSubject"
                                        If CheckOn(value) Then
                                            If Not EmailSubject_RegEx Then bChanged = True
                                            EmailSubject_RegEx = True
                                        Else
                                            If EmailSubject_RegEx Then bChanged = True
                                            EmailSubject_RegEx = False
                                        End If
                                    Case "BodyText"
                                        If EmailBody <> value Then bChanged = True
                                        EmailBody = value
                                    Case "CaseSensitiveBody"
                                        If CheckOn(value) Then
                                            If Not EmailBody_CaseSensitive Then bChanged = True
                                            EmailBody_CaseSensitive = True
                                        Else
                                            If EmailBody_CaseSensitive Then bChanged = True
                                            EmailBody_CaseSensitive = False
                                        End If
                                    Case "RegExBody"
                                        If CheckOn(value) Then
                                            If Not EmailBody_RegEx Then bChanged = True
                                            EmailBody_RegEx = True
                                        Else
                                            If EmailBody_RegEx Then bChanged = True
                                            EmailBody_RegEx = False
                                        End If
                                End Select  'eInfo name
                            End If  'if this it?
                        End If  'if decoded ok.
                    Next 'next form field

                    ' Validation runs after every field is applied, so it sees the final
                    ' combination, for example RegEx turned on in the same post as a new pattern.
                    ' Invalid settings are kept, not rolled back, and bChanged is forced True so
                    ' the captured message is still cleared.
                    If Not EmailFrom_Anybody And Not EmailFrom_RegEx Then 'validate the if from is not anybody or regex
                        If (Global_Utils.StringIsNullOrEmpty(EmailFrom) = False) Then
                            If (Global_Utils.ValidEmailAddress(EmailFrom) = False) Then
                                sb.Append("Please enter a valid eMail From address.")
                                bChanged = True
                            End If
                        End If
                    End If

                    If (EmailFrom_RegEx) Then
                        If Global_Utils.StringIsNullOrEmpty(EmailFrom) Then
                            ' The first message of each kind is longer than 10 characters, so this
                            ' check only decides whether a "<br>" separator is needed before the
                            ' next message.
                            If (sb.Length > 10) Then sb.Append("<br>" & vbCrLf)
                            sb.Append("To use a regular expression for the FROM address, please enter the expression string in the Email From field.")
                            bChanged = True
                        Else
                            If (Global_Utils.RegExPatternValid(EmailFrom) = False) Then
                                If (sb.Length > 10) Then sb.Append("<br>" & vbCrLf)
                                sb.Append("The Regular Expression pattern string entered (Email From) does not appear to be a valid pattern.")
                                bChanged = True
                            End If
                        End If
                    End If

                    If (EmailSubject_RegEx) Then
                        If Global_Utils.StringIsNullOrEmpty(EmailSubject) Then
                            If (sb.Length > 10) Then sb.Append("<br>" & vbCrLf)
                            sb.Append("To use a regular expression for the Subject, please enter the expression string in the Email Subject field.")
                            bChanged = True
                        Else
                            If (Global_Utils.RegExPatternValid(EmailSubject) = False) Then
                                If (sb.Length > 10) Then sb.Append("<br>" & vbCrLf)
                                sb.Append("The Regular Expression pattern string entered (Email Subject) does not appear to be a valid pattern.")
                                bChanged = True
                            End If
                        End If
                    End If

                    If (EmailBody_RegEx) Then
                        If Global_Utils.StringIsNullOrEmpty(EmailBody) Then
                            If (sb.Length > 10) Then sb.Append("<br>" & vbCrLf)
                            sb.Append("To use a regular expression for the message Body, please enter the expression string in the Email Body field.")
                            bChanged = True
                        Else
                            If (Global_Utils.RegExPatternValid(EmailBody) = False) Then
                                If (sb.Length > 10) Then sb.Append("<br>" & vbCrLf)
                                sb.Append("The Regular Expression pattern string entered (Email Body) does not appear to be a valid pattern.")
                                bChanged = True
                            End If
                        End If
                    End If

                End If  'checkbox collection count
            End If  'checkbox collection not nothing

            ' Any change or validation failure discards the last captured message, so TriggerTrue_
            ' values from the old configuration do not remain.
            If (bChanged) Then
                TriggerTrue_Body = ""
                TriggerTrue_BodyHTML = ""
                TriggerTrue_Subject = ""
                TriggerTrue_From = ""
                TriggerTrue_Time = Date.MinValue

                'if the configuration has changed, add an email action to the associated event if it does not exist
                Dim e As EventClass = Nothing
                Try
                    ' A lookup that throws is treated the same as one that returns Nothing. Either
                    ' way processing ends with an error message placed after any validation text.
                    e = Global_Vars2.EventManager.GetEvent(mvarRef)
                Catch ex As Exception
                    e = Nothing
                End Try

                If e Is Nothing Then
                    sb.Append("ERROR This trigger has an invalid associated event reference! (" & mvarRef.ToString & ")")
                    Return sb.ToString
                End If

                Dim aActions() As EvAct_BASE = e.GetEventActions
                Dim bHasMailActions As Boolean = False

                ' Scans for an existing email command action. Nothing entries are skipped, and the
                ' first match stops the loop.
                If aActions IsNot Nothing Then
                    If aActions.Count > 0 Then
                        For Each A As EvAct_BASE In aActions
                            If A Is Nothing Then Continue For
                            If A.Action_Type = ACTION_TYPE.ACTION_EMAIL_COMMAND Then bHasMailActions = True : Exit For
                        Next
                    End If
                End If

                ' Only when no email command exists is a new EvACT_eMail_COMMAND created for the
                ' same event. It is added to the first conditional action list and saved through
                ' DoDBConfigItem so the addition persists. A later changed post finds that action
                ' and adds nothing.
                If bHasMailActions = False Then
                    Dim newEmail As New EvACT_eMail_COMMAND
                    newEmail.evRef = e.evRef
                    e.ConditionalActions(0).Add(newEmail)
                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, e, e.evRef) 'make this persist
                    ' "REFRESHACTIONS" is returned only when no validation text is present, so a
                    ' message never gets mixed with this marker.
                    If sb.Length < 1 Then sb.Append("REFRESHACTIONS")
                End If

            End If

        Catch ex As Exception
            ' Errors are appended after any text already gathered, separated by "<br>" when
            ' needed.
            Global_Utils.WriteMon("Error", "Exception processing email trigger settings: " & ex.Message, "", 0, "HomeSeer", 0, True)
            If (sb.Length > 0) Then sb.Append("<br>" & vbCrLf)
            sb.Append("Error saving the email trigger settings: " & ex.Message)
        End Try

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a one-sentence summary. bOn records whether the opening "an email is received" clause
    ''' has been written, so each later part either starts the sentence or joins with ", and". For
    ''' the sender, Anybody outranks RegEx, which outranks a plain address. Example: Anybody on and
    ''' a case-sensitive subject "alarm" give "an email is received from anybody, and the subject
    ''' contains 'alarm' (Exact Case)." with highlighted words in font tags. With no filters set,
    ''' the result is just ".".
    ''' </summary>
    Friend Overloads Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sb As New StringBuilder
        Dim bOn As Boolean = False
        Try

            If EmailFrom_Anybody Then
                'from = anybody
                sb.Append("an email is received from " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "anybody</font>")
                bOn = True
            ElseIf EmailFrom_RegEx Then
                sb.Append("an email is received that matches a " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "regular expression</font>")
                bOn = True
            Else
                'valid from?
                If (Global_Utils.StringIsNullOrEmpty(EmailFrom) = False) Then
                    sb.Append("an email is received from " & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & EmailFrom & "</font>")
                    bOn = True
                End If
            End If

            'subject and subject options
            If EmailSubject_RegEx Then
                If bOn Then
                    sb.Append(", and the subject matches a " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "regular expression</font>")
                Else
                    sb.Append("an email is received and the subject matches a " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "regular expression</font>")
                    bOn = True
                End If
            ElseIf (Global_Utils.StringIsNullOrEmpty(EmailSubject) = False) Then
                If bOn Then
                    sb.Append(", and the subject contains '" & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & EmailSubject & "</font>'" & IIf(EmailSubject_CaseSensitive, " (Exact Case)", ""))
                Else
                    sb.Append("an email is received and the subject contains '" & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & EmailSubject & "</font>'" & IIf(EmailSubject_CaseSensitive, " (Exact Case)", ""))
                    bOn = True
                End If
            End If

            'body and options
            If EmailBody_RegEx Then
                If bOn Then
                    sb.Append(", and the body text matches a " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "regular expression</font>")
                Else
                    sb.Append("an email is received and the message body matches a " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "regular expression</font>")
                    bOn = True
                End If
            ElseIf (Global_Utils.StringIsNullOrEmpty(EmailBody) = False) Then
                If bOn Then
                    sb.Append(", and the message body contains '" & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & EmailBody & "</font>'" & IIf(EmailBody_CaseSensitive, " (Exact Case)", ""))
                Else
                    sb.Append("an email is received and the message body contains '" & Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & EmailBody & "</font>'" & IIf(EmailBody_CaseSensitive, " (Exact Case)", ""))
                    bOn = True
                End If
            End If

            sb.Append(".")

        Catch ex As Exception
            ' On error the partial sentence is discarded and replaced by the error text alone.
            sb.Length = 0
            sb.Append("Error formatting the email trigger: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    ''' <summary>
    ''' With these attributes Json.NET omits the value when it is False and fills in False when the
    ''' value is absent on load.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
        Get
            Return mvarCondition
        End Get
        Set(ByVal value As Boolean)
            mvarCondition = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Replaces the input with the text captured between the body tags, matched case-insensitively.
    ''' Regex.Replace returns the input unchanged when the pattern does not match, so HTML without a
    ''' body element passes through as it is.
    ''' </summary>
    Public Function ExtractBody(ByVal page As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(page, ".*<body[^>]*>(.*)</body>.*", "$1", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns True only if the message passes every enabled filter, tested in the order sender,
    ''' subject, body; the first failing filter returns False. Nothing fields of m are set to empty
    ''' strings, and m.mBodyHTML is replaced in place by its extracted body. The caller's object is
    ''' therefore changed even when the trigger does not fire. Any exception, including a pattern
    ''' that fails to compile, is logged and gives False.
    ''' </summary>
    Public Function TriggerTrue(ByVal m As eMailEntry, ByVal TimeVal As Date) As Boolean
        If m Is Nothing Then Return False

        Try
            ' This check also refreshes the TRIGGER_CONFIGURED flag, and an incomplete trigger
            ' never fires.
            If (TriggerConfigured = False) Then Return False

            If (m.mBody Is Nothing) Then m.mBody = ""
            If (m.mSubject Is Nothing) Then m.mSubject = ""
            If (m.mFrom Is Nothing) Then m.mFrom = ""
            If (m.mBodyHTML Is Nothing) Then
                m.mBodyHTML = ""
            Else
                m.mBodyHTML = Me.ExtractBody(m.mBodyHTML)
            End If
            If (m.mTo Is Nothing) Then m.mTo = ""
            If (m.UID Is Nothing) Then m.UID = ""

            Global_Utils.fDEBUG_EVENTS("POP EMAIL Trigger info:UID=" & m.UID & ", From=" & m.mFrom & ", To=" & m.mTo & ", Sub=" & m.mSubject & ", Body=" & m.mBody & ", HTML=" & m.mBodyHTML)
            Global_Utils.fDEBUG_EMAIL("Checking email message for trigger, from: " & EmailFrom)
            'check from
            If (EmailFrom_Anybody = False) And (EmailFrom_RegEx = False) Then
                If Global_Utils.StringIsNullOrEmpty(EmailFrom) = False Then
                    If m.mFrom Is Nothing Then Return False
                    If (m.mFrom.ToLower.Contains(EmailFrom.Trim.ToLower) = False) Then Return False
                End If
            End If

            Dim regx As System.Text.RegularExpressions.Regex

            ' The From pattern is applied whenever RegEx is on, even if Anybody is also on. The
            ' Regex uses default options, so it is case-sensitive and may match anywhere in the
            ' string.
            If EmailFrom_RegEx Then
                regx = New System.Text.RegularExpressions.Regex(EmailFrom)
                If (regx.IsMatch(m.mFrom) = False) Then Return False
            End If

            'the mail subject
            If (EmailSubject_RegEx) Then
                regx = New System.Text.RegularExpressions.Regex(EmailSubject)
                If (regx.IsMatch(m.mSubject) = False) Then Return False
            Else
                ' A subject filter that is empty or only spaces adds no condition. Otherwise the
                ' untrimmed filter text must appear as a substring, ignoring case unless the
                ' case-sensitive flag is set.
                If Not String.IsNullOrEmpty(EmailSubject.Trim) Then
                    If EmailSubject_CaseSensitive Then
                        If (m.mSubject.Contains(EmailSubject) = False) Then Return False
                    Else
                        If (m.mSubject.ToLower.Contains(EmailSubject.ToLower) = False) Then Return False
                    End If
                End If
            End If

            'the mail body
            If EmailBody_RegEx Then
                regx = New System.Text.RegularExpressions.Regex(EmailBody)
                ' The body passes if either the plain body or the extracted HTML body matches.
                ' Only when both fail is the message rejected.
                If (regx.IsMatch(m.mBody) = False) And (regx.IsMatch(m.mBodyHTML) = False) Then Return False
            Else

                If Not String.IsNullOrEmpty(EmailBody.Trim) Then
                    If EmailBody_CaseSensitive Then
                        ' The same rule applies to plain text: a match in either body form is
                        ' enough.
                        If (m.mBody.Contains(EmailBody) = False) And (m.mBodyHTML.Contains(EmailBody) = False) Then Return False
                    Else
                        If (m.mBody.ToLower.Contains(EmailBody.ToLower) = False) And (m.mBodyHTML.ToLower.Contains(EmailBody.ToLower) = False) Then Return False
                    End If
                End If

            End If

            ' The message is recorded only after a full match. gMailTrigger is a single global, so
            ' each firing overwrites the message index left by an earlier one.
            TriggerTrue_Body = m.mBody
            TriggerTrue_BodyHTML = m.mBodyHTML
            TriggerTrue_Time = TimeVal
            TriggerTrue_Subject = m.mSubject
            TriggerTrue_From = m.mFrom
            Global_Vars2.gMailTrigger = m.mIndex

            Return True

        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Checking POP MAIL trigger true: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

End Class

' Holds the settings for an event action that speaks either a text string or the contents of a
' file, along with the speaker clients that should hear it. ProcessPostUI parses the posted web
' form into the public fields and SCList. ActionConfigured checks those fields and records the
' result as the ACTION_CONFIGURED bit in the Misc flags. FormatUI renders the same state back as
' an HTML summary. GetSpeakFileContents and the AddDestination overloads turn file text and
' destination strings into lines and speaker entries for callers elsewhere.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


''' <summary>
''' The OptionalField(VersionAdded:=2) fields let binary streams that lack them still deserialize
''' instead of failing on the missing member.
''' </summary>
<Serializable()>
Public Class EvACT_SPEAK
    Implements EvAct_BASE

    Private mvarevref As Integer

    Private mvaraction_order As Integer

    <OptionalField(VersionAdded:=2)> Public mvarTriggerGroupID As Short
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Bit set of evActMISC flags read and written by MiscCheck, Misc_Set, Misc_Clear and Misc;
    ''' reading ActionConfigured also rewrites its ACTION_CONFIGURED bit.
    ''' </summary>
    Private mvar_aMisc As UInteger
    Private mvarActionAdvanced As Boolean
    <OptionalField(VersionAdded:=2), Newtonsoft.Json.JsonIgnore()> Public speak_to_phone As Boolean = True
    ''' <summary>
    ''' With DefaultValueHandling.Populate, Json.NET assigns the DefaultValue attribute's value when
    ''' the property is absent from the JSON, so older JSON still gets these defaults.
    ''' </summary>
    <OptionalField(VersionAdded:=2), DefaultValue(True), JsonProperty(DefaultValueHandling:=DefaultValueHandling.Populate)> Public StripHTML As Boolean = True
    ''' <summary>
    ''' Destination speaker clients; may be Nothing until SCListReset, ProcessPostUI or the string
    ''' AddDestination creates it.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public SCList As List(Of clsSpeakerClientInfo)
    <OptionalField(VersionAdded:=2), DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.Populate)> Public SpeakFile As Boolean = False
    <OptionalField(VersionAdded:=2), DefaultValue(""), JsonProperty(DefaultValueHandling:=DefaultValueHandling.Populate)> Public SpeakFileName As String = ""

    Private mvarUnlisted As Boolean
    <OptionalField(VersionAdded:=2), DefaultValue(""), JsonProperty(DefaultValueHandling:=DefaultValueHandling.Populate)> Public speak_string As String = ""
    <OptionalField(VersionAdded:=2), DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.Populate)> Public audio_wait As Boolean
    ''' <summary>
    ''' Never returns Nothing: a null stored or assigned message becomes an empty string.
    ''' </summary>
    <JsonIgnore()> Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = Value
            End If
        End Set
    End Property

    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Speak Something"
        End Get
    End Property

    ''' <summary>
    ''' True when any bit of CheckMisc is set, not only when all are; with a two-flag mask and only
    ''' one flag set, the result is still True.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) <> 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Set the Misc bit
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' OR turns on only the given bits and leaves the others as they are.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    ''' <summary>
    ''' Clear the Misc bit
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' AND NOT turns off only the given bits.
        mvar_aMisc = mvar_aMisc And Not (Misc)
    End Sub

    ''' <summary>
    ''' Get all of the Misc bits (at once)
    ''' </summary>
    Public Property Misc() As UInteger Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInteger)
            mvar_aMisc = Value
        End Set
    End Property

    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(ByVal value As Integer)
            mvarevref = value
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Populate), DefaultValue(0)> Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return Me.mvaraction_order
        End Get
        Set(ByVal value As Integer)
            Me.mvaraction_order = value
        End Set
    End Property

    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_SPEAK
        End Get
    End Property

    ''' <summary>
    ''' Always reports True; assigned values are discarded.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Set(value As Boolean)

        End Set
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Leaves SCList non-null and empty, creating it if needed, so later Add calls have a list to
    ''' work on.
    ''' </summary>
    Public Sub SCListReset()
        Try
            If SCList Is Nothing Then
                SCList = New List(Of clsSpeakerClientInfo)
            Else
                SCList.Clear()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Compares the joined "host:instance" text exactly, so an entry stored with Instance "*"
    ''' matches only when instance is "*" too; a Nothing SCList raises inside the Try and the result
    ''' is False.
    ''' </summary>
    Public Function IsSpeakerSelected(host As String, instance As String) As Boolean
        Try
            For Each sc As clsSpeakerClientInfo In SCList
                If sc.Host & ":" & sc.Instance = host & ":" & instance Then Return True
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reading this property has side effects: it turns null file name and text into empty strings
    ''' and sets or clears the ACTION_CONFIGURED bit to match the result.
    ''' </summary>
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bAns As Boolean = False

            If SpeakFileName Is Nothing Then SpeakFileName = ""
            If speak_string Is Nothing Then speak_string = ""

            ' In file mode the name must be non-empty and the file must exist now; in text mode
            ' any non-empty speak_string counts, even whitespace only.
            If SpeakFile Then
                If Not String.IsNullOrEmpty(SpeakFileName) Then
                    If System.IO.File.Exists(SpeakFileName) Then
                        bAns = True
                    End If
                Else
                    bAns = False
                End If
            Else
                bAns = Not String.IsNullOrEmpty(speak_string)
            End If

            If bAns = True Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            Return bAns


        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string; the form markup is not built here.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New System.Text.StringBuilder

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Data is the URL-encoded form body; the return value is a message for the user, empty when
    ''' nothing needs reporting.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        'data is the whole string of information posed back by the web page

        'now time to load Parameter string into a NameValueCollection
        '(this saves us from parsing it manually)

        If StringIsNullOrEmpty(Data) Then Return ""
        Dim nvc As Specialized.NameValueCollection
        Dim stb As New System.Text.StringBuilder
        Dim key As String, value As String
        Dim ctrl As eventsPageBuilder.EventWebControlInfo
        Dim sl As List(Of clsSpeakerClientInfo)
        Dim sparts() As String
        Dim dests As New List(Of clsSpeakerClientInfo)
        Dim sc As clsSpeakerClientInfo
        Dim needsConversion As Boolean = False
        Dim speakFileExist As Boolean = False
        Dim ans As String

        Try
            sl = GetSpeakerClientList()


            'let .Net take care of header processing
            nvc = System.Web.HttpUtility.ParseQueryString(Data)

            'examine the name value pairs
            If Not nvc Is Nothing Then
                If nvc.Count > 0 Then
                    For i As Integer = 0 To nvc.Count - 1
                        key = nvc.GetKey(i)
                        ' Every value is trimmed here, so the fields below never store leading or
                        ' trailing spaces.
                        value = nvc(key).Trim
                        ' make sure its not only the post values
                        If StringIsNullOrEmpty(key) Then Continue For
                        ' Blank keys and the "id" field carry no action setting.
                        If key.Trim = "id" Then Continue For

                        'NOTE: if we needed exact key match case, we should look at nvc.GetValues   (String[])

                        'Process Post Data
                        ctrl = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                        ' Only keys that eventsPageBuilder can decode and whose TriggerORActionID
                        ' equals ActionID belong to this action; all other form fields are
                        ' ignored.
                        Select Case ctrl.Decoded
                            Case True
                                If ctrl.TriggerORActionID = ActionID Then
                                    Select Case ctrl.Name_or_ID
                                        ' The value is a "|"-separated list, each part decoded by
                                        ' SCStringDecode; for "pc1:Default|pc2" both parts that
                                        ' decode are kept, and "pc2" sets needsConversion because
                                        ' it has no colon.
                                        Case "SpeakerClients"
                                            If Not value Is Nothing AndAlso Not String.IsNullOrEmpty(value.Trim) Then
                                                sparts = Strings.Split(value, "|")
                                                If Not sparts Is Nothing AndAlso sparts.Length > 0 Then
                                                    For Each spart As String In sparts
                                                        sc = SCStringDecode(spart)
                                                        If Not sc Is Nothing Then
                                                            If Not spart.Contains(":") Then
                                                                needsConversion = True
                                                            End If

                                                            dests.Add(sc)
                                                        End If
                                                    Next
                                                End If

                                            End If
                                            ' SCList is replaced wholesale by the decoded entries,
                                            ' so an empty SpeakerClients value clears every
                                            ' destination.
                                            If Me.SCList Is Nothing Then
                                                Me.SCList = New List(Of clsSpeakerClientInfo)
                                            Else
                                                Me.SCList.Clear()
                                            End If

                                            For Each sc In dests
                                                If sc Is Nothing Then
                                                    Continue For
                                                End If
                                                Me.SCList.Add(sc)

                                            Next
                                        ' Checkbox values compare case-insensitively against
                                        ' "checked" and "unchecked"; any other value leaves the
                                        ' flag unchanged.
                                        Case "RouteToPhone"
                                            If value.Trim.ToLower = "checked" Then
                                                Me.speak_to_phone = True
                                            ElseIf value.Trim.ToLower = "unchecked" Then
                                                Me.speak_to_phone = False
                                            End If

                                        Case "SpeakText"
                                            Me.speak_string = value
                                        Case "WaitFinish"
                                            If value.Trim.ToLower = "checked" Then
                                                Me.audio_wait = True
                                            ElseIf value.Trim.ToLower = "unchecked" Then
                                                Me.audio_wait = False
                                            End If
                                        Case "SpeakFile"
                                            If value.Trim.ToLower = "checked" Then
                                                Me.SpeakFile = True
                                            ElseIf value.Trim.ToLower = "unchecked" Then
                                                Me.SpeakFile = False
                                            End If
                                        Case "SpeakFileName"
                                            Me.SpeakFileName = value.Trim

                                            ' A leading slash or backslash makes the name relative
                                            ' to the FixPath("/") directory: the first character
                                            ' is dropped and the rest is appended to
                                            ' DirectoryInfo.FullName, so "\x.txt" becomes that
                                            ' FullName followed by "x.txt".
                                            If value.StartsWith("\") Or value.StartsWith("/") Then
                                                Dim di As System.IO.DirectoryInfo = Nothing
                                                di = New System.IO.DirectoryInfo(FixPath("/"))
                                                Me.SpeakFileName = di.FullName & Me.SpeakFileName.Substring(1)
                                            End If

                                            ' A missing file only adds a warning; the name is
                                            ' still saved, and errors from File.Exists are
                                            ' ignored.
                                            Try
                                                If Not System.IO.File.Exists(Me.SpeakFileName) Then
                                                    stb.Append("The file " & System.Web.HttpUtility.HtmlEncode(Me.SpeakFileName) & " does not exist.")
                                                End If
                                            Catch
                                            End Try
                                    End Select
                                End If

                        End Select
                    Next i
                End If
            End If

        Catch ex As Exception
            ' Fields assigned before the exception keep their new values; the error is both logged
            ' and returned to the page.
            WriteMon("Error", "Exception in Speak Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Speak Action/Process Post UI: " & ex.Message)
        End Try

        ans = stb.ToString
        If ans Is Nothing Then ans = ""
        ' The format-conversion notice is shown only when there is no other message.
        If String.IsNullOrEmpty(ans) And needsConversion Then ans = "One or more of your Speaker client entries was modified to be in Host:Instance format."
        Return ans

    End Function

    ''' <summary>
    ''' Delegates to FormatUI, so both interface members return the same HTML.
    ''' </summary>
    Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    ''' <summary>
    ''' FormatUI()
    ''' Returns HTML to display the current State of the Action UI
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' Builds the HTML summary; the spoken text, file name and client names are HTML-encoded,
        ' and the class names passed to HTML_Font mark errors, selections and options.
        Dim stb As New System.Text.StringBuilder
        Dim bFirstDone As Boolean = False
        Try
            stb.Append("Speak ")
            If speak_string Is Nothing Then speak_string = ""
            ' Mirrors ActionConfigured: file mode reports a missing name or file, text mode
            ' reports empty text.
            If SpeakFile Then
                If String.IsNullOrEmpty(SpeakFileName) Then
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No File Set To Be Spoken)</font>")
                Else
                    If Not System.IO.File.Exists(SpeakFileName) Then
                        stb.Append(HTML_Font("", "", "event_Txt_Error") & "(File To Speak Not Found:" & System.Web.HttpUtility.HtmlEncode(SpeakFileName) & ")</font>")
                    Else
                        stb.Append("the contents of file: " & HTML_Font("", "", "event_Txt_Selection") & System.Web.HttpUtility.HtmlEncode(SpeakFileName) & "</font>")
                    End If
                End If
            Else
                If String.IsNullOrEmpty(speak_string) Then
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(Nothing Set To Speak)</font>")
                Else
                    stb.Append(HTML_Font("", "", "event_Txt_Selection") & System.Web.HttpUtility.HtmlEncode(speak_string) & "</font>")
                End If
            End If


            ' The first client follows "To:" on the same line; each later one starts a new line
            ' indented by 12 non-breaking spaces so the names line up.
            If Not Me.SCList Is Nothing AndAlso Me.SCList.Count > 0 Then
                stb.Append("<br>" & vbCrLf & AddNBSP(6) & "To:" & "&nbsp;")

                For Each sc As clsSpeakerClientInfo In Me.SCList
                    If sc Is Nothing Then
                        Continue For
                    End If

                    If bFirstDone = False Then
                        stb.Append(HTML_Font("", "", "event_Txt_Selection"))
                        stb.Append(System.Web.HttpUtility.HtmlEncode(SCString(sc)))
                        stb.Append("</font>")
                        bFirstDone = True
                    Else
                        stb.Append("<br>" & vbCrLf & AddNBSP(12))
                        stb.Append(HTML_Font("", "", "event_Txt_Selection"))
                        stb.Append(System.Web.HttpUtility.HtmlEncode(SCString(sc)))
                        stb.Append("</font>")
                    End If
                Next
            End If

            ' The "And" line appears only when at least one option differs from its default, that
            ' is when waiting is on or phone routing is off.
            If Me.audio_wait = True Or Me.speak_to_phone = False Then stb.Append("<br>" & vbCrLf & AddNBSP(6) & "And ")

            If Me.audio_wait = True Then
                stb.Append(HTML_Font("", "", "event_Txt_Option"))
                stb.Append("Wait for Speaking To Finish")
                stb.Append("</font>")
            End If

            If Me.speak_to_phone = False Then
                ' With both options active the line reads "And Wait for Speaking To Finish and Do
                ' Not Route To Phone".
                If Me.audio_wait = True Then stb.Append(" and ")
                stb.Append(HTML_Font("", "", "event_Txt_Option"))
                stb.Append("Do Not Route To Phone")
                stb.Append("</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Speak Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Speak Action/Format UI: " & ex.Message)
        End Try

        Return stb.ToString
    End Function
    ''' <summary>
    ''' Returns Nothing for a null name, a missing file or an empty file; otherwise the non-blank
    ''' pieces, which may be an empty array when every piece is blank.
    ''' </summary>
    Public Function GetSpeakFileContents() As String()
        Dim lans As New List(Of String)

        If Me.SpeakFileName Is Nothing Then Return Nothing

        'does the file exist?
        If Not IO.File.Exists(Me.SpeakFileName) Then Return Nothing

        Dim sData As String = My.Computer.FileSystem.ReadAllText(Me.SpeakFileName)
        Dim ext As String = ""

        ext = IO.Path.GetExtension(Me.SpeakFileName).ToLower

        If sData Is Nothing Then Return Nothing
        If sData.Length < 1 Then Return Nothing

        Dim sparts() As String
        Dim sentences As Boolean = False

        'In case we dont get a CRLF but a direct HTML delimititer break up the seed text
        If sData.Contains(vbCrLf) Then
            sparts = Strings.Split(sData, vbCrLf)
        ElseIf sData.Contains(vbCr) Then
            sparts = Strings.Split(sData, vbCr)
        ElseIf sData.Contains(vbLf) Then
            sparts = Strings.Split(sData, vbLf)
        Else
            sparts = Strings.Split(sData, ".")
            sentences = True
        End If

        If sparts Is Nothing Then Return Nothing
        If sparts.Length < 1 Then Return Nothing

        For Each spart As String In sparts
            If spart Is Nothing Then Continue For
            ' Blank pieces are dropped, but kept pieces are not trimmed.
            If String.IsNullOrEmpty(spart.Trim) Then Continue For
            If sentences = True Then
                ' A period is added back to each sentence piece; "Hi. Bye" becomes "Hi." and "
                ' Bye.", so a final fragment gains a period it never had.
                lans.Add(spart & ".") ' add back our period
            Else
                lans.Add(spart)
            End If

        Next

        Return lans.ToArray
    End Function

    ''' <summary>
    ''' Appends the entry as given, with no validation or duplicate check; SCList must already exist
    ''' (see SCListReset), since any exception from Add is swallowed.
    ''' </summary>
    Public Sub AddDestination(ByVal sClient As clsSpeakerClientInfo)
        Try
            Try
                Me.SCList.Add(sClient)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Accepts a comma-separated list of "host:instance[:hst]" entries; "pc1:Default:hst, pc2" adds
    ''' pc1/Default with HSTouch set and pc2 with Instance "*".
    ''' </summary>
    Public Sub AddDestination(ByVal sDest As String)
        Dim tempSC As clsSpeakerClientInfo
        Dim tempObjs As New List(Of String)
        Dim sparts() As String, sParts2() As String
        If String.IsNullOrEmpty(sDest) Then Exit Sub
        If String.IsNullOrEmpty(sDest.Trim) Then Exit Sub

        'dest string may be a list of instances
        If sDest.Contains(",") Then
            sparts = Strings.Split(sDest, ",")
            If sparts Is Nothing Then Exit Sub

            For Each spart As String In sparts
                If spart Is Nothing Then Continue For
                If String.IsNullOrEmpty(spart.Trim) Then Continue For
                tempObjs.Add(spart)
            Next

        Else
            tempObjs.Add(sDest)
        End If

        If tempObjs Is Nothing Then Exit Sub
        If tempObjs.Count < 1 Then Exit Sub

        ' New entries are appended to any existing list rather than replacing it.
        If Me.SCList Is Nothing Then
            Me.SCList = New List(Of clsSpeakerClientInfo)
        End If

        For Each sp As String In tempObjs
            If sp Is Nothing Then Continue For
            If String.IsNullOrEmpty(sp.Trim) Then Continue For
            If sp.Contains(":") Then
                sParts2 = Strings.Split(sp, ":")
                ' Split on a string that contains ":" gives at least two parts, so host and
                ' instance are both available below.
                If sParts2.Length < 2 Then Exit Sub
                tempSC = New clsSpeakerClientInfo
                tempSC.Host = sParts2(0).Trim
                tempSC.Instance = sParts2(1).Trim
                If sParts2.Length > 2 Then
                    ' The optional third segment sets HSTouch only when it equals "hst" ignoring
                    ' case; any further segments are ignored.
                    If sParts2(2).Trim.ToLower = "hst" Then tempSC.HSTouch = True
                End If
                Me.SCList.Add(tempSC)


            Else
                ' A bare host name becomes an entry whose Instance is "*".
                tempSC = New clsSpeakerClientInfo
                tempSC.Host = sp.Trim
                tempSC.Instance = "*"
                Me.SCList.Add(tempSC)
            End If


        Next

    End Sub
End Class

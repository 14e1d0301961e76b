''' <summary>
''' Voice command trigger: fires when a recognised phrase equals one of its phrases, from anywhere, a speaker client, a phone line or listed clients.
''' </summary>
<Serializable()>
Public Class EvTrig_VOICE_REC
    Implements EvTrig_BASE

    Private mvarMessage As String = ""
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' The flag word holds BUILD_WITH_CONFIRM as well as TRIGGER_CONFIGURED, so the confirm setting
    ''' is saved with iTrigMisc.
    ''' </summary>
    Private mvarTrigMISC As UInt32

    <Newtonsoft.Json.JsonIgnore()>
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

    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            ' Every sub-type answers False, so a voice command can only be a trigger and never a
            ' condition.
            Return False
        End Get
    End Property

    Public ReadOnly Property HasConditions As Boolean
        Get
            Return HasConditions(mvarTriggerSubType)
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

    Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            ' Four sub-types, matching the cases in SubTriggerName and the loop in BuildUI.
            Return 4
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return SubTriggerName(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' An unset sub-type (0) or any number over 4 gives an empty name.
            Select Case iSubTrig
                Case 1 : Return "From any source"
                Case 2 : Return "From a speaker client"
                Case 3 : Return "From a phone line"
                Case 4 : Return "From specific speaker clients"
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' As in the other triggers, reading this refreshes the TRIGGER_CONFIGURED flag bit as
            ' a side effect.
            Dim Configured As Boolean = IsConfigured()
            If Configured Then
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If
            Return Configured
        End Get
    End Property

    Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
        Get
            Return "A Voice Command is Recognized..."
        End Get
    End Property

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
            Return TRIGGER_TYPE.TYPE_VOICE_REC
        End Get
    End Property

    Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(ByVal value As UInteger)
            mvarTrigMISC = value
        End Set
    End Property

    Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        ' True when any bit of CheckMisc is set in the flag word.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        ' Sets only the given bits.
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' Clears only the given bits and keeps the rest.
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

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

    ''' <summary>
    ''' The phrase; several phrases are separated by "|".
    ''' </summary>
    Public VoiceCommand As String = ""
    Public VoiceCommandType As Integer = 0
    ''' <summary>
    ''' The speaker clients the phrase must come from (sub-trigger 4).
    ''' </summary>
    Public SCList As List(Of clsSpeakerClientInfo)

    Private Function IsConfigured() As Boolean
        ' A phrase is always needed. Sub-types 1 to 3 need nothing more, sub-type 4 needs at least
        ' one listed client, and any other sub-type is never configured.
        If Global_Utils.StringIsNullOrEmpty(VoiceCommand) Then Return False
        Select Case mvarTriggerSubType
            Case 1 To 3 : Return True
            Case 4 : Return SCList IsNot Nothing AndAlso SCList.Count > 0
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' True when the phrase is to be confirmed before the event runs.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property VRConfirm As Boolean
        Get
            ' The confirm setting is kept as a flag bit rather than a field, so it travels inside
            ' iTrigMisc.
            Return Misc(evTrigMISC.BUILD_WITH_CONFIRM)
        End Get
    End Property

    Public Sub SetVRConfirm(bConfirm As Boolean)
        If bConfirm Then
            Misc_Set(evTrigMISC.BUILD_WITH_CONFIRM)
        Else
            Misc_Clear(evTrigMISC.BUILD_WITH_CONFIRM)
        End If
    End Sub

    ''' <summary>
    ''' Leaves an empty list that is not Nothing. ProcessPostUI calls this before re-adding clients,
    ''' so a posted list replaces the old one.
    ''' </summary>
    Public Sub ClearClientList()
        If SCList Is Nothing Then
            SCList = New List(Of clsSpeakerClientInfo)
        Else
            SCList.Clear()
        End If
    End Sub

    Public Sub AddClient(sClient As clsSpeakerClientInfo)
        ' Null entries are ignored.
        If sClient Is Nothing Then Exit Sub
        If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
        ' Duplicates are dropped through the wildcard-aware test. If "den:*" is already listed,
        ' "den:2" is skipped. If "den:1" is listed, "den:*" is skipped too, because the instance
        ' "*" passed in matches any entry for that host.
        If IsSpeakerSelected(sClient.Host, sClient.Instance) Then Exit Sub
        SCList.Add(sClient)
    End Sub

    ''' <summary>
    ''' A client entry with instance "*" stands for every instance of its host.
    ''' </summary>
    Public Function IsSpeakerSelected(ByVal host As String, instance As String) As Boolean
        ' With no list, nothing is selected.
        If SCList Is Nothing Then Return False
        If host Is Nothing Then host = ""
        If instance Is Nothing Then instance = ""
        For Each sClient As clsSpeakerClientInfo In SCList
            If sClient Is Nothing Then Continue For
            ' Hosts are compared trimmed and ignoring case.
            If sClient.Host.Trim.ToLower <> host.Trim.ToLower Then Continue For
            ' A "*" on either side matches any instance. Otherwise instances must match, trimmed
            ' and ignoring case.
            If sClient.Instance.Trim = "*" Or instance.Trim = "*" Or sClient.Instance.Trim.ToLower = instance.Trim.ToLower Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the recognised phrase (or the raw command) equals one of the phrases, ignoring
    ''' case and outer spaces, and it came from where the sub-trigger asks: 1 anywhere, 2 a speaker
    ''' client (no phone line), 3 a phone line, 4 one of the listed clients (Host is "host" or
    ''' "host:instance").
    ''' </summary>
    Public Function TriggerTrue(ByVal Phrase As String, ByVal Voice_CMD As String, ByVal RecID As Integer, ByVal Host As String, ByVal VRFrom As Integer, ByVal Phone_Line As Integer) As Boolean
        Try
            ' This also refreshes the TRIGGER_CONFIGURED flag before any matching is done.
            If Not TriggerConfigured Then Return False
            Dim bMatch As Boolean = False
            ' Empty pieces are skipped, so "lights on||lights off" holds two phrases. A match
            ' against either the recognised phrase or the raw command is enough.
            For Each p As String In VoiceCommand.Split("|"c)
                If Global_Utils.StringIsNullOrEmpty(p) Then Continue For
                If Phrase IsNot Nothing AndAlso p.Trim.ToLower = Phrase.Trim.ToLower Then bMatch = True
                If Voice_CMD IsNot Nothing AndAlso p.Trim.ToLower = Voice_CMD.Trim.ToLower Then bMatch = True
            Next
            If Not bMatch Then Return False
            Select Case mvarTriggerSubType
                Case 1 : Return True
                Case 2 : Return Phone_Line = 0
                Case 3 : Return Phone_Line > 0
                Case 4
                    If Host Is Nothing Then Host = ""
                    Dim h As String = Host
                    Dim inst As String = "*"
                    ' Host is split at its first colon. "kitchen:2" is checked as host "kitchen",
                    ' instance "2", and "a:b:c" as host "a", instance "b:c". A host with no colon
                    ' uses instance "*", which matches any listed instance of that host.
                    If Host.Contains(":") Then
                        h = Host.Substring(0, Host.IndexOf(":"))
                        inst = Host.Substring(Host.IndexOf(":") + 1)
                    End If
                    Return IsSpeakerSelected(h, inst)
            End Select
        Catch ex As Exception
            ' The error is logged, and the function then returns False.
            Global_Utils.WriteMon("Error", "Checking voice trigger: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return False
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            ' The text box shows the stored phrases still joined by "|", so several phrases are
            ' edited as one string.
            Dim tb As New clsJQuery.jqTextBox("VoicePhrase" & sUnique, "text", VoiceCommand, "Events", 40, True)
            sb.Append("The phrase: " & tb.Build)
            Dim dd As New clsJQuery.jqDropList("VoiceSubType" & sUnique, "Events", True)
            For i As Integer = 1 To SubTriggerCount
                ' All four sub-types are always offered, because none of them depends on
                ' Condition.
                dd.AddItem(SubTriggerName(i), i.ToString, i = mvarTriggerSubType)
            Next
            sb.Append(Web_UI_Util.AddNBSP(1) & dd.Build)
            Dim cb As New clsJQuery.jqCheckBox("VoiceConfirm" & sUnique, "Confirm", "Events", True, True)
            ' The check box is loaded from the flag bit, not from a field.
            cb.checked = VRConfirm
            sb.Append(Web_UI_Util.AddNBSP(1) & cb.Build)
            ' The client box appears only for sub-type 4. It lists entries as host:instance joined
            ' by "|", the same format that ProcessPostUI reads back, so the text survives a round
            ' trip.
            If mvarTriggerSubType = 4 Then
                Dim clients As String = ""
                If SCList IsNot Nothing Then
                    For Each c As clsSpeakerClientInfo In SCList
                        If c Is Nothing Then Continue For
                        If clients <> "" Then clients &= "|"
                        clients &= c.Host & ":" & c.Instance
                    Next
                End If
                Dim tc As New clsJQuery.jqTextBox("VoiceClients" & sUnique, "text", clients, "Events", 40, True)
                sb.Append("<br>" & vbCrLf & "Speaker clients (host:instance|...): " & tc.Build)
            End If
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception building voice trigger UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                ' Keys that belong to another trigger or group are skipped.
                If EInfo.EventTriggerGroupID <> mvarTriggerGroupID Or EInfo.TriggerORActionID <> TriggerID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "VoicePhrase"
                        VoiceCommand = value
                    Case "VoiceSubType"
                        ' Non-numeric text leaves the sub-type unchanged, and out-of-range numbers
                        ' are stored as given.
                        If IsNumeric(value) Then mvarTriggerSubType = CInt(value)
                    Case "VoiceConfirm"
                        ' A posted value of "checked" or "on" (any case) sets confirmation, and
                        ' any other value clears it. If the box is not posted at all, the flag is
                        ' left unchanged.
                        SetVRConfirm(value.ToLower = "checked" Or value.ToLower = "on")
                    Case "VoiceClients"
                        ' The posted text replaces the whole client list rather than adding to it.
                        ClearClientList()
                        For Each s As String In value.Split("|"c)
                            If Global_Utils.StringIsNullOrEmpty(s) Then Continue For
                            Dim c As New clsSpeakerClientInfo
                            ' "den:2" becomes host "den", instance "2". A bare "den" becomes host
                            ' "den" with instance "*", meaning every instance.
                            If s.Contains(":") Then
                                c.Host = s.Substring(0, s.IndexOf(":")).Trim
                                c.Instance = s.Substring(s.IndexOf(":") + 1).Trim
                            Else
                                c.Host = s.Trim
                                c.Instance = "*"
                            End If
                            ' AddClient drops an entry that an earlier one already covers, so the
                            ' order of entries in the text decides which one is kept.
                            AddClient(c)
                        Next
                End Select
            Next
        Catch ex As Exception
            ' Values set before the exception stay in place.
            sb.Append("Exception processing the voice trigger: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' Without a phrase only the error text is shown.
        If Global_Utils.StringIsNullOrEmpty(VoiceCommand) Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No phrase has been entered.)</font>"
        Dim s As String = "The phrase " & sel & VoiceCommand & "</font> is recognized"
        Select Case mvarTriggerSubType
            ' Sub-type 1 adds no source text, so the line ends at "is recognized".
            Case 2 : s &= " from a speaker client"
            Case 3 : s &= " from a phone line"
            Case 4
                s &= " from "
                ' An empty or missing list leaves the text ending in "from ".
                If SCList IsNot Nothing Then
                    Dim first As Boolean = True
                    For Each c As clsSpeakerClientInfo In SCList
                        If c Is Nothing Then Continue For
                        ' Clients are joined by commas, each wrapped in the selection font.
                        s &= IIf(first, "", ", ") & sel & c.Host & ":" & c.Instance & "</font>"
                        first = False
                    Next
                End If
        End Select
        ' The confirm note is added for every sub-type.
        If VRConfirm Then s &= " (with confirmation)"
        Return s
    End Function
#End Region

End Class

''' <summary>
''' Audio action: mutes, unmutes, pauses or unpauses the audio of speaker clients.
''' </summary>
<Serializable()>
Public Class EvACT_CHANGE_AUDIO
    Implements EvAct_BASE

    ''' <summary>
    ''' Backing fields for the interface properties; mvar_aMisc is the bit-flag word that MiscCheck,
    ''' Misc_Set, Misc_Clear and the Misc property all act on.
    ''' </summary>
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    ''' <summary>
    ''' Starts as an empty string, and both accessors of UIMessage turn Nothing into "", so callers
    ''' never get Nothing back.
    ''' </summary>
    Private mvarMessage As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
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

    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Mute/Pause the Audio"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' The And of the flag word with the checked flag yields a number, and VB treats any
        ' nonzero result as True; with flags 5 (values 1 and 4) a check of 4 gives 4 and True,
        ' while a check of 2 gives 0 and False.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or adds the given bits and leaves every other bit as it was; setting a bit that is
        ' already set changes nothing.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not removes only the given bits; flags 5 cleared of 4 leave 1.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub

    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
            mvar_aMisc = value
        End Set
    End Property

    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property

    ''' <summary>
    ''' With DefaultValue 0 and IgnoreAndPopulate, Json.NET leaves an order of 0 out of the JSON and
    ''' fills in 0 when the property is absent on reading.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property

    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_CHANGE_AUDIO
        End Get
    End Property

    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return mvarActionAdvanced
        End Get
        Set(value As Boolean)
            mvarActionAdvanced = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears ACTION_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bConfigured As Boolean = IsConfigured()
            If bConfigured Then
                ' Keeps the stored ACTION_CONFIGURED bit in step with IsConfigured, so a MiscCheck
                ' on that bit tells what the last read of this property found, not the present
                ' state.
                Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return bConfigured
        End Get
    End Property

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        FormatUIBS = FormatUI()
    End Function

    ''' <summary>
    ''' These numbers are what the BuildUI drop list posts and what audio_value takes back; MUTE
    ''' through UNPAUSE must stay 1 to 4 because BuildUI loops over 1 To 4 and IsConfigured tests
    ''' that range.
    ''' </summary>
    Public Enum CHANGE_AUDIO_EVENT As Integer
        NONE = 0
        MUTE = 1
        UNMUTE = 2
        PAUSE = 3
        UNPAUSE = 4
    End Enum

    ''' <summary>
    ''' What is done to the audio, and on which speaker clients (none listed = all of them).
    ''' </summary>
    Public AudioEvent As CHANGE_AUDIO_EVENT = CHANGE_AUDIO_EVENT.NONE
    ''' <summary>
    ''' May be Nothing; every method here checks for that and skips Nothing entries.
    ''' </summary>
    Public SCList As List(Of clsSpeakerClientInfo)

    ''' <summary>
    ''' AudioEvent as the number the event page posts.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property audio_value As Integer
        Get
            Return AudioEvent
        End Get
        Set(value As Integer)
            ' The integer becomes the enum without a range check, so a posted 9 is stored as is
            ' and only makes IsConfigured return False.
            AudioEvent = value
        End Set
    End Property

    Public Sub SCListReset()
        ' Replaces a missing list rather than leaving Nothing, so after this call SCList is always
        ' an empty list.
        If SCList Is Nothing Then
            SCList = New List(Of clsSpeakerClientInfo)
        Else
            SCList.Clear()
        End If
    End Sub

    Public Function IsSpeakerSelected(ByVal host As String, instance As String) As Boolean
        If SCList Is Nothing Then Return False
        For Each sClient As clsSpeakerClientInfo In SCList
            If sClient Is Nothing Then Continue For
            ' Clients match on the exact, case-sensitive "host:instance" text, so "Den:1" and
            ' "den:1" count as different speakers.
            If sClient.Host & ":" & sClient.Instance = host & ":" & instance Then Return True
        Next
        Return False
    End Function

    Public Sub AddDestination(sClient As clsSpeakerClientInfo)
        If sClient Is Nothing Then Exit Sub
        If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
        ' A client already listed under the same host:instance is not added again, so the first
        ' entry is the one kept.
        If IsSpeakerSelected(sClient.Host, sClient.Instance) Then Exit Sub
        SCList.Add(sClient)
    End Sub

    Private Function IsConfigured() As Boolean
        ' Only MUTE to UNPAUSE count; NONE or any out-of-range number stored through audio_value
        ' leaves the action unconfigured.
        Return AudioEvent >= CHANGE_AUDIO_EVENT.MUTE And AudioEvent <= CHANGE_AUDIO_EVENT.UNPAUSE
    End Function

    Private Shared Function ActionText(a As CHANGE_AUDIO_EVENT) As String
        Select Case a
            Case CHANGE_AUDIO_EVENT.MUTE : Return "Mute"
            Case CHANGE_AUDIO_EVENT.UNMUTE : Return "Unmute"
            Case CHANGE_AUDIO_EVENT.PAUSE : Return "Pause"
            Case CHANGE_AUDIO_EVENT.UNPAUSE : Return "Unpause"
            ' The empty text is only reachable for NONE or unknown values, which BuildUI never
            ' passes and FormatUI only passes after IsConfigured has succeeded.
            Case Else : Return ""
        End Select
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            Dim da As New clsJQuery.jqDropList("AudioAction" & sUnique, "Events", True)
            ' The blank entry posts "0", so choosing it sets AudioEvent back to NONE and the
            ' action reads as unconfigured.
            da.AddItem("", "0", AudioEvent = CHANGE_AUDIO_EVENT.NONE)
            For i As Integer = 1 To 4
                ' i is used as the enum value for its label, and the item for the current
                ' AudioEvent is marked selected.
                da.AddItem(ActionText(i), i.ToString, i = AudioEvent)
            Next
            sb.Append(da.Build & " the audio on ")
            Dim clients As String = ""
            If SCList IsNot Nothing Then
                For Each c As clsSpeakerClientInfo In SCList
                    If c Is Nothing Then Continue For
                    ' Clients are joined as "host:instance" with "|" between them, the same form
                    ' ProcessPostUI splits apart, so a saved list appears in the box ready to post
                    ' back unchanged.
                    If clients <> "" Then clients &= "|"
                    clients &= c.Host & ":" & c.Instance
                Next
            End If
            Dim tc As New clsJQuery.jqTextBox("AudioClients" & sUnique, "text", clients, "Events", 40, True)
            sb.Append(tc.Build & " (host:instance|..., empty for all speaker clients)")
        Catch ex As Exception
            ' Errors are logged, and the partly built HTML is still returned.
            Global_Utils.WriteMon("Error", "Exception in Change Audio Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' An empty post changes nothing and reports no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                ' The "id" entry names the page control rather than a setting, so it is skipped.
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                ' The key is decoded into the control's name and the action it belongs to; keys
                ' that don't decode, or that belong to another action on the same page, are
                ' skipped, so one post can carry several actions' fields.
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "AudioAction"
                        ' A non-numeric choice is ignored without a message, leaving the earlier
                        ' AudioEvent.
                        If IsNumeric(value) Then audio_value = CInt(value)
                    Case "AudioClients"
                        ' The list is rebuilt from the posted text each time, so an empty box
                        ' clears it and the action then covers all speaker clients.
                        SCListReset()
                        For Each s As String In value.Split("|"c)
                            If Global_Utils.StringIsNullOrEmpty(s) Then Continue For
                            Dim c As New clsSpeakerClientInfo
                            ' The text is split at the first colon: "den:1|kitchen" gives host
                            ' "den" with instance "1", and host "kitchen" with instance "*".
                            If s.Contains(":") Then
                                c.Host = s.Substring(0, s.IndexOf(":")).Trim
                                c.Instance = s.Substring(s.IndexOf(":") + 1).Trim
                            Else
                                c.Host = s.Trim
                                c.Instance = "*"
                            End If
                            ' AddDestination drops repeats, so "den:1|den:1" yields one entry.
                            AddDestination(c)
                        Next
                End Select
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Change Audio Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Change Audio Action/Process Post UI: " & ex.Message)
        End Try
        ' An empty string means the post was taken without problems; otherwise it holds the error
        ' text for the page.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' This early return comes before any client is listed, so an unconfigured action shows
        ' only the error text.
        If Not IsConfigured() Then Return "Change audio: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No audio action has been selected.)</font>"
        Dim s As String = sel & ActionText(AudioEvent) & "</font> the audio on "
        ' An empty or missing list is shown as all speaker clients, matching what BuildUI's hint
        ' says an empty box means.
        If SCList Is Nothing OrElse SCList.Count < 1 Then Return s & sel & "all speaker clients</font>"
        Dim first As Boolean = True
        For Each c As clsSpeakerClientInfo In SCList
            If c Is Nothing Then Continue For
            ' The first flag keeps a comma from leading the list even when Nothing entries come
            ' first; two clients read "den:1, kitchen:*".
            s &= If(first, "", ", ") & sel & c.Host & ":" & c.Instance & "</font>"
            first = False
        Next
        Return s
    End Function

End Class

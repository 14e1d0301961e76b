''' <summary>
''' Notification action: posts a notification with a title and a message.
''' </summary>
<Serializable()>
Public Class EvACT_NOTIFICATION
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Bit flags made of evActMISC values. ACTION_CONFIGURED is set or cleared on each
    ''' ActionConfigured read, following whether a title or message is present.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    ''' <summary>
    ''' Excluded from JSON. Nothing is normalised to an empty string in both the getter and the
    ''' setter.
    ''' </summary>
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
            Return "Post a Notification"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' A nonzero AND of the flags and the mask means at least one of the mask's bits is set.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Removes only the bits in Misc.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub

    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
            ' Replaces the whole flag word, so ACTION_CONFIGURED may disagree with the fields
            ' until ActionConfigured is read again.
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
    ''' When the order is 0 it is not written to JSON, and a missing value is read back as 0.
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
            Return ACTION_TYPE.ACTION_NOTIFICATION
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
            ' Checks first, then stores the result as the ACTION_CONFIGURED flag.
            Dim bConfigured As Boolean = IsConfigured()
            If bConfigured Then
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
    ''' Title and text of the notification posted; replacement variables are filled in when it runs.
    ''' </summary>
    Public mvarNotificationTitle As String = ""
    Public mvarNotificationMessage As String = ""

    Private Function IsConfigured() As Boolean
        ' Either field is enough: a title with an empty message, or a message with no title, both
        ' count as configured. Or evaluates both sides, which is harmless here.
        Return Not Global_Utils.StringIsNullOrEmpty(mvarNotificationTitle) Or Not Global_Utils.StringIsNullOrEmpty(mvarNotificationMessage)
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        ' Null fields become empty strings before they go into the text boxes.
        If mvarNotificationTitle Is Nothing Then mvarNotificationTitle = ""
        If mvarNotificationMessage Is Nothing Then mvarNotificationMessage = ""
        ' The box IDs are "NotifyTitle" and "NotifyMessage" plus sUnique. ProcessPostUI matches
        ' the decoded Name_or_ID against those same two prefixes, so the names must change
        ' together.
        Dim tt As New clsJQuery.jqTextBox("NotifyTitle" & sUnique, "text", mvarNotificationTitle, "Events", 40, True)
        Dim tm As New clsJQuery.jqTextBox("NotifyMessage" & sUnique, "text", mvarNotificationMessage, "Events", 60, True)
        Return "Title: " & tt.Build & "<br>" & vbCrLf & "Message: " & tm.Build
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Nothing was posted, so the fields keep their values and no error is reported.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                ' The "id" key is skipped before decoding, so it is never treated as a control.
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                ' Posted values are trimmed before being stored, so a title of only spaces is
                ' stored as empty.
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                ' Keys that Util_Get_Control_Info cannot decode are skipped, and so are controls
                ' of other actions on the same page whose TriggerORActionID differs from ActionID.
                If Not EInfo.Decoded Then Continue For
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "NotifyTitle"
                        mvarNotificationTitle = value
                    Case "NotifyMessage"
                        mvarNotificationMessage = value
                End Select
            Next
        Catch ex As Exception
            ' The exception is both logged and returned. The loop stops at the failing key, so
            ' fields after it are not read.
            Global_Utils.WriteMon("Error", "Exception in Notification Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Notification Action/Process Post UI: " & ex.Message)
        End Try
        ' An empty result means no errors; otherwise it holds the exception text.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' When neither a title nor a message is entered, the summary shows the error text instead
        ' of the values.
        If Not IsConfigured() Then Return "Post a notification: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No title or message has been entered.)</font>"
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' Title and message sit in separate selection-font spans joined by " - ".
        Return "Post a notification: " & sel & mvarNotificationTitle & "</font> - " & sel & mvarNotificationMessage & "</font>"
    End Function

End Class

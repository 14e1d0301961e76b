''' <summary>
''' Remove-delayed-device action: removes the pending delayed device actions of the chosen devices.
''' </summary>
<Serializable()>
Public Class EvACT_REM_DEL_DEVICE
    Implements EvAct_BASE

    ''' <summary>
    ''' Backs evRef; nothing in this class reads it besides that property.
    ''' </summary>
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Holds evActMISC bit flags as one UInt32. MiscCheck, Misc_Set and Misc_Clear work on single
    ''' bits, while the Misc property reads or replaces the whole word.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' The getter and the setter both turn Nothing into an empty string, so UIMessage never
            ' returns Nothing.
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
            Return "Remove Delayed Device Actions"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' The test is true when any bit of CheckMisc is also set here. With flags 5 (binary 101),
        ' checking 4 gives 4 and True, and checking 2 gives 0 and False.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or adds the given bits and leaves all other bits as they were.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bits: flags 7 cleared with 2 become 5.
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
    ''' With IgnoreAndPopulate, Json.NET leaves an order of 0 out when writing and sets 0 when the
    ''' property is missing on reading.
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
            Return ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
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
            ' The flag is recomputed on each read, so it reflects the device list only as it stood
            ' at the last read.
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
    ''' The devices whose delayed device actions (the "(Delayed Action)" helper events) are removed.
    ''' </summary>
    Public selected_devices As New List(Of Integer)

    Public Function ReferencesDevice(dvRef As Integer) As Boolean
        ' A null list references no device.
        If selected_devices Is Nothing Then Return False
        Return selected_devices.Contains(dvRef)
    End Function

    Private Function IsConfigured() As Boolean
        ' Only a non-empty list is needed; the listed references are not checked against existing
        ' devices.
        Return selected_devices IsNot Nothing AndAlso selected_devices.Count > 0
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            If selected_devices IsNot Nothing Then
                For Each r As Integer In selected_devices
                    ' The control name embeds sUnique, "_dvRef" and the device reference, for
                    ' example "_dvRef12" for device 12. ProcessPostUI reads it back under the name
                    ' DevRemove and hands its Additional part to RefFromAdditional.
                    Dim cb As New clsJQuery.jqCheckBox("DevRemove" & sUnique & "_dvRef" & r.ToString, "Remove", "Events", True, True)
                    cb.checked = False
                    sb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & DeviceName(r) & "</font> " & cb.Build & "<br>" & vbCrLf)
                Next
            End If
            ' The add list is built with 0, the value that ProcessPostUI never adds.
            sb.Append("Add a device: " & EvACT_DEVICE.DeviceDropList("ActionDeviceList" & sUnique, 0).Build)
        Catch ex As Exception
            ' On an exception, the HTML built so far is still returned.
            Global_Utils.WriteMon("Error", "Exception in Remove Delayed Device Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' An empty post changes nothing and reports no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            ' Each key is passed to Util_Get_Control_Info. Keys it cannot decode, or that carry
            ' another action's ID, are skipped, so a post holding controls of several actions only
            ' touches this one.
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
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "ActionDeviceList"
                        If selected_devices Is Nothing Then selected_devices = New List(Of Integer)
                        ' Only positive numeric values not yet listed are added. Posting 42 twice
                        ' leaves one 42, and the drop list's 0 adds nothing.
                        If IsNumeric(value) AndAlso CInt(value) > 0 AndAlso Not selected_devices.Contains(CInt(value)) Then selected_devices.Add(CInt(value))
                    Case "DevRemove"
                        Dim r As Integer = EvACT_DEVICE.RefFromAdditional(EInfo.Additional)
                        ' A device is dropped only when its box comes back "checked" or "on".
                        ' Removing a reference that is not in the list leaves the list unchanged.
                        If (value.ToLower = "checked" Or value.ToLower = "on") And selected_devices IsNot Nothing Then selected_devices.Remove(r)
                End Select
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Remove Delayed Device Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            ' The result is an empty string on success and the exception text otherwise. Keys
            ' handled before the exception stay applied.
            sb.Append("Exception in Remove Delayed Device Action/Process Post UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' With no device selected, the summary shows the error text in place of a list.
        If Not IsConfigured() Then Return "Remove delayed device actions: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No device has been selected.)</font>"
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        Dim s As String = "Remove the delayed device actions of "
        Dim first As Boolean = True
        For Each r As Integer In selected_devices
            ' Devices appear in the order they were added, comma separated, each wrapped in the
            ' selection font. Devices 12 then 7 give the name of 12, a comma, then the name of 7.
            s &= If(first, "", ", ") & sel & DeviceName(r) & "</font>"
            first = False
        Next
        Return s
    End Function

End Class

''' <summary>
''' Device action: sets the chosen devices to the chosen values (and status texts), now or after a delay.
''' </summary>
<Serializable()>
Public Class EvACT_DEVICE
    Implements EvAct_BASE

    ''' <summary>
    ''' Backing fields for the interface properties; mvar_aMisc is the flag word shared by
    ''' MiscCheck, Misc_Set, Misc_Clear and Misc.
    ''' </summary>
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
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
            Return "Set Device Value"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' A nonzero And result counts as True; flags 3 checked against 2 give 2, which is True.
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
        ' Clears only the given bits, leaving all others as they were.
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
    ''' Json.NET leaves an order of 0 out of the output and puts 0 back when it is missing.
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
            Return ACTION_TYPE.ACTION_DEVICE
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
                ' Rewritten on each read, so the stored bit is only as current as the last read of
                ' this property.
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
    ''' One device of the action: the value it is set to (ControlValue, shown as ControlLabel) and
    ''' an optional status text. LegacyCheck -5 means the control is found by its value when the
    ''' action runs; older actions are matched by their label.
    ''' </summary>
    <Serializable()>
    Public Class clsDevAction
        ''' <summary>
        ''' Ref of the device to set; it also forms the "K" key under which the entry sits in
        ''' devices.
        ''' </summary>
        Public dvRef As Integer = 0
        Public ControlValue As Double = 0
        ''' <summary>
        ''' Filled by SetControlLabelFromControlValue whenever a value is posted; an entry just
        ''' added has an empty label until then.
        ''' </summary>
        Public ControlLabel As String = ""
        ''' <summary>
        ''' Optional status text; when empty, FormatUI says nothing about the status.
        ''' </summary>
        Public dvString As String = ""
        Public LegacyCheck As Integer = -5

        ''' <summary>
        ''' The label is what the device shows for the value: its control text, else its status
        ''' text, else the number.
        ''' </summary>
        Public Sub SetControlLabelFromControlValue()
            Try
                ' Any failure in the lookup is swallowed, and the method falls through to the
                ' plain number.
                Dim dv As DeviceClass = GetDeviceByRef(dvRef)
                If dv IsNot Nothing Then
                    Dim s As String = dv.VSPairs.GetStringControl(ControlValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                    ' Control text is tried first; if it is empty, the status text for the same
                    ' value is tried.
                    If Global_Utils.StringIsNullOrEmpty(s) Then s = dv.VSPairs.GetString(ControlValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                    If Not Global_Utils.StringIsNullOrEmpty(s) Then
                        ControlLabel = s
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Reached when there is no device, no text for the value or an error; a value of 50
            ' with no text gives "50".
            ControlLabel = ControlValue.ToString
        End Sub
    End Class

    ''' <summary>
    ''' A control offered for a device, as the event page lists them.
    ''' </summary>
    <Serializable()>
    Public Class ControlAction
        ''' <summary>
        ''' Set once by the constructor; controlsbyref passes 0 for the type and the use.
        ''' </summary>
        Public Label As String
        Public ControlType As Integer
        Public ControlValue As Double
        Public ControlUse As Integer

        Public Sub New(sLabel As String, iControlType As Integer, dValue As Double, iControlUse As Integer)
            Label = sLabel
            ControlType = iControlType
            ControlValue = dValue
            ControlUse = iControlUse
        End Sub
    End Class

    ''' <summary>
    ''' The devices in order, keyed "K" &amp; ref (one entry per device); read by position or key.
    ''' </summary>
    Public devices As New Specialized.OrderedDictionary
    ''' <summary>
    ''' How long after the action runs the devices are set; three seconds or more is done by a
    ''' delayed helper event.
    ''' </summary>
    Public delay As TimeSpan = New TimeSpan(0)

    ''' <summary>
    ''' A device already present is removed first and added again at the end, so re-adding ref 3 to
    ''' K1,K3,K5 gives K1,K5,K3 holding the new entry.
    ''' </summary>
    Public Sub DVAdd(dva As clsDevAction)
        If dva Is Nothing Then Exit Sub
        If devices Is Nothing Then devices = New Specialized.OrderedDictionary
        Dim key As String = "K" & dva.dvRef.ToString
        If devices.Contains(key) Then devices.Remove(key)
        devices.Add(key, dva)
    End Sub

    ''' <summary>
    ''' The old entry is removed before the index is applied, so the index counts positions after
    ''' removal: inserting ref 3 at 0 into K1,K2,K3 gives K3,K1,K2.
    ''' </summary>
    Public Sub DVInsert(index As Integer, dva As clsDevAction)
        If dva Is Nothing Then Exit Sub
        If devices Is Nothing Then devices = New Specialized.OrderedDictionary
        Dim key As String = "K" & dva.dvRef.ToString
        If devices.Contains(key) Then devices.Remove(key)
        ' A negative or too large index appends the entry instead of throwing.
        If index < 0 Or index > devices.Count Then index = devices.Count
        devices.Insert(index, key, dva)
    End Sub

    Public Function DVGetAll() As clsDevAction()
        Dim l As New List(Of clsDevAction)
        If devices Is Nothing Then Return l.ToArray
        For i As Integer = 0 To devices.Count - 1
            ' Entries that are not clsDevAction are skipped, so the array can be shorter than
            ' devices.Count.
            Dim d As clsDevAction = TryCast(devices(i), clsDevAction)
            If d IsNot Nothing Then l.Add(d)
        Next
        Return l.ToArray
    End Function

    Public Function DVRefsContain(dvRef As Integer) As Boolean
        If devices Is Nothing Then Return False
        ' Uses the same key form as DVAdd, so the check is a single dictionary lookup.
        Return devices.Contains("K" & dvRef.ToString)
    End Function

    ''' <summary>
    ''' The control this action sets on the device, as a list (empty when the device isn't in it).
    ''' </summary>
    Public Function controlsbyref(dvRef As Integer) As List(Of ControlAction)
        Dim l As New List(Of ControlAction)
        If Not DVRefsContain(dvRef) Then Return l
        ' The dictionary returns Object, which the assignment converts to clsDevAction.
        Dim d As clsDevAction = devices("K" & dvRef.ToString)
        ' Always exactly one entry: the stored label and value, with type and use given as 0.
        l.Add(New ControlAction(d.ControlLabel, 0, d.ControlValue, 0))
        Return l
    End Function

    Private Function IsConfigured() As Boolean
        ' One device is enough; the delay and the values play no part in the test.
        Return devices IsNot Nothing AndAlso devices.Count > 0
    End Function

    ''' <summary>
    ''' Drop list of every device (sorted by name) for picking one; also used by the remove-delayed
    ''' device action.
    ''' </summary>
    Friend Shared Function DeviceDropList(sName As String, Selected As Integer) As clsJQuery.jqDropList
        Dim ddl As New clsJQuery.jqDropList(sName, "Events", True)
        ' The placeholder posts "0", which ProcessPostUI ignores, and is selected whenever
        ' Selected is below 1.
        ddl.AddItem("(Select a Device)", "0", Selected < 1)
        Try
            Dim colPairs As New SortedList
            Dim dvEnum As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
            ' Without an enumerator the list holds just the placeholder.
            If dvEnum Is Nothing Then Return ddl
            Do While dvEnum.Finished = False
                Dim dv As DeviceClass = dvEnum.GetNext
                If dv Is Nothing Then Continue Do
                Dim sName2 As String = DeviceName(dv, False, False, False)
                ' Devices without a name are left out of the list.
                If Global_Utils.StringIsNullOrEmpty(sName2) Then Continue Do
                ' The key is name, "_" and ref, so two devices with the same name both stay and
                ' the list sorts by name; keys compare as text, so among equal names ref 10 comes
                ' before ref 9.
                colPairs(sName2 & "_" & dv.HSRef.ToString) = dv.HSRef
            Loop
            For i As Integer = 0 To colPairs.Count - 1
                Dim k As String = colPairs.GetKey(i)
                ' Cutting at the last "_" strips only the appended ref, so a name such as
                ' "Hall_Lamp" keeps its own underscore.
                ddl.AddItem(k.Substring(0, k.LastIndexOf("_")), colPairs.GetByIndex(i).ToString, colPairs.GetByIndex(i) = Selected)
            Next
        Catch ex As Exception
            ' On an error the list built so far, with at least the placeholder, is still returned.
            Global_Utils.WriteMon("Error", "Exception listing devices for an action: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return ddl
    End Function

    ''' <summary>
    ''' The ref carried in a control id's extra part, "dvRef123" (0 when absent).
    ''' </summary>
    Friend Shared Function RefFromAdditional(sAdditional As String) As Integer
        If sAdditional Is Nothing Then Return 0
        Dim p As Integer = sAdditional.IndexOf("dvRef")
        If p < 0 Then Return 0
        ' Everything after "dvRef" up to the next "_" is taken; "dvRef42_x" gives 42 and
        ' "dvRefabc" gives 0.
        Dim s As String = sAdditional.Substring(p + 5)
        If s.Contains("_") Then s = s.Substring(0, s.IndexOf("_"))
        If Not IsNumeric(s) Then Return 0
        Return CInt(s)
    End Function

    ''' <summary>
    ''' A drop list of the device's control values (single values; a range shows its start), or a
    ''' text box when it has none.
    ''' </summary>
    Private Shared Function ValueControl(sName As String, d As clsDevAction) As String
        Try
            Dim dv As DeviceClass = GetDeviceByRef(d.dvRef)
            If dv IsNot Nothing AndAlso dv.VSPairs.CountControl > 0 Then
                Dim dd As New clsJQuery.jqDropList(sName, "Events", True)
                Dim found As Boolean = False
                For Each p As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
                    ' A range contributes only its start value, so a 0 to 100 range appears as the
                    ' single item 0.
                    Dim v As Double = If(p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range, p.RangeStart, p.Value)
                    Dim lbl As String = dv.VSPairs.GetStringControl(v, dv.HSScaleText, dv.HSAdditionalDisplayData)
                    ' A value with no control text is listed under its number.
                    If Global_Utils.StringIsNullOrEmpty(lbl) Then lbl = v.ToString
                    dd.AddItem(lbl, v.ToString, v = d.ControlValue)
                    If v = d.ControlValue Then found = True
                Next
                ' When the stored value matches no listed value it is added with its stored label
                ' and selected, so opening the page does not switch the action to the first item.
                If Not found Then dd.AddItem(d.ControlLabel, d.ControlValue.ToString, True)
                Return dd.Build
            End If
        Catch ex As Exception
        End Try
        ' Devices with no control pairs, missing devices and errors all get a free text box
        ' instead.
        Return New clsJQuery.jqTextBox(sName, "text", d.ControlValue.ToString, "Events", 8, True).Build
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            sb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.NONE, -1, -1))
            For Each d As clsDevAction In DVGetAll()
                ' The "_dvRef" suffix ties each row's controls to its device; ProcessPostUI reads
                ' the ref back from the decoded control's extra part with RefFromAdditional.
                Dim sRef As String = "_dvRef" & d.dvRef.ToString
                sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.NONE, "", HTML_VertAlign.NONE))
                sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                sb.Append("Set " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & DeviceName(d.dvRef) & "</font> to ")
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                sb.Append(ValueControl("DevValue" & sUnique & sRef, d) & " status text " & New clsJQuery.jqTextBox("DevString" & sUnique & sRef, "text", d.dvString, "Events", 20, True).Build)
                sb.Append("</td>")
                sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.LEFT, True, 0, "", HTML_VertAlign.NONE, 0, ""))
                Dim cb As New clsJQuery.jqCheckBox("DevRemove" & sUnique & sRef, "Remove", "Events", True, True)
                ' The box is unchecked on every build, so a removal takes effect only on the post
                ' in which it is ticked.
                cb.checked = False
                sb.Append(cb.Build)
                sb.Append("</td></tr>" & vbCrLf)
            Next
            sb.Append("</table>" & vbCrLf)
            ' Selected 0 keeps the placeholder chosen, so each build offers the list fresh.
            sb.Append("Add a device: " & DeviceDropList("DeviceAdd" & sUnique, 0).Build & "<br>" & vbCrLf)
            Dim ts As New clsJQuery.jqTimeSpanPicker("DevDelay" & sUnique, "", "Events", True)
            ts.showSeconds = True
            ts.showDays = True
            ' The picker starts at the stored delay, with days and seconds shown.
            ts.defaultTimeSpan = delay
            sb.Append("After a delay of " & ts.Build)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Device Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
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
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "DeviceAdd"
                        ' Non-numeric, zero and already listed refs are ignored; a new entry
                        ' starts with value 0, an empty label and no status text.
                        If IsNumeric(value) AndAlso CInt(value) > 0 AndAlso Not DVRefsContain(CInt(value)) Then
                            Dim d As New clsDevAction
                            d.dvRef = CInt(value)
                            DVAdd(d)
                        End If
                    Case "DevValue"
                        Dim r As Integer = RefFromAdditional(EInfo.Additional)
                        ' Values for a ref not in the list, such as one removed earlier in the
                        ' same post, are skipped, since keys are handled in the order posted.
                        If Not DVRefsContain(r) Then Continue For
                        If IsNumeric(value) Then
                            Dim d As clsDevAction = devices("K" & r.ToString)
                            d.ControlValue = CDbl(value)
                            ' The label is refreshed each time a value is posted, so FormatUI
                            ' shows the device's own text for that value.
                            d.SetControlLabelFromControlValue()
                        Else
                            sb.Append("The value " & value & " is not a number.")
                        End If
                    Case "DevString"
                        Dim r As Integer = RefFromAdditional(EInfo.Additional)
                        ' The trimmed text is stored as is; an empty box clears the status text.
                        If DVRefsContain(r) Then CType(devices("K" & r.ToString), clsDevAction).dvString = value
                    Case "DevRemove"
                        Dim r As Integer = RefFromAdditional(EInfo.Additional)
                        ' Both "checked" and "on" count, in any letter case.
                        If (value.ToLower = "checked" Or value.ToLower = "on") And DVRefsContain(r) Then devices.Remove("K" & r.ToString)
                    Case "DevDelay"
                        Dim ts As TimeSpan
                        ' Text such as "00:05:00" gives five minutes; unparsable text keeps the
                        ' old delay and adds a message.
                        If TimeSpan.TryParse(value, ts) Then
                            delay = ts
                        Else
                            sb.Append("The delay " & value & " is not formatted properly.")
                        End If
                End Select
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Device Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Device Action/Process Post UI: " & ex.Message)
        End Try
        ' Empty when every field was taken; otherwise the messages are returned run together.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        If Not IsConfigured() Then Return "Set a device: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No device has been selected.)</font>"
        Dim sb As New Text.StringBuilder
        For Each d As clsDevAction In DVGetAll()
            ' Each device after the first starts on a new line.
            If sb.Length > 0 Then sb.Append("<br>" & vbCrLf)
            sb.Append("Set Device " & sel & DeviceName(d.dvRef) & "</font> to " & sel & d.ControlLabel & "</font>")
            ' With value label "On" and status "Open", a line reads "Set Device Door to On and its
            ' status to Open".
            If Not Global_Utils.StringIsNullOrEmpty(d.dvString) Then sb.Append(" and its status to " & sel & d.dvString & "</font>")
        Next
        ' A zero delay adds nothing, so an immediate action shows only the device lines.
        If delay.TotalSeconds > 0 Then sb.Append("<br>" & vbCrLf & "after a delay of " & sel & Global_Utils.FormatTimeSpan(delay, True, True, False) & "</font>")
        Return sb.ToString
    End Function

End Class

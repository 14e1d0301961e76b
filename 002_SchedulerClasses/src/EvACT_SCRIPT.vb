''' <summary>
''' Script action: names a script file, the function to call and its parameters, or an immediate script statement.
''' </summary>
<Serializable()>
Public Class EvACT_SCRIPT
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Holds the evActMISC bit flags; single bits go through MiscCheck, Misc_Set and Misc_Clear.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' Nothing is replaced by an empty string on both read and write.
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
            Return "Run a Script or Script Command"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Any shared bit makes this true: flags 9 with check 8 give True, and with check 2 they
        ' give False.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Adds the given bits to the flags.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Removes only the given bits: flags 9 cleared with 8 become 1.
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
    ''' Json.NET leaves an order of 0 out of the output and supplies 0 when the property is missing
    ''' on reading.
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
            Return ACTION_TYPE.ACTION_SCRIPT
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
            ' IsConfigured may look for a file on disk, so each read of this property can touch
            ' the file system.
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
    ''' The script file (in the scripts folder or a full path) or, starting with "&amp;", an
    ''' immediate script statement; the function to call in the file and its parameters; whether the
    ''' event waits for the script, and whether only one instance may run.
    ''' </summary>
    Public mvarScript As String = ""
    ''' <summary>
    ''' The method and parameters only apply to a script file; switching to an immediate statement
    ''' clears both.
    ''' </summary>
    Public mvarMethod As String = ""
    Public mvarParams As String = ""
    Public script_wait As Boolean = False
    Public script_single_instance As Boolean = False

    <Newtonsoft.Json.JsonIgnore()>
    Public Property Script As String
        Get
            ' Returns an empty string instead of Nothing, and stores that repair in the field.
            If mvarScript Is Nothing Then mvarScript = ""
            Return mvarScript
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarScript = value
        End Set
    End Property

    ''' <summary>
    ''' The script as a file (never an immediate statement).
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property ScriptFileOnly As String
        Get
            ' An immediate statement is hidden here, so callers see either a file name or an empty
            ' string.
            If IsImmediate Then Return ""
            Return Script
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ' One leading "&" is stripped so a typed file name is not taken as a statement:
            ' "&run.vb" is stored as "run.vb".
            If value.StartsWith("&") Then value = value.Substring(1)
            mvarScript = value
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public Property ScriptMethod As String
        Get
            ' Both accessors map Nothing to an empty string.
            If mvarMethod Is Nothing Then mvarMethod = ""
            Return mvarMethod
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarMethod = value
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public Property ScriptParms As String
        Get
            If mvarParams Is Nothing Then mvarParams = ""
            Return mvarParams
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarParams = value
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property IsImmediate As Boolean
        Get
            ' The test is made on the trimmed script, so " &x" also counts as an immediate
            ' statement.
            Return Script.Trim.StartsWith("&")
        End Get
    End Property

    Private Function IsConfigured() As Boolean
        ' The same trimmed text is used for every test below.
        Dim s As String = Script.Trim
        If s = "" Then Return False
        ' A statement needs text after the "&": "&" alone fails, while "&x" passes.
        If IsImmediate Then Return s.Length > 1
        ' The file is looked for first as given, which covers a full path.
        If IO.File.Exists(Global_Utils.FixPath(s)) Then Return True
        ' If it is not found, the file is looked for under the scripts folder below gExePath.
        Return IO.File.Exists(Global_Utils.FixPath(Global_Vars2.gExePath & "\scripts\" & s))
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            ' This box decides which set of fields follows: the statement box, or the file,
            ' function and parameter boxes.
            Dim cb As New clsJQuery.jqCheckBox("ScriptImmediate" & sUnique, "Immediate script statement", "Events", True, True)
            cb.checked = IsImmediate
            sb.Append(cb.Build & "<br>" & vbCrLf)
            If IsImmediate Then
                ' The leading "&" is not shown; ProcessPostUI adds it back when the statement is
                ' posted.
                Dim tc As New clsJQuery.jqTextBox("ScriptCommand" & sUnique, "text", Script.Trim.Substring(1), "Events", 60, True)
                sb.Append("Statement: " & tc.Build)
            Else
                ' The file box shows Script as stored, which is never immediate in this branch.
                Dim tf As New clsJQuery.jqTextBox("ScriptFile" & sUnique, "text", Script, "Events", 40, True)
                Dim tm As New clsJQuery.jqTextBox("ScriptMethod" & sUnique, "text", ScriptMethod, "Events", 20, True)
                Dim tp As New clsJQuery.jqTextBox("ScriptParms" & sUnique, "text", ScriptParms, "Events", 40, True)
                sb.Append("Script file: " & tf.Build & "<br>" & vbCrLf)
                sb.Append("Function: " & tm.Build & Web_UI_Util.AddNBSP(2) & "Parameters: " & tp.Build & "<br>" & vbCrLf)
                ' The wait and single-instance boxes appear only for script files.
                cb = New clsJQuery.jqCheckBox("ScriptWait" & sUnique, "Wait for the script to finish", "Events", True, True)
                cb.checked = script_wait
                sb.Append(cb.Build)
                cb = New clsJQuery.jqCheckBox("ScriptSingle" & sUnique, "Single instance", "Events", True, True)
                cb.checked = script_single_instance
                sb.Append(cb.Build)
            End If
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Script Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            ' Each key is decoded into a control name and an action ID. Undecodable keys and keys
            ' for other actions are skipped.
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
                    Case "ScriptImmediate"
                        ' The immediate box only switches modes: the method and parameters are
                        ' cleared, and a file name is replaced by "&" until a statement arrives.
                        If value.ToLower = "checked" Or value.ToLower = "on" Then
                            If Not IsImmediate Then mvarScript = "&"
                            mvarMethod = ""
                            mvarParams = ""
                        ElseIf IsImmediate Then
                            mvarScript = ""
                        End If
                    Case "ScriptCommand"
                        ' Any posted statement is prefixed with "&". An empty value leaves just
                        ' "&", which IsConfigured rejects.
                        mvarScript = "&" & value
                        mvarMethod = ""
                        mvarParams = ""
                    Case "ScriptFile"
                        ' Every key here rewrites mvarScript, so the last one processed wins. For
                        ' example, ScriptImmediate checked followed by ScriptFile "a.vb" leaves a
                        ' file script.
                        ScriptFileOnly = value
                    Case "ScriptMethod"
                        ScriptMethod = value
                    Case "ScriptParms"
                        ScriptParms = value
                    Case "ScriptWait"
                        ' Only "checked" or "on" set the flag; any other posted value clears it.
                        script_wait = (value.ToLower = "checked" Or value.ToLower = "on")
                    Case "ScriptSingle"
                        script_single_instance = (value.ToLower = "checked" Or value.ToLower = "on")
                End Select
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Script Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Script Action/Process Post UI: " & ex.Message)
        End Try
        ' An empty result means success; otherwise it holds the exception message.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' A blank script and a bare "&" both count as unselected.
        If Script.Trim = "" Or Script.Trim = "&" Then Return "Run a script: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No script has been selected.)</font>"
        ' The statement is shown without its "&" prefix.
        If IsImmediate Then Return "Run the script statement " & sel & Script.Trim.Substring(1) & "</font>"
        Dim s As String = "Run script " & sel & Script & "</font>"
        ' When the file is not found, the description is replaced by the error text, but the
        ' function, parameters and wait note are still appended.
        If Not IsConfigured() Then s = "Run script " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(File Does Not Exist: " & Script & ")</font>"
        If ScriptMethod <> "" Then s &= ", function " & sel & ScriptMethod & "</font>"
        If ScriptParms <> "" Then s &= " with parameters " & sel & ScriptParms & "</font>"
        ' The single-instance flag is never shown in this summary.
        If script_wait Then s &= " and wait for it to finish"
        Return s
    End Function

End Class

Imports HomeSeerAPI
Imports System.Web
Imports Scheduler.Global_Vars2
Imports System.Text
Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports System.ComponentModel

''' <summary>
''' Holds one "play an audio file" action: the file to play, the speaker clients to play it on, and
''' the wait and phone flags. ProcessPostUI fills these from posted form data, ActionConfigured
''' checks that the file can be found, and FormatUI renders the HTML summary shown in the event
''' list.
''' </summary>
<Serializable()>
Public Class EvACT_PLAYAUDIOFILE
    Implements EvAct_BASE


    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Dim mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit set of evActMISC flags combined with Or. It is read and changed only through MiscCheck,
    ''' Misc_Set, Misc_Clear and the Misc property, and ActionConfigured keeps the ACTION_CONFIGURED
    ''' bit in step with the file check.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarGlobal As Boolean
    ''' <summary>
    ''' OptionalField lets serialized data that predates these fields still load. On such a load the
    ''' field initializers do not run, so these members can come back as Nothing or False, which is
    ''' why later code null-checks file_to_play and SCList before use.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public play_to_phone As Boolean = True
    <OptionalField(VersionAdded:=2)>
    Public file_to_play As String = ""
    <OptionalField(VersionAdded:=2)>
    Public SCList As List(Of clsSpeakerClientInfo)
    <OptionalField(VersionAdded:=2)>
    Public audio_wait As Boolean
    Private mvarMessage As String = ""
    ''' <summary>
    ''' JsonIgnore keeps the message out of JSON output. The getter normalizes a Nothing field to
    ''' "", so callers never receive Nothing.
    ''' </summary>
    <JsonIgnore()>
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
    Public Property GlobalAction As Boolean
        Get
            Return mvarGlobal
        End Get
        Set(value As Boolean)
            mvarGlobal = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves SCList as an empty list whether it was Nothing or filled, so later Add calls and For
    ''' Each loops have a list to work on.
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
    ''' Matches by joining each client's Host and Instance with ":" and comparing the result to the
    ''' joined arguments, so both parts must match exactly and case matters. When SCList is Nothing
    ''' the loop throws, the exception is swallowed and the result is False.
    ''' </summary>
    Public Function IsSpeakerSelected(ByVal host As String, instance As String) As Boolean
        Try
            For Each sClient As clsSpeakerClientInfo In SCList
                If sClient.Host & ":" & sClient.Instance = host & ":" & instance Then Return True
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Play an Audio File"
        End Get
    End Property

    ''' <summary>
    ''' Any nonzero bitwise overlap counts as set. For example, with mvar_aMisc = 5 (binary 101), a
    ''' check value of 4 gives 4 and returns True, while a check value of 2 gives 0 and returns
    ''' False.
    ''' </summary>
    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or adds only the given bits and leaves the other flags as they were.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bits, so clearing a flag that is not set changes nothing.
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
    ''' With IgnoreAndPopulate, an order of 0 is left out when writing JSON and is filled in as 0
    ''' when the property is missing on read.
    ''' </summary>
    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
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
            Return ACTION_TYPE.ACTION_WAVE_FILE
        End Get
    End Property

    ''' <summary>
    ''' The getter reports True whatever is assigned, because the setter discards its value, so
    ''' callers always see this action in advanced mode.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' Resolves file_to_play against several locations and returns True once one of them exists. As
    ''' a side effect it sets or clears the ACTION_CONFIGURED bit in Misc, so reading this property
    ''' also updates the flags.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bConfigured As Boolean = False

            If file_to_play Is Nothing Then
                bConfigured = False
            Else
                If String.IsNullOrEmpty(file_to_play.Trim) Then
                    bConfigured = False
                Else
                    ' A path already under gExePath, compared case-insensitively after FixPath, is
                    ' checked only as given. Any other value falls through to the relative lookups
                    ' below.
                    If FixPath(file_to_play.ToLower.Trim).StartsWith(FixPath(gExePath.ToLower.Trim)) Then

                        If IO.File.Exists(FixPath(file_to_play.Trim)) Then
                            bConfigured = True
                        Else
                            bConfigured = False
                        End If
                    Else
                        ' Lookup order for other paths: first relative to gExePath, then the path
                        ' exactly as written, then under gExePath\Media. The first one that exists
                        ' wins. A bare name such as "chime.wav" that lives only in Media passes on
                        ' the third try.
                        If IO.File.Exists(FixPath(gExePath & "\" & file_to_play.Trim)) Then
                            bConfigured = True
                        Else
                            If IO.File.Exists(FixPath(file_to_play.Trim)) Then
                                bConfigured = True
                            Else
                                If IO.File.Exists(FixPath(gExePath & "\Media\" & file_to_play.Trim)) Then
                                    bConfigured = True
                                Else
                                    bConfigured = False
                                End If
                            End If
                        End If
                    End If
                End If

            End If
            ' The flag is written on every read, so Misc reflects the file state as of the last
            ' time ActionConfigured was read.
            If bConfigured Then
                Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return bConfigured
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for any sUnique; this action builds no controls here.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Applies posted form fields that belong to this action and returns HTML error text, or ""
    ''' when nothing went wrong. Upload parts are gathered during the loop and the file is copied
    ''' into Media only after every field has been read, because status, temp file and original name
    ''' arrive as separate fields.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim parts As Collections.Specialized.NameValueCollection
        Dim stb As New StringBuilder
        Dim propName As String
        Dim propValue As String
        Dim ctrlInfo As EventWebControlInfo
        Dim msg As String
        Dim parts2() As String
        Dim bSpeakersModified As Boolean = False
        Dim tmp_SCList As New List(Of clsSpeakerClientInfo)
        Dim newCLient As clsSpeakerClientInfo
        Dim bFilePresent As Boolean = False
        Dim bUploadSuccess As Boolean = False
        Dim uploadFileName As String = ""
        Dim nuploadFileName As String = ""

        Try
            ' Each key is an encoded control name. Util_Get_Control_Info decodes it into a control
            ' name, an action ID and an optional Additional suffix.
            parts = HttpUtility.ParseQueryString(Data)
            If parts IsNot Nothing Then
                If parts.Count > 0 Then
                    For i As Integer = 0 To parts.Count - 1
                        propName = parts.GetKey(i)
                        propValue = parts.Item(propName).Trim
                        ' The "id" field carries no action setting, so it is skipped before
                        ' decoding.
                        If propName.Trim = "id" Then Continue For
                        ctrlInfo = Util_Get_Control_Info(propName.Trim)
                        If ctrlInfo.Decoded Then
                            ' Fields that fail to decode or that belong to another action on the
                            ' same page are ignored, so one post can carry several actions'
                            ' controls.
                            If ctrlInfo.TriggerORActionID = ActionID Then
                                Select Case ctrlInfo.Name_or_ID
                                    Case "PlayFileUpload"
                                        bFilePresent = True
                                        ' The upload control posts three parts, told apart by the
                                        ' Additional suffix: the status, the temporary file path
                                        ' on the server, and the user's original file name.
                                        Select Case ctrlInfo.Additional.Trim.ToLower
                                            Case "status"
                                                If propValue.Trim.ToLower = "success" Then
                                                    bUploadSuccess = True
                                                End If
                                            Case "file"
                                                uploadFileName = propValue.Trim
                                            Case "original_file"
                                                nuploadFileName = propValue.Trim
                                        End Select
                                    Case "WaitFinish"
                                        ' Only the literal values "checked" and "unchecked" change
                                        ' the flag. Any other value leaves the current setting as
                                        ' it was.
                                        If propValue.Trim.ToLower = "checked" Then
                                            audio_wait = True
                                        ElseIf propValue.Trim.ToLower = "unchecked" Then
                                            audio_wait = False
                                        End If
                                    Case "PlayPhone"
                                        If propValue.Trim.ToLower = "checked" Then
                                            play_to_phone = True
                                        ElseIf propValue.Trim.ToLower = "unchecked" Then
                                            play_to_phone = False
                                        End If

                                    Case "PlayFileName"
                                        ' A blank file name is ignored, so the previously chosen
                                        ' file is kept rather than cleared.
                                        If propValue IsNot Nothing Then
                                            If Not String.IsNullOrEmpty(propValue.Trim) Then
                                                file_to_play = propValue

                                            End If
                                        End If

                                    Case "SpeakerClients"
                                        If propValue IsNot Nothing Then
                                            If Not String.IsNullOrEmpty(propValue.Trim) Then
                                                ' The value is a "|"-separated list of encoded
                                                ' clients. SCStringDecode turns each entry into a
                                                ' client, and entries it cannot decode (it returns
                                                ' Nothing) are dropped.
                                                parts2 = Split(propValue, "|")
                                                If parts2 IsNot Nothing Then
                                                    If parts2.Length > 0 Then
                                                        For Each s As String In parts2
                                                            newCLient = SCStringDecode(s)
                                                            If newCLient IsNot Nothing Then
                                                                ' An entry without ":" is still kept, but it raises
                                                                ' bSpeakersModified so the user is told that the
                                                                ' entry was changed to Host:Instance form.
                                                                If (Not s.Contains(":")) Then
                                                                    bSpeakersModified = True
                                                                End If
                                                                tmp_SCList.Add(newCLient)
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' SCList is replaced, not merged: after any SpeakerClients
                                        ' post it holds exactly the decoded entries. A blank post
                                        ' therefore leaves it empty.
                                        If SCList Is Nothing Then
                                            SCList = New List(Of clsSpeakerClientInfo)
                                        Else
                                            SCList.Clear()
                                        End If
                                        For Each newCLient In tmp_SCList
                                            If newCLient IsNot Nothing Then SCList.Add(newCLient)
                                        Next
                                    Case Else


                                End Select
                            End If
                        End If
                    Next
                End If
            End If
            ' Both the control and a "success" status are needed, and the temporary path must be
            ' non-empty, before any copy is attempted.
            If bFilePresent And bUploadSuccess Then
                If Not String.IsNullOrEmpty(uploadFileName) Then
                    'At this point, hopefully, the file has been uploaded to the temporary server location
                    uploadFileName = FixPath(uploadFileName)
                    If IO.File.Exists(uploadFileName) Then
                        Try
                            ' Creates the Media folder on first use so the copy below has a
                            ' destination.
                            If IO.Directory.Exists(FixPath(gExePath & "\Media")) = False Then
                                IO.Directory.CreateDirectory(FixPath(gExePath & "\Media"))
                            End If
                            ' The original file name is user-supplied, so the combined target must
                            ' resolve to a path strictly inside Media. Names containing ".."
                            ' segments or an empty name are refused with an error message.
                            If Not IsInsideFolder(FixPath(gExePath & "\Media"), FixPath(gExePath & "\Media\" & nuploadFileName)) Then
                                stb.Append(HTML_Font("", "", "event_Txt_Error") & "The uploaded file name is not valid for the HomeSeer Media directory.</font>")
                            Else
                                ' File.Copy without an overwrite flag throws when the destination
                                ' exists, so any file with the same name is deleted first and the
                                ' new upload replaces it.
                                If IO.File.Exists(FixPath(gExePath & "\Media\" & nuploadFileName)) Then
                                    IO.File.Delete(FixPath(gExePath & "\Media\" & nuploadFileName))
                                End If
                                IO.File.Copy(uploadFileName, FixPath(gExePath & "\Media\" & nuploadFileName))
                                ' Stores the full Media path. FormatUI later shortens paths under
                                ' gExePath to a relative form.
                                file_to_play = FixPath(gExePath & "\Media\" & nuploadFileName)
                            End If
                        Catch ex As Exception
                            stb.Append(HTML_Font("", "", "event_Txt_Error") & "The post processing of an uploaded file experienced an exception placing it into the HomeSeer Media directory: </font>" & ex.Message)
                        End Try
                    Else
                        stb.Append(HTML_Font("", "", "event_Txt_Error") & "The file upload succeeded, but the uploaded temporary file was not found.</font>")
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged through WriteMon and also returned in the result text, so
            ' the caller can show it.
            WriteMon("Error", "Exception in Play Audio File Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Play Audio File Action/Process Post UI: " & ex.Message)
        End Try
        msg = stb.ToString
        If msg Is Nothing Then msg = ""
        ' The speaker-format notice is returned only when no error text was produced; errors take
        ' precedence over it.
        If String.IsNullOrEmpty(msg) And bSpeakersModified Then msg = "One or more of your Speaker client entries was modified to be in Host:Instance format."
        ProcessPostUI = msg
    End Function
    ''' <summary>
    ''' GetFullPath resolves "." and ".." before the prefix test, and the base gets a trailing
    ''' separator so that a sibling such as "Media2" does not match. Example: base "C:\HS\Media" and
    ''' file "C:\HS\Media\..\x.wav" resolve to "C:\HS\x.wav", which fails. "C:\HS\Media\" itself
    ''' fails the length check, so an empty file name is refused.
    ''' </summary>
    Private Function IsInsideFolder(folder As String, filePath As String) As Boolean
        Dim baseFull As String = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim fileFull As String = IO.Path.GetFullPath(filePath)
        Return fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) AndAlso fileFull.Length > baseFull.Length
    End Function
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        ' Returns the same HTML as FormatUI.
        FormatUIBS = FormatUI()
    End Function
    ''' <summary>
    ''' Builds the HTML summary: the file name or an error note, then the speaker clients, then the
    ''' wait note. It may also rewrite file_to_play from an absolute path under gExePath to a
    ''' relative one.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New Text.StringBuilder
        Dim bFileFound As Boolean = False
        Dim bFirstEntry As Boolean = False
        Try
            If file_to_play IsNot Nothing Then
                If Not String.IsNullOrEmpty(file_to_play.Trim) Then
                    ' Unlike ActionConfigured, this test compares the raw trimmed strings without
                    ' FixPath, and it checks existence on the absolute path only.
                    If file_to_play.Trim.ToLower.StartsWith(gExePath.ToLower) = True Then
                        If IO.File.Exists(file_to_play.Trim) = True Then
                            bFileFound = True
                            ' Mid is 1-based, and the +2 skips gExePath and the separator after
                            ' it. With gExePath "C:\HS" (length 5), "C:\HS\Media\a.wav" becomes
                            ' "Media\a.wav", which ActionConfigured later finds through its
                            ' gExePath-relative lookup.
                            file_to_play = Mid(file_to_play.Trim, gExePath.Length + 2)
                        End If
                    Else
                        If IO.File.Exists(FixPath(file_to_play.Trim)) = True Then
                            bFileFound = True
                        Else
                            If IO.File.Exists(FixPath(gExePath & "\" & file_to_play.Trim)) = True Then
                                bFileFound = True
                            End If
                            If bFileFound = False Then
                                If IO.File.Exists(FixPath(gExePath & "\Media\" & file_to_play.Trim)) = True Then
                                    bFileFound = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            stb.Append("Play Audio File: ")
            If bFileFound Then
                stb.Append(HTML_Font("", "", "event_Txt_Selection") & file_to_play.Trim & "</font>")
            Else
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No File Selected or File Does Not Exist)</font>")
            End If
            ' The first client goes on the "To:" line. Each later client starts a new line
            ' indented 12 spaces, and Nothing entries are skipped.
            If SCList IsNot Nothing Then
                If SCList.Count > 0 Then
                    stb.Append("<br>" & vbCrLf & AddNBSP(6) & "To:&nbsp;")
                    For Each sClient As clsSpeakerClientInfo In SCList
                        If sClient Is Nothing Then Continue For
                        If Not bFirstEntry Then
                            stb.Append(HTML_Font("", "", "event_Txt_Selection"))
                            stb.Append(SCString(sClient))
                            stb.Append("</font>")
                            bFirstEntry = True
                        Else
                            stb.Append("<br>" & vbCrLf & AddNBSP(12))
                            stb.Append(HTML_Font("", "", "event_Txt_Selection"))
                            stb.Append(SCString(sClient))
                            stb.Append("</font>")
                        End If
                    Next
                End If
            End If
            ' A line break is added when there is a wait note or when play_to_phone is False.
            If audio_wait Or play_to_phone = False Then stb.Append("<br>" & vbCrLf)
            Dim bWaitForFinish As Boolean = False
            If audio_wait Then
                bWaitForFinish = True
                stb.Append(AddNBSP(8) & "...and wait for playing to finish.")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Play Audio File Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Play Audio File Action/Format UI: " & ex.Message)

        End Try
        FormatUI = stb.ToString
    End Function

    ''' <summary>
    ''' Appends the client without any check. If SCList is still Nothing, the Add throws and the
    ''' exception is swallowed, so the client is silently not added; call SCListReset first.
    ''' </summary>
    Public Sub AddDestination(sClient As clsSpeakerClientInfo)
        Try
            Try
                SCList.Add(sClient)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Parses a comma-separated destination list, where each entry is "host", "host:instance" or
    ''' "host:instance:hst", and appends the resulting clients to SCList, creating the list if
    ''' needed. Blank input or blank entries add nothing.
    ''' </summary>
    Public Sub AddDestination(sDest As String)
        If String.IsNullOrEmpty(sDest) Then Exit Sub
        If String.IsNullOrEmpty(sDest.Trim) Then Exit Sub
        Dim sList As New List(Of String)
        ' Blank pieces between commas are dropped here. The kept pieces are not trimmed yet;
        ' trimming happens when the client fields are set.
        If sDest.Contains(",") Then
            Dim parts() As String = Split(sDest, ",")
            If parts Is Nothing Then Exit Sub
            For Each pt As String In parts
                If pt Is Nothing Then Continue For
                If String.IsNullOrEmpty(pt.Trim) Then Continue For
                sList.Add(pt)
            Next
        Else
            sList.Add(sDest)
        End If
        If sList Is Nothing Then Exit Sub
        If sList.Count < 1 Then Exit Sub
        Dim pts2() As String
        If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
        Dim sClient As clsSpeakerClientInfo

        For Each s As String In sList
            If s Is Nothing Then Continue For
            If String.IsNullOrEmpty(s.Trim) Then Continue For
            ' Example: "den:2:hst" gives Host "den", Instance "2" and HSTouch True. A third part
            ' other than "hst" in any case leaves HSTouch unset, and parts after the third are
            ' ignored.
            If s.Contains(":") Then
                pts2 = Split(s, ":")
                If pts2.Length < 2 Then Exit Sub
                sClient = New clsSpeakerClientInfo
                sClient.Host = pts2(0).Trim
                sClient.Instance = pts2(1).Trim
                If pts2.Length > 2 Then
                    If pts2(2).Trim.ToLower = "hst" Then sClient.HSTouch = True
                End If
                SCList.Add(sClient)
            Else
                ' A bare host name gets Instance "*". For example, " kitchen" yields Host
                ' "kitchen" with Instance "*".
                sClient = New clsSpeakerClientInfo
                sClient.Host = s.Trim
                sClient.Instance = "*"
                SCList.Add(sClient)
            End If

        Next

    End Sub
End Class

''' <summary>
''' Holds one "run a program" action: the program path and an optional parameter string. BuildUI
''' renders the file selector and the parameter box, ProcessPostUI stores the posted values, and
''' ActionConfigured and FormatUI check the stored path on disk.
''' </summary>
<Serializable()>
Public Class EvACT_LAUNCH
    Implements EvAct_BASE
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Dim mvarTriggerGroupID As Short
    ''' <summary>
    ''' Because these fields are optional for serialization, older data can load them as Nothing, so
    ''' the methods below reset them to "" before use.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public launch_application As String = ""
    <OptionalField(VersionAdded:=2)>
    Public launch_application_params As String = ""
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""
    <JsonIgnore()>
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
            Return "Run Another Program or Process"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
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
    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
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
            Return ACTION_TYPE.ACTION_LAUNCH_APP
        End Get
    End Property

    ''' <summary>
    ''' As in the audio action, the getter reports True whatever is assigned, and the setter
    ''' discards its value.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' Unlike the audio action, the path is checked exactly as stored, with no lookup relative to
    ''' gExePath. The ACTION_CONFIGURED bit is set or cleared to match on every read.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim bConfigured As Boolean = False
            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""
            If String.IsNullOrEmpty(launch_application.Trim) Then
                bConfigured = False
            Else
                If IO.File.Exists(launch_application.Trim) Then
                    bConfigured = True
                Else
                    bConfigured = False
                End If
            End If
            If bConfigured Then
                Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return bConfigured
        End Get
    End Property

    ''' <summary>
    ''' Returns HTML for a file selector and, in advanced mode, a parameter text box. sUnique is
    ''' appended to each control name so that ProcessPostUI can match posted fields back to this
    ''' action.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder

        Try
            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""
            If Not String.IsNullOrEmpty(launch_application_params.Trim) Then Me.ActionAdvancedMode = True

            ' The base name "LaunchProg" matches the name handled in ProcessPostUI. The selector
            ' starts browsing at the path "\".
            Dim jctl As New clsJQuery.jqLocalFileSelector("LaunchProg" & sUnique, "Events", True)
            jctl.path = "\"
            jctl.dialogCaption = "Browse"
            stb.Append(jctl.Build)
            ' The current selection is shown next to the browser so the user can see the stored
            ' path before choosing another.
            If Not String.IsNullOrEmpty(launch_application.Trim) Then
                stb.Append(AddNBSP(4) & "Currently: " & HTML_Font("", "", "event_Txt_Selection") & launch_application & "</font>")
            End If

            If Me.ActionAdvancedMode Then

                stb.Append("<br>" & vbCrLf)


                ' The box is pre-filled with the stored parameters, and its base name
                ' "LaunchProgParms" matches the name handled in ProcessPostUI.
                Dim jtxtbox As New clsJQuery.jqTextBox("LaunchProgParms" & sUnique, "text", launch_application_params, "Events", 60, True)

                stb.Append("Enter any command parameters to be appended to the program or file being launched:<br>" & vbCrLf)

                stb.Append(jtxtbox.Build)
            Else
                stb.Append("<br>" & vbCrLf)
                stb.Append(AddAdvancedButton("AdvancedModeA_", Me.ActionAdvancedMode, Me.evRef.ToString, True))
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Launch Action/Build UI: " & ex.Message)

        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Stores the program path and parameters from posted fields that decode to this ActionID. It
    ''' returns "" on success or the exception text on failure, and any exception is also logged
    ''' through WriteMon.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim parts As Collections.Specialized.NameValueCollection
        Dim stb As New StringBuilder

        Dim propName As String
        Dim propValue As String
        Dim ctrlInfo As EventWebControlInfo

        Try
            parts = HttpUtility.ParseQueryString(Data)
            If parts IsNot Nothing Then
                If parts.Count > 0 Then

                    For i As Integer = 0 To parts.Count - 1
                        propName = parts.GetKey(i)
                        propValue = parts.Item(propName).Trim
                        ' A field with no name cannot be decoded, so it is skipped.
                        If StringIsNullOrEmpty(propName) Then Continue For

                        If propName.Trim = "id" Then Continue For
                        ctrlInfo = Util_Get_Control_Info(propName.Trim)

                        'This will filter out any errors.
                        If ctrlInfo.Decoded Then
                            If ctrlInfo.TriggerORActionID = ActionID Then
                                Select Case ctrlInfo.Name_or_ID
                                    Case "LaunchProg"

                                        ' The stored path always begins with "/": a value without
                                        ' it gets one prepended. For example, "prog.exe" is stored
                                        ' as "/prog.exe" and "/prog.exe" is stored unchanged.
                                        If propValue.Trim.StartsWith("/") Then
                                            Me.launch_application = propValue.Trim
                                        Else
                                            Me.launch_application = "/" & propValue.Trim
                                        End If


                                    Case "LaunchProgParms"
                                        If propValue Is Nothing Then propValue = ""
                                        ' The parameters are stored as posted, already trimmed. An
                                        ' empty value clears any earlier parameters, unlike the
                                        ' audio action's file name, which keeps its previous
                                        ' value.
                                        Me.launch_application_params = propValue


                                    Case Else


                                End Select
                            End If
                        End If
                    Next
                End If
            End If


        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Launch Action/Process Post UI: " & ex.Message)

        End Try
        Return stb.ToString

    End Function
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        FormatUIBS = FormatUI()
    End Function
    ''' <summary>
    ''' Builds the summary line: an error when no program is set, an error showing the path when the
    ''' file is missing, or the path followed by any parameters.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New Text.StringBuilder
        Try
            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""
            stb.Append("Launch ")
            If String.IsNullOrEmpty(launch_application.Trim) Then
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No File Selection for Launch has been made.)</font>")
            Else
                If IO.File.Exists(launch_application.Trim) Then
                    stb.Append(HTML_Font("", "", "event_Txt_Selection") & launch_application.Trim & "</font>")
                    ' Parameters are shown only when the program file exists and the parameter
                    ' string is non-empty.
                    If Not String.IsNullOrEmpty(launch_application_params) Then
                        stb.Append(" With Parameters: " & HTML_Font("", "", "event_Txt_Selection"))
                        stb.Append(launch_application_params & "</font>")
                    End If

                Else
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(File Does Not Exist: " & launch_application.Trim & ")</font>")
                End If
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Launch Action/Format UI: " & ex.Message)

        End Try
        FormatUI = stb.ToString
    End Function
End Class

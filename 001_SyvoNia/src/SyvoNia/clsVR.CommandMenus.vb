#Region "Imports"
Imports System.Text
Imports HomeSeerAPI
Imports System.IO
Imports System.Text.RegularExpressions
Imports Scheduler


#End Region

Namespace SyvoNia
Partial Public Class clsVR
    'this class handles voice reco events



    Public Function BuildAttentionMenu() As String
        Dim val As String = ""
        Dim ret As String = ""

        Try
            mGrammarRuleNames = "" 'reset 
            val = mAttentionString.Trim

            ' Only a leading letter gets the "+" prefix; text that already starts with a symbol is
            ' passed through unchanged.
            If IsAlpha(Mid(val, 1, 1)) Then
                ' IDs 94000 to 94003 are used for the ignore, yes, no and attention rules in
                ' CreateGrammar; 94003 here matches the attention rule there.
                ret = ConvertVcmdToRule("+" & val, 94003, mGrammarRules, mGrammarRuleNames)
            Else
                ret = ConvertVcmdToRule(val, 94003, mGrammarRules, mGrammarRuleNames)
            End If

            Return ret

        Catch ex As Exception
            WriteMon("Error", "Exception adding attention word " & mAttentionString & " to the grammar: " & ex.Message)
            Return ""
        End Try

    End Function

    Public Function BuildAttentionMenu_OLD(ByRef add_yes_no As Boolean) As String
        Dim rulename As String = "" ' this is the name of the group
        Dim vListCmds As String = ""
        Dim ret As String = ""


        Return ret
    End Function


    Public Sub AddCustomCommand(ByRef cmd As String)
        Dim strip As String = ""
        Dim grammarfile As String = ""


        'convert the host name so it can be used in a file name
        strip = Replace(mHost, ":", "#")

        ' Any failure moves on to the next statement, so the remote host is still told about the
        ' change even if part of the build fails.
        On Error Resume Next

        grammarfile = "Grammar_Data_" & strip & ".hs"

        ' The first custom command clears every existing voice command and restarts IDs at 1.
        ' Later calls append, so three calls use IDs 1, 2 and 3.
        If (gCustomCommandsActive = False) Then
            'this list is new, delete each existing line
            Me.RemoveAllVoiceCommands()
            mGrammarRuleNames = "" 'reset 
            mGrammarCommand = ""
            mCustomGrammar = "" 'reset 
            mCustomGrammarID = 1
            gCustomCommandsActive = True 'custom commands active
        End If


        'build the grammar immediately so it is always available when HomeSeer is shutdown

        mCustomGrammar &= ConvertVcmdToRule(cmd, mCustomGrammarID, mGrammarRules, mGrammarRuleNames)

        'build each rule, these group together the sound names under two group names grammar1 and grammar2
        mCustomGrammar &= mGrammarRules.ToString

        mCustomGrammar &= mGrammarRuleNames

        ' The shared builder and name list are emptied after each command, so the next command's
        ' rules are not appended twice.
        mGrammarRules.Length = 0 'clear the string builder
        mGrammarRuleNames = "" 'reset 

        mCustomGrammarID = mCustomGrammarID + 1 ' this iterates

        'now save the new grammar to the hard drive


        mPreviousGrammar = "" 'force a rewrite of the grammar file

        'and update the grammar file on disk (this saves core initialization time)
        BuildCommandMenu(False, False)


        Dim hc As HomeSeerAPI.RemoteHost

        hc = Global_Utils.GetRemoteHost(mHost)
        If hc.valid = True Then
            hc.client.VRChanged()

            'Now turn on voice recognition.
            hc.client.SetListenMode(2) 'listen to attention words

        End If


    End Sub


    Public Function GetCurrentSpeaker() As String
        Return ("")

    End Function


    Public Sub SetVRSpeaker(ByRef spkr As String)

    End Sub


    Public Sub EnableAttentionMenu()

        WriteMon("TO DO", "Enable Attention Menu")

    End Sub

    Public Sub EnableCommandMenu()

        WriteMon("TO DO", "Enable Command Menu")
    End Sub

    Private Sub DisableCommandMenu()

        WriteMon("TO DO", "Disable Command Menu")
    End Sub

    Public Function GetCommandMenuData() As String
        Dim strip As String = ""
        Dim grammarfile As String = ""
        Dim BuiltRules As String = ""

        'convert the host name so it can be used in a file name
        strip = Replace(mHost, ":", "#")

        grammarfile = gExePath & "\Grammar\Grammar_Data_" & strip & ".hs"
        grammarfile = FixPath(grammarfile)
        ' If the file is missing, one build is attempted. If it is still missing, an empty string
        ' is returned.
        If Not My.Computer.FileSystem.FileExists(grammarfile) Then 'shouldn't be necessary but there is a bug somewhere that I haven't found yet that sometimes the grammar file isn't built
            'if the grammar file doesn't exist then build it
            BuildCommandMenu(False, False)
            If Not My.Computer.FileSystem.FileExists(grammarfile) Then
                WriteMon("Error", "GetCommandMenuData could not find file: " & grammarfile)
                Return ""
            End If
        End If

        ' If the grammar file exists then use the file
        BuiltRules = GetFile(grammarfile)

        'return the current file
        Return BuiltRules

    End Function

    Public Function CreateGrammar(AttentionWord As String, YesWord As String, NoWord As String, IgnoreWord As String) As String
        Dim builtstring As String = ""

        Try
            ' A missing or blank word falls back to its default phrase, and a missing "+" is added
            ' below. "computer" becomes "+computer".
            If AttentionWord Is Nothing Then AttentionWord = "+computer"
            If AttentionWord.Trim = "" Then AttentionWord = "+computer"
            If YesWord Is Nothing Then YesWord = "+yes ?please"
            If YesWord.Trim = "" Then YesWord = "+yes ?please"
            If NoWord Is Nothing Then NoWord = "+no ?thank ?you"
            If NoWord.Trim = "" Then NoWord = "+no ?thank ?you"
            If IgnoreWord Is Nothing Then IgnoreWord = "+good bye"
            If IgnoreWord.Trim = "" Then IgnoreWord = "+good bye"

            If AttentionWord.Trim.StartsWith("+") = False Then AttentionWord = "+" & AttentionWord
            If YesWord.Trim.StartsWith("+") = False Then YesWord = "+" & YesWord
            If NoWord.Trim.StartsWith("+") = False Then NoWord = "+" & NoWord
            If IgnoreWord.Trim.StartsWith("+") = False Then IgnoreWord = "+" & IgnoreWord

            'first, the yes and no commands
            Dim vr_r As VRRule
            vr_r = ConvertVcmdNew(YesWord, True, "", True, 94001)
            builtstring = vbCrLf & vr_r.Rule
            builtstring &= vbCrLf & vr_r.RuleList

            vr_r = ConvertVcmdNew(NoWord, True, "", True, 94002)
            builtstring &= vbCrLf & vr_r.Rule
            builtstring &= vbCrLf & vr_r.RuleList
            builtstring &= vbCrLf

            vr_r = ConvertVcmdNew(AttentionWord, True, "", True, 94003)
            builtstring &= vr_r.Rule
            builtstring &= vbCrLf & vr_r.RuleList
            builtstring &= vbCrLf

            'Now create the ignore rules. The ignore rule is a word or grase that will turn off HomeSeer's voice reco when spoken

            vr_r = ConvertVcmdNew(IgnoreWord, True, "", True, 94000)

            builtstring &= vr_r.Rule
            builtstring &= vbCrLf & vr_r.RuleList
            builtstring &= vbCrLf

        Catch ex As Exception
            WriteMon("Error", "Exception during grammar generation, yes/no/attention/ignore preparation: " & ex.Message)

        End Try

        Try
            ' The file contents are appended after the fixed yes, no, attention and ignore rules.
            Dim BuiltRules As String = GetCommandMenuData() 'this rule is suspected as causing HomeSeer to crash with redeclaration of rule, all alternate forms already exist.

            If BuiltRules Is Nothing Then BuiltRules = ""
            ' With no event grammar, the whole result is empty, even though the fixed rules were
            ' built.
            If BuiltRules.Trim = "" Then
                WriteMon("Error", "Exception during grammar generation, loading grammar (GetCommandMenuData empty)")
                Return ""

            End If

            builtstring &= BuiltRules

        Catch ex As Exception
            WriteMon("Error", "Exception during grammar generation, loading grammar: " & ex.Message)

        End Try

        Try
            ' LANGID is hexadecimal; 409 is U.S. English. The wrapper is added last so it encloses
            ' every rule.
            builtstring = "<GRAMMAR LANGID=" & Chr(34) & "409" & Chr(34) & ">" & vbCrLf & builtstring

            builtstring &= vbCrLf & "</GRAMMAR>"
        Catch ex As Exception

        End Try

        Return builtstring

    End Function


    ''' <summary>
    ''' Collects the current voice commands assigned to events and generates the grammar for voice recognition, adding floating grammar
    ''' </summary>
    ''' <param name="NotifyVRChange"></param>
    ''' <returns>String that contains the VR commands, usually only used for Android and other remote apps that use VR</returns>
    ''' <remarks>This routine can be called after events are deleted or modified</remarks>
    Public Function BuildCommandMenu(ByVal NotifyVRChange As Boolean, ForPhone As Boolean) As String
        Dim ev As Scheduler.Classes.EventClass = Nothing
        Dim strCommand As String = ""
        Dim cmd As String = ""
        Dim strip As String = ""
        Dim grammarfile As String = ""
        Dim BuiltRules As New StringBuilder
        Dim RuleCollection As New StringBuilder
        Dim RuleCollectionNames As New StringBuilder
        Dim RuleNum As Integer = 0
        Dim trRuleNum As Integer = 0
        Dim lastTopRuleNum As Integer = 0
        Dim sVcmd As String = ""
        Dim strPhone As String = ""
        Dim keycollection As New SortedList
        Dim NameCollection As New SortedList
        Dim dupekeyStart As Integer = 410000
        Dim didchange As Boolean = False
        Dim writeFailed As Boolean = False
        Dim EventRules_BLD As String


        ' Commands added from a plugin replace the event-built grammar completely; none of the
        ' event phrases are collected in this mode.
        If gCustomCommandsActive = True Then
            'custom commands can be entered from a plugin and replace any existing commands
            mGrammarCommand = mCustomGrammar 'load the existing commands to start

            'remove event grammar so it doesn't get re-saved
            strip = Replace(mHost, ":", "#")
            grammarfile = "Grammar_Data_" & strip & ".hs"
            If (Not grammarfile.Contains("_Data_.hs")) Then
                If My.Computer.FileSystem.FileExists(FixPath(gExePath & "\Grammar\" & grammarfile)) Then
                    System.IO.File.Delete(FixPath(gExePath & "\Grammar\" & grammarfile))
                End If
            End If

        Else

            ' List and rule numbering restarts on every full rebuild, so names in the file stay
            ' stable between builds.
            mLastListNum = 0
            mLastListRuleNum = 0


            mGrammarCommand = ""

            mGrammarRuleNames = "" 'reset 
            mGrammarRules.Length = 0 'clear the string builder


            EventRules_BLD = ""

            'now add all of the events
            gGotVREvents = False
            gGotVREventsName = False
            ' Errors inside one event are swallowed so a single bad event does not stop the build.
            ' An error outside that, such as fetching the event list, discards the partial rules
            ' and restarts the loop, and it keeps retrying for as long as the error recurs.
            Do
                Try
                    Dim ds As List(Of Scheduler.Classes.EventClass)

                    ds = Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")


                    For Each ev In ds
                        Try
                            If ev Is Nothing Then Continue For

                            ' Every event's tag is cleared before it is checked, so a duplicate
                            ' key from an earlier build does not survive once a phrase becomes
                            ' unique or the event is disabled.
                            ev.Voice_Rec_Tag = 0
                            If ev.MiscCheck(Scheduler.Classes.evMISC.EV_MISC_DISABLED) Then
                                Continue For
                            End If

                            'keep track of name duplicates so word spoken event name doesn't find the duplicate
                            Dim NameIsDupe As Boolean = False
                            Try
                                ' SortedList.Add throws when the key already exists, and that
                                ' exception is the duplicate test. Names are trimmed first, so
                                ' names that differ only by surrounding spaces collide.
                                NameCollection.Add(ev.Name.Trim, ev.Name) 'this is to see if the event name is duplicated for voice recognition, it also tests that the name isn't already in the collection
                            Catch ex As Exception
                                'no need to keep duplicates in the collection, this event won't be triggered by name
                                NameIsDupe = True
                                If DupeWarningPresented = False Then
                                    WriteMon("Warning", "Event " & EventName(ev) & " is a duplicate event name to another event in the system. This event cannot be triggered by speaking the event name.")
                                    DupeWarningPresented = True
                                End If
                            End Try

                            If Not NameIsDupe Then
                                gGotVREventsName = True

                                'build a rule to speak just the name of the event to trigger it
                                EventRules_BLD &= MakeRule("RULEEvName" & RuleNum.ToString, CleanText(ev.Name.Trim), "EVREF:" & ev.evRef.ToString)
                                RuleCollectionNames.Append(RuleRef("RULEEvName" & RuleNum.ToString) & vbCrLf)

                                RuleNum = RuleNum + 1
                            End If

                            Dim TList = ev.Triggers.GetAllOf(Scheduler.Classes.TRIGGER_TYPE.device_voice_recognition)

                            If TList Is Nothing Then Continue For
                            If TList.Count < 1 Then Continue For

                            Dim TRef As Scheduler.Classes.EvTrig_BASE = Nothing
                            Dim TVoiceRef As Scheduler.Classes.EvTrig_VOICE_REC = Nothing

                            For Each TRef In TList
                                If TRef Is Nothing Then Continue For

                                TVoiceRef = Nothing
                                ' This is a late-bound narrowing conversion; a trigger that is not
                                ' a voice trigger throws here and is skipped.
                                Try
                                    TVoiceRef = TRef 'voice recognition device
                                Catch ex As Exception
                                    TVoiceRef = Nothing
                                End Try

                                If TVoiceRef Is Nothing Then Continue For

                                ' Phone builds drop internal-only and inactive phrases, and other
                                ' builds drop phone-only and inactive phrases. A phrase reaches
                                ' both only when it has neither restriction.
                                If ForPhone Then
                                    'for phone
                                    If (TVoiceRef.VoiceCommandType = Enums.enumVCMDType.Internal_HS_Command_Only) Or
                                       (TVoiceRef.VoiceCommandType = Enums.enumVCMDType.Inactive) Then
                                        Continue For
                                    End If
                                Else
                                    'not for phone
                                    If (TVoiceRef.VoiceCommandType = Enums.enumVCMDType.Phone_Command_Only) Or
                                       (TVoiceRef.VoiceCommandType = Enums.enumVCMDType.Inactive) Then
                                        Continue For
                                    End If
                                End If


                                'get the voice command
                                strCommand = TVoiceRef.VoiceCommand

                                If strCommand Is Nothing Then Continue For
                                If Scheduler.Global_Utils.StringIsNullOrEmpty(strCommand) Then Continue For

                                ' Phrases are keyed trimmed and lowercased, so " Lights On" and
                                ' "lights on" count as the same command.
                                If keycollection.ContainsKey(strCommand.Trim.ToLower) Then
                                    'this command matches an existing command. Give this command a duplicate key which will present a menu of choices to the user
                                    Dim Q As Integer

                                    Try
                                        Q = CInt(keycollection(strCommand.Trim.ToLower()))
                                    Catch
                                        Q = 0
                                    End Try

                                    ' Duplicate keys come only from dupekeyStart, which begins at
                                    ' 410000 and rises by one for each new shared phrase, so a
                                    ' stored key outside 410000 to 419999 is rejected. The third
                                    ' shared phrase gets 410002, and keys past 419999 never pass
                                    ' this check.
                                    If Q < 410000 Or Q > 419999 Then
                                        'already have a duplicate key for this event or the duplicate key is invalid
                                        WriteMon("Error", "Event " & EventName(ev) & " has a duplicate voice recognition phrase to another event and the duplicate VR key is invalid.")
                                        Continue For
                                    Else
                                        ' A later event with the same phrase reuses the stored
                                        ' key, so the single DKEY rule already emitted covers it
                                        ' and no second rule is written.
                                        ev.Voice_Rec_Tag = Q 'assign the key so code knows this command came from voice recognition and uses the key number to detect the event
                                    End If

                                Else

                                    ' The returned list can include the source event itself,
                                    ' because the search does not exclude SourceEV; the loop below
                                    ' skips it by evRef.
                                    Dim VR_DupeEvents = VR_Command_Duplicate(strCommand, ev.evRef)

                                    If VR_DupeEvents IsNot Nothing AndAlso VR_DupeEvents.Count > 0 Then
                                        ev.Voice_Rec_Tag = dupekeyStart

                                        'add all duplicate events to collection
                                        For Each ev_DUPE In VR_DupeEvents
                                            If ev_DUPE Is Nothing Then
                                                Continue For
                                            End If

                                            If ev_DUPE.evRef = ev.evRef Then
                                                Continue For 'don't do the event
                                            End If

                                            ev_DUPE.Voice_Rec_Tag = dupekeyStart
                                        Next
                                        dupekeyStart = dupekeyStart + 1

                                        Try
                                            keycollection.Add(strCommand.Trim.ToLower(), ev.Voice_Rec_Tag)
                                        Catch ex As Exception
                                            WriteMon("Error", "Event " & EventName(ev) & " has a duplicate voice recognition phrase to another event and was not in the duplicate key collection.")
                                            Continue For
                                        End Try

                                        sVcmd = ConvertVcmd(strCommand, mGrammarRules, mGrammarRuleNames)
                                        gGotVREvents = True

                                        ' A DKEY tag carries the shared Voice_Rec_Tag rather than
                                        ' an event reference, so a match resolves to every event
                                        ' holding that tag instead of to one event.
                                        EventRules_BLD &= MakeRule("RULEEventVcmdDupe" & ev.Voice_Rec_Tag.ToString, sVcmd, "DKEY:" & ev.Voice_Rec_Tag.ToString)
                                        RuleCollection.Append(RuleRef("RULEEventVcmdDupe" & ev.Voice_Rec_Tag.ToString) & vbCrLf)
                                        EventRules_BLD &= MakeTopRule(ev.Voice_Rec_Tag, sVcmd)


                                        Continue For
                                    End If 'If VR_DupeEvents IsNot Nothing AndAlso VR_DupeEvents.Count > 0 Then

                                    sVcmd = ConvertVcmd(strCommand, mGrammarRules, mGrammarRuleNames)
                                    gGotVREvents = True

                                    EventRules_BLD &= MakeRule("RULEEventVcmd" & trRuleNum.ToString, sVcmd, "EVREF:" & ev.evRef.ToString)
                                    RuleCollection.Append(RuleRef("RULEEventVcmd" & trRuleNum.ToString) & vbCrLf)
                                    EventRules_BLD &= MakeTopRule(ev.evRef, sVcmd)


                                    ' Phrase rules and name rules are numbered by separate
                                    ' counters, so RULEEventVcmdN and RULEEvNameN do not line up
                                    ' by event.
                                    trRuleNum = trRuleNum + 1
                                End If

                            Next


                        Catch ex As Exception

                        End Try

                    Next

                Catch ex As Exception
                    EventRules_BLD = ""
                    RuleCollection.Length = 0 'clear the string builder
                    RuleCollectionNames.Length = 0 'clear the string builder
                    gGotVREvents = False
                    gGotVREventsName = False

                    Continue Do
                End Try

                Exit Do
            Loop


            'add the event to the collection name
            BuiltRules.Length = 0
            ' The wrapper is written only when at least one phrase was added, so no empty <L> list
            ' reaches the recognizer.
            If gGotVREvents Then
                'now name the collection
                BuiltRules.Append("<RULE NAME=" & Chr(34) & "EventCommands" & Chr(34) & ">" & vbCrLf)
                BuiltRules.Append("<L>" & vbCrLf)
                BuiltRules.Append(RuleCollection.ToString)
                BuiltRules.Append("</L>" & vbCrLf)
                BuiltRules.Append("</RULE>" & vbCrLf)
            End If

            If gGotVREventsName Then
                'now name the collection
                BuiltRules.Append("<RULE NAME=" & Chr(34) & "EventNames" & Chr(34) & ">" & vbCrLf)
                BuiltRules.Append("<L>" & vbCrLf)
                BuiltRules.Append(RuleCollectionNames.ToString)
                BuiltRules.Append("</L>" & vbCrLf)
                BuiltRules.Append("</RULE>" & vbCrLf)
            End If

            EventRules_BLD &= BuiltRules.ToString

            EventRules_BLD &= BuildEventRules()


            'now add the standard list of statements
            EventRules_BLD &= vbCrLf & mGrammarRuleNames & vbCrLf 'actually this builds all of the names for the reco engine to find. The rules all have names so the reco engine can parse the rules we create
            EventRules_BLD &= mGrammarRules.ToString 'this builds the xml rules for the reco engine

            'reset this value in case they do another to this function and think they were getting new values
            mGrammarRules.Length = 0 'clear the string builder
            mGrammarRuleNames = "" 'reset 

            'build event rules for phone to save load time
            If ForPhone Then
                strPhone = EventRules_BLD

                strPhone &= BuildBaseLists()

                strPhone &= BuildDeviceRules() 'this builds the xml rules for the reco engine

                strPhone &= mGrammarRules.ToString 'this builds the xml rules for the reco engine
                strPhone &= BuildReminderRules()


                'reset this value in case they do another to this function and think they were getting new values
                mGrammarRules.Length = 0 'clear the string builder
                mGrammarRuleNames = ""
            End If


            mGrammarCommand &= EventRules_BLD

            'reset this value in case they do another to this function and think they were getting new values
            mGrammarRules.Length = 0 'clear the string builder
            mGrammarRuleNames = "" 'reset 

            'add the day and month rules so the reco module sees them
            'now add the standard list of statements
            mGrammarCommand &= BuildBaseLists()

            mGrammarCommand &= BuildDeviceRules() 'this builds the xml rules for the reco engine
            mGrammarCommand &= mGrammarRules.ToString 'this builds the xml rules for the reco engine
            mGrammarCommand &= BuildReminderRules()

        End If


        'only save the file if it has changed
        If mGrammarCommand <> mPreviousGrammar AndAlso Not ForPhone Then
            ' The delete, directory creation and write run as one unit, so concurrent builds
            ' cannot interleave partial files.
            SyncLock GrammarSaveLock

                ' Host names can contain a colon, which Windows does not allow in file names. For
                ' example "host:1" becomes "Grammar_Data_host#1.hs".
                strip = Replace(mHost, ":", "#")

                grammarfile = "Grammar_Data_" & strip & ".hs"

                ' A host that is not set would give the name Grammar_Data_.hs. Such a file is
                ' never deleted or written.
                If (Not grammarfile.Contains("_Data_.hs")) Then
                    If My.Computer.FileSystem.FileExists(FixPath(gExePath & "\Grammar\" & grammarfile)) Then
                        Try
                            System.IO.File.Delete(FixPath(gExePath & "\Grammar\" & grammarfile))
                        Catch ex As Exception
                        End Try

                    End If
                    If Not System.IO.Directory.Exists(FixPath(gExePath & "\Grammar")) Then
                        Try
                            System.IO.Directory.CreateDirectory(FixPath(gExePath & "\Grammar"))
                        Catch ex As Exception

                        End Try
                    End If

                    Try
                        ' Encoding.Default is the system ANSI code page on .NET Framework, so
                        ' readers of this file must use the same encoding.
                        My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Grammar\" & grammarfile), mGrammarCommand, False, System.Text.Encoding.Default)

                    Catch ex As Exception
                        writeFailed = True
                    End Try
                End If

                If gCustomCommandsActive = False AndAlso Not writeFailed Then
                    ' Only the event-built grammar is cached, so a change back from custom
                    ' commands always forces a rewrite.
                    mPreviousGrammar = mGrammarCommand 'only cache the default grammar
                Else
                    mPreviousGrammar = "" 'don't save grammar
                End If

                didchange = True
            End SyncLock


        End If

        ' Listeners are notified only when the file content actually changed and the caller asked
        ' for it.
        If NotifyVRChange = True And didchange = True Then
            gSpeech.VRChanged()
        End If

        If ForPhone = True Then
            Return strPhone
        Else
            ' grammarfile is set only in the save block or the custom branch, so an unchanged
            ' default grammar returns an empty string.
            Return grammarfile
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing for a blank phrase or an event reference below 1, and an empty list when no
    ''' event matches.
    ''' </summary>
    Friend Function VR_Command_Duplicate(sCMD As String, SourceEV As Integer) As List(Of Scheduler.Classes.EventClass)
        If sCMD Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(sCMD.Trim) Then Return Nothing
        If SourceEV < 1 Then Return Nothing

        Dim er As List(Of Scheduler.Classes.EventClass)
        Dim ev As Scheduler.Classes.EventClass

        Dim dupesList As New List(Of Scheduler.Classes.EventClass)
        Dim SortList As New SortedList

        Try

            er = Scheduler.Global_Vars2.EventManager.GetEventsWithTrigger(Scheduler.Classes.TRIGGER_TYPE.device_voice_recognition)

            For Each ev In er
                Try

                    If ev Is Nothing Then Continue For

                    Dim TList = ev.Triggers.GetAllOf(Scheduler.Classes.TRIGGER_TYPE.device_voice_recognition)
                    If TList Is Nothing Then Continue For
                    If TList.Count < 1 Then Continue For

                    Dim TRef As Scheduler.Classes.EvTrig_BASE
                    Dim TVoiceRef As Scheduler.Classes.EvTrig_VOICE_REC

                    For Each TRef In TList
                        If TRef Is Nothing Then Continue For

                        TVoiceRef = Nothing
                        Try
                            TVoiceRef = TRef 'voice recognition device
                        Catch ex As Exception
                            TVoiceRef = Nothing
                        End Try

                        If TVoiceRef Is Nothing Then Continue For

                        ' A missing phrase is replaced with an empty string on the trigger object
                        ' itself.
                        If TVoiceRef.VoiceCommand Is Nothing Then TVoiceRef.VoiceCommand = ""

                        ' Matching ignores case and surrounding spaces, the same way the key
                        ' collection does in BuildCommandMenu.
                        If TVoiceRef.VoiceCommand.Trim.ToLower = sCMD.Trim.ToLower Then
                            ' Keying on evRef keeps one entry per event, even when an event has
                            ' several triggers with the same phrase.
                            If SortList.ContainsKey("K" & ev.evRef.ToString) = False Then
                                dupesList.Add(ev)
                                SortList.Add("K" & ev.evRef.ToString, ev)
                            End If

                        End If
                    Next

                Catch ex As Exception
                    fDEBUG_VR("Exception (A) in VR_Command_Unique looking for match to " & SourceEV.ToString & ": " & ex.Message)
                End Try
            Next

        Catch ex As Exception
            fDEBUG_VR("Exception (B) in VR_Command_Unique looking for match to " & SourceEV.ToString & ": " & ex.Message)
        End Try

        Return dupesList
    End Function

    Public Function BuildBaseLists() As String
        Dim vrList As VRList

        Dim baseLists_bld As New StringBuilder

        Try
            ' 1 to 20 in single steps, then steps of 5 up to 100, for 36 choices in all.
            vrList = MakeListNew("(1|2|3|4|5|6|7|8|9|10|11|12|13|14|15|16|17|18|19|20|25|30|35|40|45|50|55|60|65|70|75|80|85|90|95|100)", "Num100List")

            baseLists_bld.Append(vbCrLf & "<!-- Numbers from 1 to 100 used in the device dim rules -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            ' Same steps as the list above but stopping at 90, for 34 choices.
            vrList = MakeListNew("(1|2|3|4|5|6|7|8|9|10|11|12|13|14|15|16|17|18|19|20|25|30|35|40|45|50|55|60|65|70|75|80|85|90)", "Num190List")

            baseLists_bld.Append(vbCrLf & "<!-- Commonly used time period numbers from 1 to 90 used in the future time rules -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            vrList = MakeListNew("(set|dim|bright|brighten|increase|decrease|raise|lower)", "DimBrightList")
            baseLists_bld.Append(vbCrLf & "<!-- Bright/Dim/Increast/Decrease, etc. word options -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            vrList = MakeListNew("(to|by)", "ByToList")
            baseLists_bld.Append(vbCrLf & "<!-- By and To word options use with the device dim rules -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            vrList = MakeListNew("(to|that)", "ToThatList")
            baseLists_bld.Append(vbCrLf & "<!-- To and That word options use with the reminder rules -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)


            vrList = MakeListNew("(minus|plus)", "PlusMinusList")
            baseLists_bld.Append(vbCrLf & "<!-- Plus and Minus word options use with the device dim rules -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            vrList = MakeListNew("(more|less)", "MoreLessList")
            baseLists_bld.Append(vbCrLf & "<!-- More and Less word options use with the device dim rules -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            vrList = MakeListNew("(seconds|minutes|hours|days|minute|hour|day)", "TimePeriodList")
            baseLists_bld.Append(vbCrLf & "<!-- Time period words to use with the future VR commands -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            vrList = MakeListNew("(turn|shut)", "TurnShutList")
            baseLists_bld.Append(vbCrLf & "<!-- Turn/Shut words to use with most device commands -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            vrList = MakeListNew("(on|off)", "OnOffList")
            baseLists_bld.Append(vbCrLf & "<!-- On/Off words to use with most device commands -->" & vbCrLf)

            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)


            Dim days() As String = Global_Utils.GetDayNameArray(False, True)

            vrList = MakeListNew("(today|tomorrow|" & days(0) & ")", "DaysOfWeekList")

            baseLists_bld.Append(vbCrLf & "<!-- Days of the Week words to use with future action commands -->" & vbCrLf)
            baseLists_bld.Append(vrList.Rule)
            baseLists_bld.Append(vrList.RuleList)

            baseLists_bld.Append(vbCrLf & "<!-- Hour numbers -->" & vbCrLf)
            baseLists_bld.Append(Hours_List())

            baseLists_bld.Append(vbCrLf & "<!-- Minute numbers -->" & vbCrLf)
            baseLists_bld.Append(Minute_List())

            baseLists_bld.Append(vbCrLf & "<!-- AM/PM/In the Evening/In the Morning, etc. Choices -->" & vbCrLf)
            baseLists_bld.Append(AMPM_List())

            baseLists_bld.Append(vbCrLf & "<!-- Month numbers -->" & vbCrLf)
            baseLists_bld.Append(MonthNumberList())

            baseLists_bld.Append(vbCrLf & "<!-- Month Names -->" & vbCrLf)
            baseLists_bld.Append(MonthNameList())

            baseLists_bld.Append(vbCrLf)

        Catch ex As Exception
            ' On an exception, the lists built so far are still returned.
            WriteMon("Error", "Exception building base voice recognition lists: " & ex.Message)
        End Try

        Return baseLists_bld.ToString

    End Function

End Class
End Namespace

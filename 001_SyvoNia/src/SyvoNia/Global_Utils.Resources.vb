' Helpers shared across the scheduler that read live state from the event manager, the device
' list, the running-script table and the assembly's embedded resources. SetLocationsList fills
' three caller-owned sorted lists used as filter choices, and DefaultEvent prepares a new event
' that DefaultAndAddEvent then registers and saves. ReadScript and ProcScriptInclude call each
' other to expand #INCLUDE lines into one script text, using a per-thread include chain to catch
' cycles. The resource readers all look up names under the "Scheduler." prefix and report failure
' by return value rather than by throwing.
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports SyvoNia.AlvoTra

Namespace SyvoNia
Partial Module Global_Utils

    ' Script files currently being read through includes on this thread.
    <ThreadStatic> Private includeChain As Generic.List(Of String)

    ' Get last trigger and time from all events
    Public Sub SetLastEventVariables(ByRef sLast As String, ByRef dtLast As DateTime)
        ' sLast is written only when a later event is found, so with no events it keeps whatever
        ' the caller passed in while dtLast is MinValue.
        Dim ev As EventClass = Nothing
        Dim evlist As Generic.List(Of EventClass)

        dtLast = System.DateTime.MinValue
        Try
            evlist = EventManager.GetEvents("All Groups", "All Types")
            If evlist Is Nothing Then Exit Sub
            If evlist.Count < 1 Then Exit Sub
            For Each ev In evlist
                If ev Is Nothing Then Continue For
                ' DateDiff returns dtLast minus the trigger time in seconds, so a negative value
                ' means this event fired later; an equal time keeps the event found first.
                If DateDiff(DateInterval.Second, ev.Last_Trigger_Time, dtLast) < 0 Then
                    dtLast = ev.Last_Trigger_Time
                    sLast = ev.EvGroup.Group & " : " & ev.Name
                End If
            Next
        Catch ex As Exception
            ' Any failure while scanning resets both outputs, so callers see an empty name and
            ' MinValue rather than a partial result.
            sLast = ""
            dtLast = System.DateTime.MinValue
        End Try
    End Sub

    ''' <summary>
    ''' Default device locations list from existing devices.
    ''' </summary>
    ''' <param name="user">Username is required to ensure access to a Location</param>
    ''' <param name="IncludeALL">Passed true when "All" is desired as a valid item.</param>
    Public Sub SetLocationsList(ByRef gLocationsList As SortedList, ByRef gLocations2List As SortedList, ByRef gDeviceTypesList As SortedList, user As String, IncludeALL As Boolean)
        Dim dv As DeviceClass = Nothing
        Dim str As String = ""

        ' All three lists are emptied on every call, even when the device list turns out to be
        ' empty below.
        gLocationsList.Clear()
        gLocations2List.Clear()
        gDeviceTypesList.Clear()

        ' The "All" entries use the key "All" with a capital letter, while real entries below use
        ' lowercased keys.
        If IncludeALL = True Then
            Try
                gDeviceTypesList.Add("All", "All")
            Catch ex As Exception

            End Try
            Try
                gLocationsList.Add("All", "All")
            Catch ex As Exception

            End Try
            If bUseLocation2 = True Then
                Try
                    gLocations2List.Add("All", "All")
                Catch ex As Exception

                End Try
            End If
        End If

        ' With no devices the lists hold at most the "All" entries.
        If DeviceListSync.Count = 0 Then Exit Sub

        Try
            Dim loopDevices As clsDeviceEnumeration = DV_Request(DeviceList_Request.PopulateDeviceLists, "")
            While loopDevices.Finished = False

                dv = loopDevices.GetNext
                If dv Is Nothing Then Continue While

                ' Devices the user may not access contribute nothing to any list.
                If Not CheckUserHasAccess(user, dv.HSUserAccess) Then Continue While

                ' Nothing strings on the device are replaced with "" in place, so this call also
                ' changes the device objects it visits.
                If dv.HSDevice_Type_String Is Nothing Then dv.HSDevice_Type_String = ""
                str = dv.HSDevice_Type_String
                If Not String.IsNullOrEmpty(str.Trim) Then
                    Try
                        ' Keys are trimmed and lowercased and values keep their trimmed spelling,
                        ' so " Kitchen " and "kitchen" collapse to one entry that shows the first
                        ' spelling met.
                        If gDeviceTypesList.ContainsKey(str.Trim.ToLower) = False Then gDeviceTypesList.Add(str.Trim.ToLower, str.Trim)
                    Catch ex As Exception

                    End Try
                End If

                str = ""
                If Not dv.HSDeviceType Is Nothing Then

                    ' Besides the raw type string, each device adds a second, API-derived label to
                    ' the same type list, so one device can give two entries.
                    Select Case dv.HSDeviceType.Device_API
                        Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
                            str = "Type: Not Set"
                        Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                            ' Get plugin name for this device
                            If dv.HSInterface Is Nothing Then dv.HSInterface = ""
                            If String.IsNullOrEmpty(dv.HSInterface.Trim) Then
                                str = "Type: Plug-In"
                            Else
                                str = "Type: Plug-In: " + dv.HSInterface.Trim
                            End If
                        Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Media
                            str = "Type: Music API"
                        Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Security
                            str = "Type: Security API"
                        Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            str = "Type: Thermostat API"
                        Case Else
                            ' API values without their own case show their numeric value and the
                            ' type description, for example "Type: <number>, <description>".
                            str = "Type: " + Convert.ToInt32(dv.HSDeviceType.Device_API).ToString + ", " + dv.HSDeviceType.Device_Type_Description
                    End Select
                End If
                If Not String.IsNullOrEmpty(str.Trim) Then
                    Try
                        If gDeviceTypesList.ContainsKey(str.Trim.ToLower) = False Then gDeviceTypesList.Add(str.Trim.ToLower, str.Trim)
                    Catch ex As Exception

                    End Try
                End If

                If dv.HSLocation Is Nothing Then dv.HSLocation = ""
                str = dv.HSLocation
                ' A blank location is listed as "Unknown" rather than being skipped, so devices
                ' with no location can still be filtered.
                If String.IsNullOrEmpty(str.Trim) Then str = "Unknown"
                If gLocationsList.ContainsKey(str.Trim.ToLower) = False Then
                    Try
                        gLocationsList.Add(str.Trim.ToLower, str.Trim)
                    Catch ex As Exception

                    End Try
                End If

                ' The second location list is filled only when bUseLocation2 is set; otherwise it
                ' stays empty after the Clear above.
                If bUseLocation2 Then
                    If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
                    str = dv.HSLocation2
                    If String.IsNullOrEmpty(str.Trim) Then str = "Unknown"
                    If gLocations2List.ContainsKey(str.Trim.ToLower) = False Then
                        Try
                            gLocations2List.Add(str.Trim.ToLower, str.Trim)
                        Catch ex As Exception

                        End Try
                    End If
                End If

            End While
        Catch ex As Exception
            ' An exception stops the scan and leaves the lists with whatever was added so far.
            WriteMon("Error", "SetLocationsList error, " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' DefaultEvent must run first because it assigns evRef, and the database record is saved under
    ''' that reference after the event manager has the event.
    ''' </summary>
    Public Sub DefaultAndAddEvent(ByRef ev As EventClass, new_name As String, Group As String, sType As String, Optional unique_name As Boolean = False)
        DefaultEvent(ev, unique_name, new_name, Group, sType)

        EventManager.AddEvent(ev, True)
        AlvoTra.DoDBConfigItem(Classes.DBDoWhat.SaveRecord, ev, ev.evRef)
    End Sub

    ''' <summary>
    ''' Fills in name, group, type, disabled flag, a fresh evRef and one manual trigger on an
    ''' existing event object, which must not be Nothing.
    ''' </summary>
    Public Sub DefaultEvent(ByRef ev As EventClass, unique_name As Boolean, new_name As String, Group As String, sType As String)
        Dim E1 As EvTrig_MANUAL
        Dim evgrp As EventGroup
        Dim str As String = ""

        Try

            ' A blank or missing name, or any exception, falls back to a name made unique from an
            ' empty string, so the event always ends up with a name.
            If new_name IsNot Nothing AndAlso Not String.IsNullOrEmpty(new_name.Trim) Then
                If unique_name = True Then
                    ev.Name = EventManager.MakeNameUnique(new_name)
                Else
                    ev.Name = new_name
                End If
            Else
                ev.Name = EventManager.MakeNameUnique("")
            End If
        Catch ex As Exception
            ev.Name = EventManager.MakeNameUnique("")
        End Try

        ' A missing group comes from the selected UI group unless that is the "All Groups"
        ' pseudo-group, in which case "Default" is used.
        If Group Is Nothing OrElse String.IsNullOrEmpty(Group.Trim) Then
            If gSelectedGroup <> "All Groups" Then
                Group = gSelectedGroup
            Else
                Group = "Default"
            End If
        End If

        evgrp = Nothing
        Try
            evgrp = EventManager.GetEvGroup(Group)
        Catch ex As Exception
            evgrp = Nothing
        End Try
        ' A group not found by name is created with a new unique ID so the event can be linked to
        ' it.
        If evgrp Is Nothing Then
            ' Add missing group
            evgrp = New EventGroup
            evgrp.Group = Group
            evgrp.Ref = EventManager.GetUniqueEvGroupID
        End If
        Try
            ' AddGroup is called for found and new groups alike, and any exception it throws is
            ' ignored.
            EventManager.AddGroup(evgrp)
        Catch ex As Exception

        End Try
        ev.SetEvGroup = evgrp.Ref

        If sType Is Nothing Then sType = ""
        ev.sType = sType

        ' New events start disabled or enabled according to the global gNewEventDisabled setting.
        If gNewEventDisabled = True Then
            ev.Misc_Set(evMISC.Disabled)
        Else
            ev.Misc_Clear(evMISC.Disabled)
        End If

        ' Any evRef the event already had is replaced, and the trigger below is bound to the new
        ' value.
        ev.evRef = EventManager.GenEvRef

        ' add default manual trigger
        E1 = New EvTrig_MANUAL
        E1.evRef = ev.evRef
        E1.TriggerGroupID = 0
        ' The manual trigger goes in at key 0 with trigger group 0.
        ev.Triggers.Add(E1, 0)
    End Sub

    ''' <summary>
    ''' Passing "*" asks whether any script is active at all; any other value is matched by file
    ''' name only.
    ''' </summary>
    Public Function CheckScriptRunning(ByRef scr As String) As Boolean
        Dim i As Integer
        Dim s1 As String = ""
        Dim s2 As String = ""

        ' gScrActive is read under gScrActiveLock, and slots 0 through 40 (41 entries) are
        ' scanned, with an empty string marking a free slot.
        SyncLock gScrActiveLock
            For i = 0 To 40
                If gScrActive(i) <> "" Then
                    If scr = "*" Then
                        'check if ANY script is already running
                        CheckScriptRunning = True
                        Exit Function
                    Else
                        s1 = gScrActive(i)
                        s2 = scr
                        Try
                            ' Only file names are compared, trimmed and lowercased, so the same
                            ' file name running from another folder also counts as running.
                            s2 = IO.Path.GetFileName(s2)
                            s1 = IO.Path.GetFileName(s1)
                            If FixPath(s1.Trim.ToLower) = FixPath(s2.Trim.ToLower) Then
                                CheckScriptRunning = True
                                Exit Function
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        End SyncLock

        CheckScriptRunning = False

    End Function

    ''' <summary>
    ''' There are three outcomes: Nothing when the remote speech object is absent, a new empty
    ''' RemoteHost when no match is found or an error occurs, and otherwise the first match.
    ''' </summary>
    Public Function GetRemoteHost(host As String) As RemoteHost
        Dim p As New RemoteHost
        Dim n As String = ""
        Dim t As String = ""
        Dim col As Collection
        Try
            ' get port/user
            gSpeech.SplitHost(host, n, t)

            If gSpeech.REMSpeech Is Nothing Then
                Return Nothing
            End If

            col = gSpeech.REMSpeech.GetRemoteHost(n, t)

            If col.Count = 0 Then
                Return p
            Else
                ' The VB Collection is 1-based, so Item(1) is the first entry.
                Return CType(col.Item(1), RemoteHost)
            End If

        Catch ex As Exception
            Return p
        End Try

    End Function

    ''' <summary>
    ''' Returns "" on success and an error message otherwise; callers test for an empty string
    ''' rather than catching exceptions.
    ''' </summary>
    Public Function GetResourceToFile(resname As String, filename As String) As String
        Dim block As Int32
        Dim thisasm As System.Reflection.Assembly
        Dim abyt() As Byte
        Dim msgs As String = ""
        Dim fstr As IO.FileStream
        Dim outs As IO.BinaryWriter
        Dim reader As IO.Stream

        msgs = ""

        ' An existing target is deleted first because the stream below is opened with
        ' FileMode.CreateNew, which fails if the file exists.
        If IO.File.Exists(filename) Then
            Try
                IO.File.Delete(filename)
            Catch ex As Exception
                msgs = "Deleting file " & filename & ", Error returned is " & ex.Message
                GetResourceToFile = msgs
                Exit Function
            End Try
        End If

        Try
            fstr = New IO.FileStream(FixPath(filename), IO.FileMode.CreateNew)
        Catch ex As IO.DirectoryNotFoundException
            msgs = "Cannot create file, the containing folder does not exist: " & filename
            GetResourceToFile = msgs
            Exit Function
        Catch ex As Exception
            msgs = "Creating file stream for " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = msgs
            Exit Function
        End Try
        outs = New IO.BinaryWriter(fstr)

        thisasm = System.Reflection.Assembly.GetExecutingAssembly()

        Try
            ' Resource names are looked up with the "Scheduler." prefix, so resname is only the
            ' part after it.
            reader = thisasm.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            outs.Close()
            msgs = "Creating resource file stream for " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = msgs
            Exit Function
        End Try
        If reader Is Nothing Then
            outs.Close()
            msgs = "Resource " & resname & " was not found in the assembly"
            GetResourceToFile = msgs
            Exit Function
        End If

        ' The buffer is sized to the whole resource, and it is filled by a single Read call.
        ReDim abyt(reader.Length - 1)

        Try
            block = reader.Read(abyt, 0, reader.Length)
        Catch ex As Exception
            reader.Close()
            outs.Close()
            msgs = "Reading resource stream from " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = msgs
            Exit Function
        End Try
        reader.Close()

        Try
            fstr.Write(abyt, 0, abyt.Length)
        Catch ex As Exception
            Try
                outs.Close()
            Catch
            End Try
            msgs = "Writing file from stream resource " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = msgs
            Exit Function
        End Try

        outs.Close()
        fstr.Close()
        GetResourceToFile = msgs
    End Function

    ''' <summary>
    ''' Returns False and logs to the monitor on failure; Data is set to "" up front, so it is empty
    ''' in every failure case.
    ''' </summary>
    Public Function GetASCIIResourceToString(ByVal resname As String, ByRef Data As String) As Boolean
        Dim thisasm As System.Reflection.Assembly
        Dim abyt() As Byte
        Dim block As Integer
        Dim reader As System.IO.Stream
        Data = ""

        thisasm = System.Reflection.Assembly.GetExecutingAssembly()

        Try
            reader = thisasm.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            WriteMon("Error", "Creating resource file stream for " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try
        If reader Is Nothing Then
            WriteMon("Error", "Resource " & resname & " was not found in the assembly")
            Return False
        End If

        ReDim abyt(reader.Length - 1)

        Try
            block = reader.Read(abyt, 0, reader.Length)
        Catch ex As Exception
            WriteMon("Error", "Reading resource stream from " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try

        Try
            ' ASCII decoding turns each byte above 127 into '?', so this suits only plain 7-bit
            ' text resources.
            Data &= System.Text.Encoding.ASCII.GetString(abyt, 0, abyt.Length)
        Catch ex As Exception
            WriteMon("Error", "Writing bytes from stream resource " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try

        Try
            reader.Close()
        Catch
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Data is Nothing when the resource cannot be opened, but it is already sized by the ReDim
    ''' below if the Read call then throws.
    ''' </summary>
    Public Function GetBytesResource(ByVal resname As String, ByRef Data() As Byte) As Boolean
        Dim thisasm As System.Reflection.Assembly
        Dim block As Integer
        Dim reader As System.IO.Stream
        Data = Nothing

        thisasm = System.Reflection.Assembly.GetExecutingAssembly()

        Try
            reader = thisasm.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            WriteMon("Error", "Creating resource file stream for " & resname & ", Error returned is " & ex.Message)
            Return (False)
        End Try
        If reader Is Nothing Then
            WriteMon("Error", "Resource " & resname & " was not found in the assembly")
            Return (False)
        End If

        ReDim Data(reader.Length - 1)

        Try
            block = reader.Read(Data, 0, reader.Length)
        Catch ex As Exception
            WriteMon("Error", "Reading resource stream from " & resname & ", Error returned is " & ex.Message)
            Return (False)
        End Try

        Try
            reader.Close()
        Catch
        End Try

        Return (True)
    End Function

    ''' <summary>
    ''' Splits a name of the form type_date_name; for example "X_&lt;date&gt;_my_script" gives sType
    ''' "X" and sName "my_script", because parts after the second are joined back with underscores.
    ''' </summary>
    Public Sub GetThreadName(sInput As String, ByRef sType As String, ByRef dteDate As Date, ByRef sName As String)
        Dim sPart() As String
        Dim lUbound As Integer
        Dim i As Integer

        Try

            sType = ""
            sName = ""

            If InStr(sInput, "_") = 0 Then Exit Sub

            sPart = Split(sInput, "_")

            lUbound = UBound(sPart)

            ' Fewer than three parts leaves sType and sName empty and dteDate as the caller passed
            ' it.
            If lUbound < 2 Then Exit Sub
            sType = Convert.ToString(sPart(0))
            If IsDate(Convert.ToString(sPart(1))) Then
                dteDate = CDate(Convert.ToString(sPart(1)))
            Else
                ' A date part that does not parse gives this fixed fallback date instead of an
                ' error.
                dteDate = New Date(624511296000000000)
            End If

            If lUbound > 2 Then
                For i = 2 To lUbound
                    sName &= Convert.ToString(sPart(i))
                    If i < lUbound Then sName &= "_"
                Next
            Else
                sName = Convert.ToString(sPart(2))
            End If

        Catch ex As Exception
            WriteMon("Error", "Error in GetThreadName for " & sInput & ", " & ex.Message)
        End Try
    End Sub

    Public Function GTS() As String
        ' Gets a time stamp representing now in a specific format

        Randomize()

        ' Randomize reseeds from the timer on each call, and the "####" format prints no leading
        ' zeros and nothing for 0, so the suffix is 0 to 4 digits and the stamp has no fixed
        ' length.
        GTS = Format(Now(), "dd-MMM-yyyy HH:mm:ss.ffff") & Format(Convert.ToInt32(9999 * Rnd()), "####")

    End Function


    ''' <summary>
    ''' Returns the whole script text with #INCLUDE lines replaced by the included files' text, or
    ''' "" on any failure after logging to the monitor; base is the root folder that include paths
    ''' are resolved against.
    ''' </summary>
    Public Function ReadScript(ByRef fname As String, ByRef base As String) As String
        Dim j As Integer
        Dim t, hscr As String
        Dim sBuilder As New System.Text.StringBuilder
        Dim encr As Boolean = False
        Dim lns() As String
        Dim s, str As String
        Dim ln As String = ""

' Any runtime error in the rest of this function, including one raised from ProcScriptInclude,
' jumps to errout and yields "".
On Error GoTo errout
        ' check extension

        If IO.File.Exists(FixPath(fname)) = False Then
            ReadScript = ""
            Exit Function
        End If

        ' These extensions mark encrypted scripts; all others are read as UTF-8 text.
        Select Case System.IO.Path.GetExtension(fname).ToUpper
            Case ".VBH", ".JSH", ".ASH", ".VBEN"
                encr = True
            Case Else
                encr = False
        End Select

        ' now open file and read lines, check for includes
        s = ""
        If encr = True Then
            Dim b2() As Byte
            b2 = My.Computer.FileSystem.ReadAllBytes(FixPath(fname))
            ' Encrypted files are first decoded as UTF-16; only when that text does not start with
            ' "HSENC2" are the same bytes decoded again using code page 1252.
            s = New String(System.Text.Encoding.Unicode.GetChars(b2))
            If s IsNot Nothing Then
                If s.Length > 6 Then
                    If s.StartsWith("HSENC2") Then

                    Else
                        s = New String(System.Text.Encoding.GetEncoding(1252).GetChars(b2))
                    End If
                End If
            End If
        Else
            s = My.Computer.FileSystem.ReadAllText(FixPath(fname), System.Text.Encoding.UTF8)
        End If

        If encr = True Then
            ' An "ENC" prefix is stripped and decrypted with CRYPTO_PW, while "HSENC2" content is
            ' passed whole with an empty password; any other start is treated as a bad encrypted
            ' file.
            If s.StartsWith("ENC") Or s.StartsWith("HSENC2") Then
                ' OK it is encrypted
                If s.StartsWith("ENC") Then
                    hscr = CryptoAPI.DecryptData(s.Substring(3), CRYPTO_PW, "", "")
                Else
                    hscr = CryptoAPI.DecryptData(s, "", "", "") ' Use standard password
                End If
                ' Decrypted text of two characters or fewer is rejected as invalid through the
                ' exitfunc label.
                If Len(hscr) > 2 Then
                    ' Decrypted text is split on CR and stray LFs are removed, so both CRLF and CR
                    ' line endings work.
                    lns = Split(hscr, vbCr)
                    For j = 0 To UBound(lns)
                        ln = Replace(lns(j), vbLf, "")
                        sBuilder.Append(ProcScriptInclude(ln, fname, base))
                    Next
                Else
                    GoTo exitfunc
                End If
            Else
                GoTo encrerror
            End If
        Else
            ' Plain files split on CRLF when any is present, otherwise on LF; each line is
            ' re-emitted with CRLF, so the result always uses CRLF.
            If s.Contains(vbCrLf) Then
                lns = Split(s, vbCrLf)
            Else
                lns = Split(s, vbLf)
            End If
            For j = 0 To UBound(lns)
                sBuilder.Append(ProcScriptInclude(lns(j), fname, base))
            Next
        End If


        ReadScript = sBuilder.ToString
        Exit Function

errout:
        WriteMon("Error", "Reading script: " & fname & " " & Err.Description)
        ReadScript = ""
        Exit Function
encrerror:
        WriteMon("Error", "Reading script: " & fname & " Script does not appear to be encrypted properly.")
        ReadScript = ""
        Exit Function
exitfunc:
        WriteMon("Error", "Reading script: " & fname & " Length of decrypted script is not valid at length of " & Convert.ToString(Len(hscr)))
        ReadScript = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Returns a normal line with CRLF appended, or the fully read text of the named include file;
    ''' the directive line itself is never copied to the output.
    ''' </summary>
    Public Function ProcScriptInclude(ByRef ln As String, ByRef fname As String, ByRef base As String) As String
        Dim k, i As Integer
        Dim incfnam As String
        Dim includ As String

        ' The directive counts only when "#INCLUDE" starts the line, matched case-insensitively;
        ' indented directives pass through as ordinary text.
        i = InStr(1, UCase(ln), "#INCLUDE")
        If i = 1 Then
            k = InStr(1, ln, " ")
            ' With no space after the directive, nothing is read and the line is dropped,
            ' returning "".
            If k Then
                incfnam = ln.Substring(k).Trim
                ' FindReplace is called twice with a double quote and an empty replacement, which
                ' handles a name wrapped in a pair of quotes.
                incfnam = FindReplace(incfnam, Chr(34), "", 1)
                incfnam = FindReplace(incfnam, Chr(34), "", 1)
                i = Len(fname)
                ' Scans back to the last backslash in the including file's path; with none, i
                ' reaches 0 and the folder part is empty.
                Do
                    If Mid(fname, i, 1) = "\" Then Exit Do
                    i -= 1
                Loop While i > 0
                includ = Mid(fname, 1, i)
                ' The base prefix is removed so that base & incfnam rebuilds the full path. For
                ' example, fname "C:\s\sub\a.vb" with base "C:\s\" and the line #include "b.vb"
                ' gives "sub\b.vb" and reads "C:\s\sub\b.vb".
                If base <> "" AndAlso includ.StartsWith(base, StringComparison.OrdinalIgnoreCase) Then includ = includ.Substring(base.Length)
                incfnam = includ & incfnam
                ' Included files are read recursively, so they may themselves contain includes.
                ' The directive line itself is not emitted. A file already being read is skipped.
                If includeChain Is Nothing Then includeChain = New Generic.List(Of String)
                ' The including file is pushed before recursing, so the chain holds the ancestors
                ' of the file about to be read and a self-include or loop is detected by
                ' normalized lowercase path.
                includeChain.Add(FixPath(fname).ToLower)
                Try
                    If includeChain.Contains(FixPath(base & incfnam).ToLower) Then
                        WriteMon("Error", "Reading script: " & fname & " include of " & base & incfnam & " is circular and was skipped.")
                        Return ""
                    End If
                    Return ReadScript(base & incfnam, base)
                Finally
                    ' The push is popped in Finally so the chain stays balanced on the circular
                    ' return, on a normal return and on an exception.
                    includeChain.RemoveAt(includeChain.Count - 1)
                End Try
            End If
        Else
            Return ln & vbCrLf
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Accepts either a plain numeric event reference or "group||name||ref"; for example
    ''' "Lights||Evening||12" returns the evRef of the event named Evening in group Lights, or 12 if
    ''' no such event exists.
    ''' </summary>
    Friend Function FindRunEventActionReference(ByRef sInput As String) As Integer
        Dim lLoc As Integer
        Dim sType() As String
        Dim ev As EventClass = Nothing
        Dim evfound As Boolean
        Dim evlist As Generic.List(Of EventClass)
        lLoc = InStr(sInput, "||")

        If lLoc = 0 Then
            ' Without "||", a numeric input is returned through Val and anything else gives 0.
            If IsNumeric(sInput) Then
                FindRunEventActionReference = Val(sInput)
            Else
                FindRunEventActionReference = 0
            End If
            Exit Function
        End If

        sType = Split(sInput, "||")
        ' Fewer than three "||"-separated parts gives 0.
        If UBound(sType) < 2 Then
            FindRunEventActionReference = 0
            Exit Function
        End If


        ' The loop repeats only when GetEvents throws, so the lookup keeps retrying until the
        ' event list can be fetched; errors during the scan itself just end the search.
        While True
            Try
                evlist = EventManager.GetEvents("All Groups", "All Types")
                Try
                    For Each ev In evlist
                        If ev Is Nothing Then Continue For
                        ' Group and event name are both compared case-insensitively, and the first
                        ' match wins.
                        If ev.EvGroup.Group.ToLower = sType(0).ToLower And ev.Name.ToLower = sType(1).ToLower Then
                            evfound = True
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                End Try
            Catch ex As Exception
                Continue While
            End Try
            Exit While
        End While

        If evfound = True Then
            FindRunEventActionReference = ev.evRef
            Exit Function
        Else
            ' When no event matches, the third part is used as the reference if it is numeric,
            ' otherwise 0.
            If IsNumeric(sType(2)) Then
                FindRunEventActionReference = Val(sType(2))
                Exit Function
            Else
                FindRunEventActionReference = 0
                Exit Function
            End If
        End If

    End Function

End Module
End Namespace

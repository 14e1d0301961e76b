' Builds voice-recognition grammar text in the SAPI XML grammar format for the home-automation
' devices whose Misc flags include AUTO_VOICE_COMMAND. BuildDeviceRules walks the device
' enumeration once. It turns each device's name and up to two locations into phrase entries in two
' named list rules: one for all flagged devices and one for those that can dim. Along the way it
' collects the distinct location phrases into four sorted lists. It then wraps the list rules in
' fixed top-level rules (on/off, dim, status, timed, dated and cancel) that refer to them by name,
' passes the location lists to BuildLocationsRule, and returns the combined text. Each call resets
' or advances the shared state in gGotVRDevices, gGotVRDimDevices, mLastListNum, mGrammarRules and
' mGrammarRuleNames.
Imports System.Net.Http
Imports System.Web
Imports Scheduler
Imports System.Web.HttpServerUtility
Imports VR_Utilities
Imports Scheduler.Classes.clsDeviceEnumeration
Imports Scheduler.Classes
Imports System.Xml.XPath

Namespace SyvoNia
Partial Public Class clsVR
    ''' <summary>
    ''' Returns the device grammar as one string. Every block appended to sMasterList is guarded by
    ''' gGotVRDevices or gGotVRDimDevices, so the result is empty when DeviceListSL is empty or no
    ''' enumerated device carries the voice flag. Each phrase carries VALSTR "DVREF:" plus the
    ''' device reference, so the value of a recognized phrase names its device by reference number.
    ''' </summary>
    Function BuildDeviceRules() As String
        Dim xHSDevice As Scheduler.Classes.DeviceClass
        Dim sList1RuleName, sList2RuleName As String
        sList1RuleName = ""
        sList2RuleName = ""
        Dim sList1Rule As New System.Text.StringBuilder
        Dim sList2Rule As New System.Text.StringBuilder
        Dim sDev1Name As String = ""

        'go through each HS device and build up the devices that can be controlled by this VR software

        Dim sLocation1 As String = ""

        Dim sLocation2 As String = ""
        Dim [eNum] As Scheduler.Classes.clsDeviceEnumeration
        Dim sDevice As String = ""
        Dim sDevice2 As String = ""

        Dim sSendString As String = ""

        ' Each of these four SortedLists is keyed by the lower-cased location text with its ?
        ' markers removed, and holds the trimmed display text. Locations that differ only in case
        ' therefore collapse to one entry. They feed the four BuildLocationsRule calls near the
        ' end: location1 alone, location2 alone, location1 then 2, and location2 then 1.
        Dim slList1Strings As New SortedList
        Dim slList2Strings As New SortedList
        Dim slList12Strings As New SortedList
        Dim slList21Strings As New SortedList
        Dim sMasterList As New System.Text.StringBuilder
        Dim sLocationRule As String = ""
        Dim sLocationRule2 As String = ""
        Dim sDevRuleDimString As String = ""
        ' slDeviceNameStrings is only used to detect duplicates. Its key is the lower-cased full
        ' device phrase, still containing the ? markers, and SortedList.Add throws when the key
        ' already exists. The loop treats that as two devices that would sound the same when
        ' spoken.
        Dim slDeviceNameStrings As New SortedList

        Dim sDevCombo As String = ""

        ' Set when the current device's phrase clashed with an earlier one; it keeps that device
        ' out of the dimmable list.
        Dim bHasDupeProb As Boolean = False

        ' Empties the class-level grammar buffers so text from a previous build is not carried
        ' into this one.
        mGrammarRules.Length = 0
        mGrammarRuleNames = ""

        ' Each call takes two fresh list-rule names from the shared counter. With mLastListNum at
        ' 5, the all-devices list becomes lisths5, the dimmable list becomes lisths6, and the
        ' counter is left at 7 for the next caller.
        sList1RuleName = "lisths" & VR_Utilities.mLastListNum.ToString
        sList1Rule.Length = 0
        ' The list rule opens with an <L> choice; its closing tags are appended after the loop
        ' whether or not any device was added.
        sList1Rule.Append("<RULE NAME=""" & sList1RuleName & """>" & vbCrLf)
        sList1Rule.Append("<L>" & vbCrLf)

        VR_Utilities.mLastListNum += 1

        sList2RuleName = "lisths" & VR_Utilities.mLastListNum.ToString
        sList2Rule.Length = 0
        sList2Rule.Append("<RULE NAME=""" & sList2RuleName & """>" & vbCrLf)
        sList2Rule.Append("<L>" & vbCrLf)

        VR_Utilities.mLastListNum += 1

        ' Both flags start False on every call, so values from an earlier build cannot turn on
        ' rules for an empty list.
        gGotVRDevices = False
        gGotVRDimDevices = False

        ' With no entries in DeviceListSL the enumeration is skipped and both flags stay False, so
        ' the method returns an empty string.
        If DeviceListSL.Count = 0 Then
            'don't build any voice commands
        Else
            ' One Try covers the whole enumeration. An exception ends the loop and is written to
            ' the console, and the entries gathered before it still go into the grammar.
            Try

                ' The enumeration from DV_Request is drained with GetNext until Finished becomes
                ' True.
                [eNum] = DV_Request(Scheduler.Classes.DeviceList_Request.None, "")

                While ([eNum].Finished = False)

                    xHSDevice = [eNum].GetNext

                    ' A Nothing entry is skipped rather than ending the enumeration.
                    If xHSDevice Is Nothing Then
                        Continue While
                    End If

                    'check for null values
                    If xHSDevice.HSName Is Nothing Then
                        ' Missing name and location fields are written back to the device object
                        ' as empty strings, so the comparisons and CleanText calls below always
                        ' receive a string.
                        xHSDevice.HSName = ""
                    End If

                    If xHSDevice.HSLocation Is Nothing Then
                        xHSDevice.HSLocation = ""
                    End If

                    If xHSDevice.HSLocation2 Is Nothing Then
                        xHSDevice.HSLocation2 = ""
                    End If

                    With xHSDevice
                        ' Only devices with the AUTO_VOICE_COMMAND bit set in Misc get phrases;
                        ' all others fall through without touching any list.
                        If (.Misc And HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND) <> 0 Then

                            ' The device name gets no ? markers, so every word of it must be
                            ' spoken.
                            sDev1Name = CleanText((xHSDevice.HSName))

                            If xHSDevice.HSLocation <> "" Then
                                ' Location words become optional: every space becomes " ?" and a ?
                                ' is put in front, because in SAPI XML grammar text a leading ?
                                ' marks a word as optional. If CleanText returns "Living Room",
                                ' sLocation1 becomes "?Living ?Room", so both "living room lamp"
                                ' and plain "lamp" match.
                                sLocation1 = CleanText((xHSDevice.HSLocation)).Trim
                                sLocation1 = Replace(sLocation1, " ", " ?")
                                sLocation1 = "?" + sLocation1
                            Else
                                ' An empty location must stay empty rather than "?", so that the
                                ' IIf separators below add no stray space.
                                sLocation1 = ""
                            End If
                            If sLocation1.Trim <> "" Then
                                Try
                                    ' The markers are stripped again for the location list:
                                    ' "?Living ?Room" is stored under the key "living room" with
                                    ' the value "Living Room". ContainsKey keeps the first casing
                                    ' seen, and the Catch swallows any other failure.
                                    sSendString = Replace(sLocation1, "?", "")
                                    If Not slList1Strings.ContainsKey(sSendString.Trim.ToLower) Then slList1Strings.Add(sSendString.Trim.ToLower, sSendString.Trim)
                                Catch ex As Exception
                                End Try
                            End If

                            ' Location2 gets the same optional-word treatment and feeds
                            ' slList2Strings. It is collected even when bUseLocation2 is off.
                            If xHSDevice.HSLocation2 <> "" Then
                                sLocation2 = CleanText((xHSDevice.HSLocation2)).Trim
                                sLocation2 = Replace(sLocation2, " ", " ?")
                                sLocation2 = "?" + sLocation2
                            Else
                                sLocation2 = ""
                            End If


                            If sLocation2.Trim <> "" Then
                                Try
                                    sSendString = Replace(sLocation2, "?", "")
                                    If Not slList2Strings.ContainsKey(sSendString.Trim.ToLower) Then slList2Strings.Add(sSendString.Trim.ToLower, sSendString.Trim)
                                Catch ex As Exception
                                End Try
                            End If

                            ' reset the dupe flag
                            bHasDupeProb = False

                            ' Three layouts follow. With bUseLocation2 off, only location1
                            ' precedes the name. With it on and bUseLocDrillDown on, both
                            ' locations appear in the single order chosen by bLocationFirst. With
                            ' drill-down off, the device is entered in both orders.
                            If SyvoNia.Global_Vars.bUseLocation2 Then
                                If Global_Vars.bUseLocDrillDown Then

                                    ' rule to refer to the device with short versions
                                    If SyvoNia.Global_Vars.bLocationFirst = True Then
                                        ' Location1 comes first. The IIf separators avoid double
                                        ' spaces when a location is empty: with location1
                                        ' "?Kitchen", no location2 and the name "Lamp", the phrase
                                        ' is "?Kitchen Lamp".
                                        sDevCombo = sLocation1 & IIf(sLocation1 = "", "", " ") & sLocation2 & IIf(sLocation2 = "", "", " ") & sDev1Name
                                        ' add the location to the final list of options
                                        Try
                                            ' A thrown Add means another device already produced
                                            ' this phrase. Continue While then drops the current
                                            ' device entirely, including its dimmable entry, so
                                            ' only the first device enumerated keeps the phrase.
                                            slDeviceNameStrings.Add(sDevCombo.Trim.ToLower, sDevCombo)
                                        Catch
                                            bHasDupeProb = True
                                            Continue While
                                            ' dupe devices -- let's skip this one
                                        End Try
                                        ' The element text is the spoken form, and VALSTR carries
                                        ' "DVREF:" with the device reference, which is how a match
                                        ' identifies its device.
                                        sList1Rule.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sDevCombo & "</P>" & vbCrLf)
                                        gGotVRDevices = True
                                        ' The combined location text, with markers removed, goes
                                        ' to slList12Strings. Add without ContainsKey throws on a
                                        ' repeat, and the empty Catch turns that into a no-op.
                                        sSendString = (sLocation1 & " " & sLocation2).Trim
                                        sSendString = Replace(sSendString, "?", "")
                                        ' add the location to the final list of options
                                        Try
                                            If sSendString.Trim <> "" Then slList12Strings.Add(sSendString.Trim.ToLower, sSendString.Trim)
                                        Catch ex As Exception
                                            ' dupe text...
                                        End Try
                                    Else
                                        ' Location2 comes first. This works like the branch above
                                        ' with the order swapped, and the combined location text
                                        ' goes to slList21Strings instead.
                                        sDevCombo = sLocation2 & IIf(sLocation2 = "", "", " ") & sLocation1 & IIf(sLocation1 = "", "", " ") & sDev1Name
                                        ' add the location to the final list of options
                                        Try
                                            slDeviceNameStrings.Add(sDevCombo.Trim.ToLower, sDevCombo)
                                        Catch
                                            bHasDupeProb = True
                                            Continue While
                                            ' dupe devices -- let's skip this one
                                        End Try
                                        sList1Rule.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sDevCombo & "</P>" & vbCrLf)
                                        gGotVRDevices = True
                                        sSendString = (sLocation2 & " " & sLocation1).Trim
                                        sSendString = Replace(sSendString, "?", "")
                                        ' add the location to the final list of options
                                        Try
                                            If sSendString.Trim <> "" Then
                                                If Not slList21Strings.ContainsKey(sSendString.Trim.ToLower) Then slList21Strings.Add(sSendString.Trim.ToLower, sSendString.Trim)
                                            End If
                                        Catch ex As Exception
                                            ' dupe text...
                                        End Try
                                    End If
                                Else
                                    ' build the device entry in both location orders
                                    sDevCombo = sLocation2 & IIf(sLocation2 = "", "", " ") & sLocation1 & IIf(sLocation1 = "", "", " ") & sDev1Name
                                    ' With drill-down off, the device is listed in both orders.
                                    ' With location1 "?Kitchen", location2 "?Upstairs" and the
                                    ' name "Lamp", sDevice reads "?Upstairs ?Kitchen Lamp" and
                                    ' sDevice2 reads "?Kitchen ?Upstairs Lamp".
                                    sDevice = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sLocation2 & IIf(sLocation2 = "", "", " ") & sLocation1 & IIf(sLocation1 = "", "", " ") & sDev1Name & "</P>" & vbCrLf
                                    sDevice2 = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sLocation1 & IIf(sLocation1 = "", "", " ") & sLocation2 & IIf(sLocation2 = "", "", " ") & sDev1Name & "</P>" & vbCrLf
                                    ' When either location is empty the two orders give identical
                                    ' text, so only one entry is added; adding both would put the
                                    ' same phrase in the list twice.
                                    If sDevice = sDevice2 Then
                                        Try
                                            slDeviceNameStrings.Add(sDevCombo.Trim.ToLower, sDevCombo)
                                            sList1Rule.Append(sDevice)
                                            gGotVRDevices = True
                                        Catch
                                            bHasDupeProb = True
                                            ' dupe devices -- let's skip this one
                                        End Try
                                    Else
                                        ' The two orders are checked for duplicates separately. A
                                        ' clash on one order sets bHasDupeProb but does not stop
                                        ' the other order from being added. The device is not
                                        ' skipped here; it is only kept out of the dimmable list.
                                        Try
                                            slDeviceNameStrings.Add(sDevCombo.Trim.ToLower, sDevCombo)
                                            sList1Rule.Append(sDevice)
                                            gGotVRDevices = True
                                        Catch
                                            bHasDupeProb = True
                                            ' dupe devices -- let's skip this one
                                        End Try
                                        sDevCombo = sLocation1 & IIf(sLocation1 = "", "", " ") & sLocation2 & IIf(sLocation2 = "", "", " ") & sDev1Name
                                        Try
                                            slDeviceNameStrings.Add(sDevCombo.Trim.ToLower, sDevCombo)
                                            sList1Rule.Append(sDevice2)
                                            gGotVRDevices = True
                                        Catch
                                            bHasDupeProb = True
                                            ' dupe devices -- let's skip this one
                                        End Try
                                    End If
                                    ' sDevice and sDevice2 are reused here for the bare location
                                    ' text in each order, with markers removed, for the location12
                                    ' and location21 lists.
                                    sDevice = (sLocation1 & " " & sLocation2).Trim
                                    sDevice2 = (sLocation2 & " " & sLocation1).Trim
                                    sDevice = Replace(sDevice, "?", "")
                                    sDevice2 = Replace(sDevice2, "?", "")
                                    ' add the locations to the final list of options
                                    If sDevice.Trim.ToLower = sDevice2.Trim.ToLower Then
                                        Try
                                            If sDevice.Trim <> "" Then slList12Strings.Add(sDevice.Trim.ToLower, sDevice.Trim)
                                        Catch ex As Exception
                                            ' dupe text...
                                        End Try
                                    Else
                                        Try
                                            If sDevice.Trim <> "" Then slList12Strings.Add(sDevice.Trim.ToLower, sDevice.Trim)
                                        Catch ex As Exception
                                            ' dupe text...
                                        End Try
                                        Try
                                            If sDevice2.Trim <> "" Then slList21Strings.Add(sDevice2.Trim.ToLower, sDevice2.Trim)
                                        Catch ex As Exception
                                            ' dupe text...
                                        End Try
                                    End If
                                End If
                            Else
                                ' With bUseLocation2 off, only location1 and the name form the
                                ' phrase.
                                sDevCombo = sLocation1 & IIf(sLocation1 = "", "", " ") & sDev1Name
                                ' add the location to the final list of options
                                Try
                                    slDeviceNameStrings.Add(sDevCombo.Trim.ToLower, sDevCombo)
                                    sList1Rule.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sDevCombo & "</P>" & vbCrLf)
                                    gGotVRDevices = True
                                Catch
                                    bHasDupeProb = True
                                    ' dupe devices -- let's skip this one
                                End Try
                            End If


                            ' do the same thing for the dimmable devices only

                            ' had to build the commands which may lead to a dupe -- if that is the case don't add to the dim list
                            If .HSCan_Dim And Not bHasDupeProb Then
                                ' The dimmable list repeats the same layout choice for devices
                                ' whose HSCan_Dim is True, but only when no duplicate was seen for
                                ' this device. It has no duplicate check of its own and relies on
                                ' the one above.
                                If SyvoNia.Global_Vars.bUseLocation2 Then
                                    If Global_Vars.bUseLocDrillDown Then
                                        If SyvoNia.Global_Vars.bLocationFirst = True Then
                                            sList2Rule.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sLocation1 & IIf(sLocation1 = "", "", " ") & sLocation2 & IIf(sLocation2 = "", "", " ") & sDev1Name & "</P>" & vbCrLf)
                                            gGotVRDimDevices = True
                                        Else
                                            sList2Rule.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sLocation2 & IIf(sLocation2 = "", "", " ") & sLocation1 & IIf(sLocation1 = "", "", " ") & sDev1Name & "</P>" & vbCrLf)
                                            gGotVRDimDevices = True
                                        End If
                                    Else
                                        ' add the device in both location orders
                                        sDevice = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sLocation2 & IIf(sLocation2 = "", "", " ") & sLocation1 & IIf(sLocation1 = "", "", " ") & sDev1Name & "</P>" & vbCrLf
                                        sDevice2 = "<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sLocation1 & IIf(sLocation1 = "", "", " ") & sLocation2 & IIf(sLocation2 = "", "", " ") & sDev1Name & "</P>" & vbCrLf
                                        ' The same single-entry rule for identical orders applies
                                        ' here as in the all-devices list.
                                        If sDevice = sDevice2 Then
                                            sList2Rule.Append(sDevice)
                                            gGotVRDimDevices = True
                                        Else
                                            sList2Rule.Append(sDevice)
                                            sList2Rule.Append(sDevice2)
                                            gGotVRDimDevices = True
                                        End If
                                    End If
                                Else
                                    ' just add the location1 to the dim list
                                    sList2Rule.Append("<P PROPNAME=""TYPE_STRING"" VALSTR=""DVREF:" & xHSDevice.HSRef.ToString & """>" & sLocation1 & IIf(sLocation1 = "", "", " ") & sDev1Name & "</P>" & vbCrLf)
                                    gGotVRDimDevices = True
                                End If

                            End If
                        End If

                    End With

                End While

            Catch ex As Exception
                ' Errors are only written to the console and nothing is rethrown, so the caller
                ' always receives a string.
                Console.WriteLine("Error in BuildDeviceVoiceCommands error (1), " & ex.Message & ", " & ex.Source)
            End Try
        End If

        ' Closing tags are added unconditionally, but each list rule is copied into sMasterList
        ' only when its flag is set, so an empty <L></L> list is never emitted.
        sList1Rule.Append("</L>" & vbCrLf)
        sList1Rule.Append("</RULE>" & vbCrLf)
        sList2Rule.Append("</L>" & vbCrLf)
        sList2Rule.Append("</RULE>" & vbCrLf)

        ' The on/off block is written only when at least one device phrase was added. The named
        ' list rule is emitted first, followed by top-level rule 90000, which refers to it.
        If gGotVRDevices = True Then
            ' New style for on and off
            sMasterList.Append("" & vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - ON AND OFF RULE -->" & vbCrLf)
            sMasterList.Append(sList1Rule.ToString)
            sMasterList.Append("<RULE ID=""" & 90000 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<L>" & vbCrLf)

            ' There are three sentence shapes: "turn on the kitchen lamp", "turn the kitchen lamp
            ' off" and "kitchen lamp on". The ?the makes the article optional in the first two.
            sMasterList.Append("<P><L><P>turn on</P> <P>turn off</P> <P>shut off</P></L> ?the " & RuleRef(sList1RuleName) & "</P>" & vbCrLf)
            sMasterList.Append("<P><L><P>turn</P> <P>shut</P></L> ?the " & RuleRef(sList1RuleName) & " <L><P>on</P> <P>off</P></L> </P>" & vbCrLf)

            sMasterList.Append("<P>" & RuleRef(sList1RuleName) & " <L><P>on</P> <P>off</P></L> </P>" & vbCrLf)

            sMasterList.Append("</L>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)
        End If

        ' Rule 90001 follows the dimmable list rule. In this version only the dimmable list and
        ' the word percent are required; DimBrightList, ByToList, PlusMinusList, the number and
        ' MoreLessList are each wrapped in OPT.
        If gGotVRDimDevices Then
            ' New style for bright and dark
            sMasterList.Append(sList2Rule.ToString)
            sMasterList.Append("<RULE ID=""" & 90001 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sDevRuleDimString = "<OPT>" & RuleRef("DimBrightList") & " </OPT> " & vbCrLf
            sDevRuleDimString = sDevRuleDimString & "<OPT>the </OPT> " & vbCrLf
            sDevRuleDimString = sDevRuleDimString & RuleRef(sList2RuleName) & " " & vbCrLf
            sDevRuleDimString = sDevRuleDimString & "<OPT>" & RuleRef("ByToList") & " </OPT> " & vbCrLf
            sDevRuleDimString = sDevRuleDimString & "<OPT>" & RuleRef("PlusMinusList") & " </OPT> " & vbCrLf
            ' limit the number to 2 digits also add the word percent here
            sDevRuleDimString = sDevRuleDimString & "<OPT MAX=""2""> " & RuleRef("Num190List") & "</OPT> " & vbCrLf
            sDevRuleDimString = sDevRuleDimString & "percent " & vbCrLf
            sDevRuleDimString = sDevRuleDimString & "<OPT>" & RuleRef("MoreLessList") & " </OPT>" & vbCrLf
            sMasterList.Append(sDevRuleDimString)
            ' BASE_TimeForRule(True) is appended inside the same phrase, after the optional
            ' MoreLessList.
            sMasterList.Append(BASE_TimeForRule(True))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

        End If

        ' Everything from here to the end needs at least one flagged device, and the dimmable
        ' rules inside also need gGotVRDimDevices. Dim entries are only added for devices that
        ' already got a phrase in the first list, so the dim flag never stands alone.
        If gGotVRDevices Then
            ' Power state
            sMasterList.Append("" & vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - STATUS RULES -->" & vbCrLf)

            ' There are three status phrasings, each a separate top-level rule over the
            ' all-devices list: "get the status of the kitchen lamp", "what is the status of the
            ' kitchen lamp" and "check kitchen lamp status".
            sMasterList.Append("<RULE ID=""" & 90061 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>")
            sMasterList.Append("get <OPT>the</OPT> status of <OPT>the</OPT>")
            sMasterList.Append(RuleRef(sList1RuleName))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            sMasterList.Append("<RULE ID=""" & 90062 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>")
            sMasterList.Append("<L><P>check</P><P>what is</P><P>whats</P></L> <OPT>the</OPT> status of <OPT>the</OPT>")
            sMasterList.Append(RuleRef(sList1RuleName))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            sMasterList.Append("<RULE ID=""" & 90063 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>")
            sMasterList.Append("<L><P>check</P><P>what is</P><P>whats</P></L> <OPT>the</OPT> ")
            sMasterList.Append(RuleRef(sList1RuleName))
            sMasterList.Append(" <L><P>at</P><P>status</P></L>")
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            sMasterList.Append("" & vbCrLf & "<!-- ALL LOCATION RULES -->" & vbCrLf)
            ' first put in a set of location rules, this is location 1, device, turn OnOffList, dimmerDim, colorColorBrightness
            sMasterList.Append(BuildLocationsRule(slList1Strings, "Location1Rule", 90051))
            ' now rules for location 2, device, turn OnOffList, dimmerDim, colorColorBrightness
            sMasterList.Append(BuildLocationsRule(slList2Strings, "Location2Rule", 90053))
            ' now rules for location1, location2, device, turn OnOffList, dimmerDim, colorColorBrightness
            sMasterList.Append(BuildLocationsRule(slList12Strings, "Location12Rule", 90055))
            ' now rules for location2, location1, device, turn OnOffList, dimmerDim, colorColorBrightness
            sMasterList.Append(BuildLocationsRule(slList21Strings, "Location21Rule", 90057))

            ' In-time state
            sMasterList.Append("" & vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - IN TIME RULES -->" & vbCrLf)

            ' The first timed rule builds sLocationRule, which rules 90021, 90031 and 90041 reuse
            ' verbatim, so it must be built here before those rules are appended.
            sMasterList.Append("<RULE ID=""" & 90011 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & BASE_TimeInRule() & vbCrLf)
            ' TurnShutList and then OnOffList come before the device, as in "turn off the lamp".
            sLocationRule = RuleRef("TurnShutList") & vbCrLf
            sLocationRule = sLocationRule + RuleRef("OnOffList") + vbCrLf
            sLocationRule = sLocationRule + " <OPT>the </OPT>" + vbCrLf
            sLocationRule = sLocationRule + " " + RuleRef(sList1RuleName) + vbCrLf
            sMasterList.Append(sLocationRule)

            sMasterList.Append(BASE_TimeForRule(True))

            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            sMasterList.Append("<RULE ID=""" & 90012 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & BASE_TimeInRule() & vbCrLf)

            ' sLocationRule2 puts OnOffList after the device, as in "turn the lamp off", and rules
            ' 90022, 90032 and 90042 likewise reuse it.
            sLocationRule2 = RuleRef("TurnShutList") & vbCrLf
            sLocationRule2 = sLocationRule2 & "<OPT>the </OPT> " & vbCrLf
            sLocationRule2 = sLocationRule2 + RuleRef(sList1RuleName) + " " + vbCrLf
            sLocationRule2 = sLocationRule2 & RuleRef("OnOffList") & " " & vbCrLf

            sMasterList.Append(sLocationRule2)
            sMasterList.Append(BASE_TimeForRule(True))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)


            ' generic base rules
            '(without locations, not sure if they should be included.)

            sMasterList.Append("" & vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - BASE RULES -->" & vbCrLf)

            ' The base rules reuse the same phrase bodies without BASE_TimeInRule and pass False
            ' to BASE_TimeForRule.
            sMasterList.Append("<RULE ID=""" & 90021 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sMasterList.Append(sLocationRule)
            sMasterList.Append(BASE_TimeForRule(False))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            sMasterList.Append("<RULE ID=""" & 90022 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sMasterList.Append(sLocationRule2)
            sMasterList.Append(BASE_TimeForRule(False))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            If gGotVRDimDevices Then

                ' In-time state for dimmable devices
                sMasterList.Append("" & vbCrLf & "<!-- ALL DIMMABLE DEVICES MARKED FOR VR - IN TIME DIM RULE -->" & vbCrLf)

                sMasterList.Append("<RULE ID=""" & 90013 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sMasterList.Append("<P>" & BASE_TimeInRule() & vbCrLf)
                ' sDevRuleDimString is rebuilt here with DimBrightList required rather than
                ' optional as in 90001. This version is what rules 90023, 90033 and 90043 reuse.
                sDevRuleDimString = RuleRef("DimBrightList") & vbCrLf
                sDevRuleDimString = sDevRuleDimString + "<OPT>the </OPT> " + vbCrLf
                sDevRuleDimString = sDevRuleDimString + RuleRef(sList2RuleName) + " " + vbCrLf
                sDevRuleDimString = sDevRuleDimString + "<OPT>" & RuleRef("ByToList") & " </OPT> " & vbCrLf
                sDevRuleDimString = sDevRuleDimString + "<OPT>" & RuleRef("PlusMinusList") & " </OPT> " & vbCrLf
                ' limit the number to 2 digits also add the word percent here
                sDevRuleDimString = sDevRuleDimString + "<OPT MAX=""2""> " & RuleRef("Num190List") & "</OPT> " & vbCrLf
                sDevRuleDimString = sDevRuleDimString + "percent " + vbCrLf
                sDevRuleDimString = sDevRuleDimString & "<OPT>" & RuleRef("MoreLessList") & " </OPT>" & vbCrLf
                sMasterList.Append(sDevRuleDimString)
                sMasterList.Append(BASE_TimeForRule(True))
                sMasterList.Append("</P>" & vbCrLf)
                sMasterList.Append("</RULE>" & vbCrLf)

                sMasterList.Append("" & vbCrLf & "<!-- ALL DIMMABLE DEVICES MARKED FOR VR - BASE RULES -->" & vbCrLf)

                sMasterList.Append("<RULE ID=""" & 90023 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sMasterList.Append("<P>" & vbCrLf)
                sMasterList.Append(sDevRuleDimString)
                sMasterList.Append(BASE_TimeForRule(False))
                sMasterList.Append("</P>" & vbCrLf)
                sMasterList.Append("</RULE>" & vbCrLf)
            End If

            ' Future Day of the week state
            sMasterList.Append("" & vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - FUTURE DAY OF THE WEEK RULES -->" & vbCrLf)

            ' The day-of-week rules put BASE_DOWRule and BASE_TimeRule in front of the reused
            ' bodies. Rule 90033 below uses the rebuilt dim body, which exists because it sits
            ' behind the same flag.
            sMasterList.Append("<RULE ID=""" & 90031 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sMasterList.Append(BASE_DOWRule())
            sMasterList.Append(BASE_TimeRule())
            sMasterList.Append(sLocationRule)
            sMasterList.Append(BASE_TimeForRule(True))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            sMasterList.Append("<RULE ID=""" & 90032 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sMasterList.Append(BASE_DOWRule())
            sMasterList.Append(BASE_TimeRule())
            sMasterList.Append(sLocationRule2)
            sMasterList.Append(BASE_TimeForRule(True))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            If gGotVRDimDevices Then
                sMasterList.Append("<RULE ID=""" & 90033 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sMasterList.Append("<P>" & vbCrLf)
                sMasterList.Append(BASE_DOWRule())
                sMasterList.Append(BASE_TimeRule())
                sMasterList.Append(sDevRuleDimString)
                sMasterList.Append(BASE_TimeForRule(True))
                sMasterList.Append("</P>" & vbCrLf)
                sMasterList.Append("</RULE>" & vbCrLf)
            End If

            ' future date state

            sMasterList.Append("" & vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - FUTURE DATE RULES -->" & vbCrLf)

            ' The date rules mirror the day-of-week set, with BASE_CalendarRule in place of
            ' BASE_DOWRule.
            sMasterList.Append("<RULE ID=""" & 90041 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sMasterList.Append(BASE_CalendarRule())
            sMasterList.Append(BASE_TimeRule())
            sMasterList.Append(sLocationRule)
            sMasterList.Append(BASE_TimeForRule(True))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            sMasterList.Append("<RULE ID=""" & 90042 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sMasterList.Append(BASE_CalendarRule())
            sMasterList.Append(BASE_TimeRule())
            sMasterList.Append(sLocationRule2)
            sMasterList.Append(BASE_TimeForRule(True))
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

            If gGotVRDimDevices Then
                sMasterList.Append("<RULE ID=""" & 90043 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                sMasterList.Append("<P>" & vbCrLf)
                sMasterList.Append(BASE_CalendarRule())
                sMasterList.Append(BASE_TimeRule())
                sMasterList.Append(sDevRuleDimString)
                sMasterList.Append(BASE_TimeForRule(True))
                sMasterList.Append("</P>" & vbCrLf)
                sMasterList.Append("</RULE>" & vbCrLf)
            End If

            ' action cancel states

            sMasterList.Append("" & vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - CANCEL FUTURE ACTION RULE -->" & vbCrLf)
            ' Rule 93001 accepts "cancel the delayed action for the kitchen lamp". Every word
            ' between "cancel" and the device is optional, so "cancel kitchen lamp" also matches.
            sMasterList.Append("<RULE ID=""" & 93001 & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sMasterList.Append("<P>" & vbCrLf)
            sMasterList.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> " & vbCrLf)
            sMasterList.Append(RuleRef(sList1RuleName) & " " & vbCrLf)
            sMasterList.Append("</P>" & vbCrLf)
            sMasterList.Append("</RULE>" & vbCrLf)

        End If

        ' The result holds only the sections whose flags were set, and each list rule appears just
        ' before the first top-level rule that refers to it.
        Return sMasterList.ToString

    End Function


End Class
End Namespace

' Control-id decoding and the advanced-mode button of the events page, moved here from 001's
' eventsPageBuilder so that the trigger and action classes reach them.
Imports Scheduler.clsJQuery

Namespace Global.Scheduler

Public Module eventsPageBuilder

        ''' <summary>
        ''' Unknown is 0, so an unset value reads as an unknown reference type.
        ''' </summary>
        Public Enum enumTAG
            Unknown = 0 ' Event ref type is not known (ID).
            Trigger = 1
            [Action] = 2
            Group = 3
            ActionCondition = 4
        End Enum

        ''' <summary>
        ''' Structure EventWebControlInfo
        ''' Holds encoded tag for returning back from IDs, classes on the web page, etc...
        ''' </summary>
        Public Structure EventWebControlInfo
            '''<summary>Action, Trigger, Group </summary>
            Public TrigActGroup As enumTAG

            ''' <summary>Meaning varies (EventTriggerGroupActionID in DB.Groups table, DB.Action table, etc...) </summary>'''
            Public GroupID As Integer

            ''' <summary>TriggerID or ACTION Number</summary>'''
            Public TriggerORActionID As Integer


            ''' <summary>EventTrigger or EventGroup reference for This group or trigger</summary>'''
            Public EventTriggerGroupID As Integer

            ''' <summary>Name of Trigger or Action</summary>'''
            Public Name_or_ID As String

            ''' <summary>Sub number or additional DOM ID info passed on web page</summary>'''
            Public Additional As String

            ''' <summary>EventTrigger Action or Event reference object. Used to build this page from this page.</summary>'''
            Public EvRef As Integer

            ''' <summary>Set to True if the information above is set from decoding this struct from a web page.</summary>'''
            Public Decoded As Boolean

        End Structure

    ''' <summary>
    ''' Splits text on '_' to decode an event page control ID.
    ''' </summary>
    ''' <param name="sIN">txt to check for vaild event page ID</param>
    ''' <returns>Structure</returns>
    ''' <remarks></remarks>
    Public Function Util_Get_Control_Info(sIN As String) As EventWebControlInfo
        Dim Info As EventWebControlInfo
        Info	= New EventWebControlInfo()

        'Sample request: txt.box_activate.201.select.lists.990000.990000.activate_G9000_T9002_990000_990000.add_action_trigger.add_action_trigger
        'Return to this structure for clarity of intent only.
        Info.EventTriggerGroupID	= -1
        Info.GroupID	= -1
        Info.EvRef	= -1
        Info.Name_or_ID	= ""
        Info.TriggerORActionID	= -1
        Info.Decoded	= False
        Info.Additional	= ""
        Info.TrigActGroup	= enumTAG.Unknown

        'if event name has underscores in it, this string is sent simply as event name and no other info is tacked on
        'this detects if it is an event name and returns simply the event name when this is the case
        If StringIsNullOrEmpty(sIN) Then
            Return Info
        ElseIf Not sIN.Contains("_") Then
            Return Info
        End If

        ' Split keeps empty segments, which are skipped below. The first segment is always
        ' Name_or_ID and later ones are read by their leading letter. Example:
        ' "txt.box_G9000_T9002_201" gives Name_or_ID "txt.box", EventTriggerGroupID 9000,
        ' TriggerORActionID 9002, EvRef 201 and TrigActGroup Trigger.
        Dim sParts	= sIN.Split("_"c)
        If sParts Is Nothing Then
            Return Info
        ElseIf sParts.Length < 1 Then
            Return Info
        ElseIf sParts.Length=1 Then     'It's probably a function done direct to an event without a suffix path.
            Info.Name_or_ID	= sParts(0).Trim
            Info.Decoded	= True
            Return Info
        End If


        Dim sNum As String
        For i As Integer = 0 To sParts.Length - 1
            If StringIsNullOrEmpty(sParts(i)) Then Continue For
            If i=0 Then
                Info.Name_or_ID	= sParts(0).Trim
            Else 'created to pass a filter by dev ref syntax in make passive function, etc.
                'Get the Trigger/Action group ID.
                If sParts(i).Trim="ID" Then

                ElseIf sParts(i).Trim.StartsWith("G") Then      'Standard trigger
                    ' Prefix tests run in this order and are case-sensitive. A segment starting
                    ' with capital G, L, T, C, A, Z or P never reaches the numeric or Additional
                    ' branch, and is dropped if the rest is not numeric.
                    sNum	= sParts(i).Substring(1).Trim
                    If IsNumeric(sNum) Then
                        Info.EventTriggerGroupID	= CInt(Val(sNum))
                        Info.TrigActGroup	= enumTAG.Trigger
                    End If
                ElseIf sParts(i).Trim.StartsWith("L") Then      'GroupID to edit group events
                    sNum	= sParts(i).Substring(1).Trim
                    If IsNumeric(sNum) Then
                        Info.GroupID	= CInt(Val(sNum))
                        Info.TrigActGroup	= enumTAG.Group
                    End If
                ElseIf sParts(i).Trim.StartsWith("T") Then      'SubTrigger
                    sNum	= sParts(i).Substring(1).Trim
                    If IsNumeric(sNum) Then
                        ' T, C and A all write TriggerORActionID, so the last one present wins.
                        ' TrigActGroup likewise follows the last recognised prefix.
                        Info.TriggerORActionID	= CInt(Val(sNum))
                        Info.TrigActGroup	= enumTAG.Trigger
                    End If
                ElseIf sParts(i).Trim.StartsWith("C") Then      'SubAction (condition)
                    sNum	= sParts(i).Substring(1).Trim
                    If IsNumeric(sNum) Then
                        Info.TriggerORActionID	= CInt(Val(sNum))
                        Info.TrigActGroup	= enumTAG.ActionCondition
                    End If
                ElseIf sParts(i).Trim.StartsWith("A") Then      'SubAction (action)
                    sNum	= sParts(i).Substring(1).Trim
                    If IsNumeric(sNum) Then
                        Info.TriggerORActionID	= CInt(Val(sNum))
                        Info.TrigActGroup	= enumTAG.Action
                    End If
                ElseIf sParts(i).Trim.StartsWith("Z") Then      'Unused

                ElseIf sParts(i).Trim.StartsWith("P") Then      'Removed from actions

                Else
                    If IsNumeric(sParts(i).Trim) Then
                        ' A bare number becomes EvRef, and later numbers overwrite earlier ones.
                        ' Other text is rejoined with "_" into Additional, e.g. "x_10_my_text"
                        ' gives EvRef 10 and Additional "my_text".
                        Info.EvRef	= CInt(Val(sParts(i).Trim))
                    Else
                        'Might be additional text that is being saved for a control.
                        If String.IsNullOrEmpty(Info.Additional) Then
                            Info.Additional	= sParts(i).Trim
                        Else
                            Info.Additional &= "_"& sParts(i).Trim
                        End If
                    End If
                End If
            End If
        Next

        ' Decoded is True whenever the input held an underscore, even if no segment was
        ' recognised.
        Info.Decoded	= True
        Return Info
    End Function

    ''' <summary>
    ''' Returns one toggle button. Its id records the incoming bAdvanced value, for example
    ''' "AdvancedMode_L" + "5" + "_False" gives "AdvancedMode_L5_False".
    ''' </summary>
    Public Function AddAdvancedButton(ByVal id As String, ByVal bAdvanced As Boolean, ByVal sGroupID As String, ByVal bFromActions As Boolean) As String
        Dim ebutton As jqButton = Nothing

        'action advanced buttons id's are reversed....
        ebutton = New jqButton(id & sGroupID & "_" & bAdvanced.ToString, "", "Events", False)

        ' For actions the flag is inverted after the id is built, so True from actions shows the
        ' basic image and its tooltip.
        If bFromActions Then
            bAdvanced = Not bAdvanced
        End If

        If bAdvanced Then

            ebutton.imagePathNormal = "\images\HomeSeer\ui\advanced.png"

            If bFromActions Then
                ebutton.toolTip = "Advanced Options are Available, Click to Enable"
            Else
                ebutton.toolTip = "Advanced Editing Mode is Enabled"
            End If

        Else
            ebutton.imagePathNormal = "\images\HomeSeer\ui\basic.png"

            ebutton.toolTip = "Standard Editing Mode is Enabled"
        End If


        Return ebutton.Build

    End Function

End Module

End Namespace

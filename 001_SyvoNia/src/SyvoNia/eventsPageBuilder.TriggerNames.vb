' Builds the rows and the jQuery drop list that let the events page pick a trigger or condition,
' then one of its sub-triggers, using either the built-in trigger classes or the plugins held in
' IOobjs. Util_TriggerNameUIStart lists the top-level choices for a trigger type: one row per
' plugin trigger number, or a single row for a built-in type. Util_SubTriggerNames lists the
' sub-triggers of one configured trigger, always headed by a "(Choose Another)" row whose Trigger
' is -1. Util_SubTNUI_To_DropList turns such an array into a drop list and treats that -1 row as
' the placeholder. Plugin exceptions are swallowed, so a failing plugin only loses rows.
#Region "Imports"
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Text.RegularExpressions
#End Region

Namespace SyvoNia

    Partial Public Class eventsPageBuilder
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


#Region "Enum And Structure Variables"

        Friend Enum enumAddButtonsType
            Trigger
            Action
            Events
            GlobalActions
            GlobalConditions
        End Enum

        ''' <summary>
        ''' Values are explicit, so a zeroed value reads as _Undefined.
        ''' </summary>
        Private Enum enumAndOr
            _Undefined = 0
            _If = 1
            _And = 2
            _Or = 3
        End Enum

        Public Enum enumEditButtonMode
            Edit

            NoEdit

            NoButton

            EditTop_Expand

            EditTop_Collapse

        End Enum


        Private Structure strGRef
            Public Ref As Integer
            Public sGroup As String
            Public sGroupID As String
        End Structure



        ''' <summary>
        ''' One row of a trigger chooser. Trigger -1 marks the placeholder row. Plug_Trigger is the
        ''' plugin's 1-based trigger number. SubTrigger is a 1-based sub-trigger index, or 0 for a
        ''' top-level row. PlugIn and PlugInInst stay Nothing for built-in trigger types.
        ''' </summary>
        Public Structure structTNUI
            Public PlugIn As String
            Public PlugInInst As String
            Public Text As String
            Public Trigger As Scheduler.Classes.TRIGGER_TYPE
            Public Plug_Trigger As Integer
            Public SubTrigger As Integer
        End Structure

#End Region

        ''' <summary>
        ''' Action-side counterpart of structTNUI, carrying the same plugin name and instance plus
        ''' the action type and its sub-index.
        ''' </summary>
        Public Structure structANUI
            Public PlugIn As String
            Public PlugInInst As String
            Public Text As String
            Public Action As Scheduler.Classes.ACTION_TYPE
            Public Action_Sub As Integer
        End Structure

        ''' <summary>
        ''' Returns the sub-trigger rows for Trig. Element 0 is always the placeholder, so a result
        ''' of length 1 means there is nothing to choose. Plugin rows come from every loaded holder
        ''' whose name matches tPlug.pi_Name, using tPlug.PlugTriggerType. Built-in rows come from
        ''' Trig itself.
        ''' </summary>
        Friend Shared Function Util_SubTriggerNames(ByRef Trig As Classes.EvTrig_BASE, ByVal ConditionsOnly As Boolean, _
                                                    Optional ByVal AllowGlobalCond As Boolean = False) As structTNUI()
            Dim TNUI As New List(Of structTNUI)
            Dim t As New structTNUI
            ' The -1 values let Util_SubTNUI_To_DropList recognise this row, and give it the
            ' option value "-1".
            t.Text = "(Choose Another)"
            t.Trigger = -1
            t.Plug_Trigger = -1
            t.SubTrigger = -1
            TNUI.Add(t)

            If Trig Is Nothing Then Return TNUI.ToArray

            Dim tPlug As Classes.EvTrig_PLUGIN = Nothing
            ' A plugin trigger that cannot be cast returns only the placeholder, so tPlug is never
            ' Nothing in the plugin branch below.
            If Trig.TriggerType = TRIGGER_TYPE.TRIGGER_PLUGIN Then
                Try
                    tPlug = CType(Trig, Scheduler.Classes.EvTrig_PLUGIN)
                Catch ex As Exception
                    tPlug = Nothing
                End Try
                If tPlug Is Nothing Then Return TNUI.ToArray
            End If

            ' Control triggers never offer sub-triggers.
            If Trig.TriggerType = TRIGGER_TYPE.TRIGGER_CONTROL Then Return TNUI.ToArray
            ' Device and time triggers list sub-triggers only when used as conditions or global
            ' conditions, and variable triggers only as global conditions. Types not named here
            ' fall through unrestricted.
            Select Case Trig.TriggerType
                Case TRIGGER_TYPE.TRIGGER_DEVICE
                    If ConditionsOnly Or AllowGlobalCond Then
                        'Allowed only with TRIGGER_DEVICE as condition
                    Else
                        Return TNUI.ToArray
                    End If
                Case TRIGGER_TYPE.TRIGGER_TIME

                    If ConditionsOnly Or AllowGlobalCond Then
                        'Allowed only with TRIGGER_TIME as condition
                    Else
                        Return TNUI.ToArray
                    End If
                Case TRIGGER_TYPE.TRIGGER_VARIABLE
                    If AllowGlobalCond Then
                        'True
                    Else
                        Return TNUI.ToArray
                    End If
            End Select


            If Trig Is Nothing Then Return TNUI.ToArray
            If Trig.TriggerType = TRIGGER_TYPE.TRIGGER_PLUGIN Then
                ' Plugin rows need the plugin host and at least one loaded plugin holder;
                ' otherwise only the placeholder is returned.
                If gHSPI Is Nothing Then Return TNUI.ToArray
                Dim i As Integer = 0
                If IOobjs Is Nothing Then Return TNUI.ToArray
                If IOobjs.Count < 1 Then Return TNUI.ToArray
                Dim p As AbstractPluginHolder = Nothing
                Dim Cnt As Integer
                For i = 0 To IOobjs.Count - 1
                    p = IOobjs.Values(i)
                    If p Is Nothing Then Continue For
                    If p.HasNoInterface Then Continue For
                    Try
                        ' Only the plugin name is compared here, not the instance, so every
                        ' instance of the plugin contributes rows. The drop-list builder later
                        ' keeps only the matching instance.
                        If p.PluginName.Trim.ToLower <> tPlug.pi_Name.Trim.ToLower Then Continue For

                        If Not p.HasTriggers() Then Continue For
                        ' As a condition, the plugin must report conditions for this particular
                        ' trigger number.
                        If ConditionsOnly And (Not p.HasConditions(tPlug.PlugTriggerType)) Then Continue For

                        ' A plugin that throws while counting is treated as having no
                        ' sub-triggers.
                        Try
                            Cnt = p.SubTriggerCount(tPlug.PlugTriggerType)
                        Catch ex As Exception
                            Cnt = 0
                        End Try

                        If Cnt < 1 Then Continue For

                        ' Sub-triggers are 1-based. The Continue For inside the Try skips only
                        ' this j, so blank names leave gaps, such as indexes 1 and 3 with no 2.
                        For j = 1 To Cnt
                            t = New structTNUI
                            Try
                                t.Text = p.SubTriggerName(tPlug.PlugTriggerType, j)
                                If t.Text Is Nothing Then t.Text = ""
                                If Scheduler.Global_Utils.StringIsNullOrEmpty(t.Text.Trim) Then Continue For
                                t.PlugIn = p.PluginName
                                If t.PlugIn Is Nothing Then t.PlugIn = ""
                                t.PlugInInst = p.InstanceName
                                If t.PlugInInst Is Nothing Then t.PlugInInst = ""
                                t.Trigger = Trig.TriggerType
                                t.Plug_Trigger = tPlug.PlugTriggerType
                                t.SubTrigger = j
                                TNUI.Add(t)

                            Catch ex As Exception

                            End Try

                        Next
                    Catch ex As Exception

                    End Try
                Next
                Return TNUI.ToArray

            Else
                ' Built-in rows keep their 1-based index even when a blank name is skipped, and
                ' their PlugIn fields stay Nothing.
                If Trig.SubTriggerCount > 0 Then
                    For i As Integer = 1 To Trig.SubTriggerCount
                        t = New structTNUI
                        t.Text = Trig.SubTriggerName(i)
                        If Scheduler.Global_Utils.StringIsNullOrEmpty(t.Text) Then Continue For
                        t.Trigger = Trig.TriggerType
                        t.SubTrigger = i
                        TNUI.Add(t)
                    Next
                    Return TNUI.ToArray
                Else
                    Return TNUI.ToArray
                End If
            End If

        End Function

        ''' <summary>
        ''' Renders TNUI as a drop list named DLName, with id "ID_" plus the name. A non-negative
        ''' SubTrigSelected selects the row with that value; otherwise the first row is selected. An
        ''' empty name, an empty array or a missing trigger gives an empty list.
        ''' </summary>
        Private Shared Function Util_SubTNUI_To_DropList(ByRef TNUI As structTNUI(), ByVal DLName As String, ByRef Trig As Classes.EvTrig_BASE, _
                                                        ByVal SubTrigSelected As Integer, ByVal DivUpdateOnChange As String) As clsJQuery.jqDropList


            Dim DL As New clsJQuery.jqDropList(DLName, "Events", True)
            DL.id = "ID_" & DL.name
            If Scheduler.Global_Utils.StringIsNullOrEmpty(DLName) Then Return DL

            If TNUI Is Nothing Then Return DL
            If TNUI.Count < 1 Then Return DL
            If Trig Is Nothing Then Return DL

            Dim SelectLast As Boolean = False
            Dim SelectOne As Boolean = False


            ' Any SubTrigSelected of 0 or more means an existing choice should be reselected.
            If SubTrigSelected < 0 Then
            Else
                SelectLast = True
            End If

            Dim FoundAtLeastOne As Boolean = False
            Dim sPlug As String = ""
            Dim sPlugInst As String = ""
            Dim PlugTrigType As Integer = -1
            ' If the cast fails, sPlug stays empty, and the check below then drops every
            ' non-placeholder row for a plugin trigger.
            If Trig.TriggerType = TRIGGER_TYPE.TRIGGER_PLUGIN Then
                Dim tPlug As Scheduler.Classes.EvTrig_PLUGIN = Nothing
                Try
                    tPlug = CType(Trig, Scheduler.Classes.EvTrig_PLUGIN)
                Catch ex As Exception
                    tPlug = Nothing
                End Try
                If tPlug IsNot Nothing Then
                    sPlug = tPlug.pi_Name
                    If sPlug Is Nothing Then sPlug = ""
                    sPlugInst = tPlug.pi_Instance
                    If sPlugInst Is Nothing Then sPlugInst = ""
                    PlugTrigType = tPlug.PlugTriggerType
                End If
            End If
            Dim s As New List(Of Scheduler.Classes.Pair)
            Dim p As Scheduler.Classes.Pair
            Dim nothingSel As Boolean = False
            For Each item As structTNUI In TNUI
                If Scheduler.Global_Utils.StringIsNullOrEmpty(item.Text) Then Continue For
                p = New Scheduler.Classes.Pair
                ' Only the first row with Trigger -1 is taken as the placeholder. Any later -1 row
                ' goes through the normal filter.
                If item.Trigger = -1 AndAlso nothingSel = False Then
                    p.Name = item.Text.Trim
                    p.Value = item.SubTrigger.ToString
                    s.Add(p)
                    nothingSel = True
                Else
                    If Trig.TriggerType = TRIGGER_TYPE.TRIGGER_PLUGIN Then
                        If String.IsNullOrEmpty(sPlug.Trim) Then Continue For
                        If item.PlugIn Is Nothing Then Continue For
                        If String.IsNullOrEmpty(item.PlugIn.Trim) Then Continue For
                        If item.PlugInInst Is Nothing Then item.PlugInInst = ""
                        ' Plugin rows must match the trigger's plugin name and instance, both
                        ' trimmed and case-insensitive, and its plugin trigger number.
                        If item.PlugIn.Trim.ToLower = sPlug.Trim.ToLower AndAlso _
                                    item.PlugInInst.Trim.ToLower = sPlugInst.Trim.ToLower Then
                            If PlugTrigType = item.Plug_Trigger Then
                                FoundAtLeastOne = True
                                p.Name = item.Text.Trim
                                p.Value = item.SubTrigger.ToString
                                s.Add(p)
                            End If
                        End If
                    Else
                        FoundAtLeastOne = True
                        p.Name = item.Text.Trim
                        p.Value = item.SubTrigger.ToString
                        s.Add(p)
                    End If
                End If
            Next
            ' With only the placeholder left, selection falls back to the first row, so the
            ' placeholder shows.
            If Not FoundAtLeastOne Then SelectLast = False

            Dim i As Integer = 0
            ' Example: rows valued -1, 1 and 2 with SubTrigSelected 2 select the "2" row. If no
            ' row has that value, nothing is marked selected. Values always parse, since each was
            ' built from an Integer.
            For Each item As Scheduler.Classes.Pair In s
                SelectOne = False
                If SelectLast Then
                    If Convert.ToInt32(item.Value) = SubTrigSelected Then SelectOne = True
                Else
                    If i = 0 Then SelectOne = True
                End If
                DL.AddItem(item.Name, item.Value, SelectOne)
                i = i + 1
            Next
            Return DL
        End Function

        ''' <summary>
        ''' Lists the top-level choices for trigger type TT. Unlike Util_SubTriggerNames, it adds no
        ''' placeholder, so an empty array means no choices. Each row has SubTrigger 0, and plugin
        ''' rows carry their trigger number in Plug_Trigger.
        ''' </summary>
        Public Shared Function Util_TriggerNameUIStart(ByVal TT As TRIGGER_TYPE, ByVal ConditionsOnly As Boolean, _
                                                       ByVal GlobalCond As Boolean) As structTNUI()
            Dim ETA As Classes.EvTrig_BASE = Nothing
            Dim cnt As Integer
            Dim TNUI As New List(Of structTNUI)
            ' Values outside TRIGGER_TYPE give an empty array before any trigger is created.
            If ([Enum].IsDefined(GetType(TRIGGER_TYPE), TT) = False) Then Return TNUI.ToArray

            ' Variable triggers are offered only for global conditions.
            If TT = TRIGGER_TYPE.TRIGGER_VARIABLE And Not GlobalCond Then Return TNUI.ToArray

            Try
                ' The created trigger is used only to ask for the type's name and its trigger or
                ' condition support.
                ETA = EventManager.CreateTrigger(TT)
            Catch ex As Exception
                ETA = Nothing
            End Try

            If ETA Is Nothing Then Return TNUI.ToArray
            If TT = TRIGGER_TYPE.TRIGGER_PLUGIN Then
                If gHSPI Is Nothing Then Return TNUI.ToArray
                Dim iii As Integer = 0
                If IOobjs Is Nothing Then Return TNUI.ToArray
                If IOobjs.Count < 1 Then Return TNUI.ToArray
                Dim p As AbstractPluginHolder = Nothing
                Dim t As structTNUI
                For i = 0 To IOobjs.Count - 1
                    p = IOobjs.Values(i)
                    If p Is Nothing Then Continue For
                    If p.HasNoInterface Then Continue For
                    iii = iii + 1
                    Try
                        ' For conditions, HasTriggers is not required; each trigger number is
                        ' checked with HasConditions instead.
                        If ConditionsOnly Then
                            'True
                        Else
                            If Not p.HasTriggers Then Continue For
                        End If

                        Try
                            cnt = p.TriggerCount
                            For xx = 1 To cnt

                                If ConditionsOnly Then
                                    If Not p.HasConditions(xx) Then Continue For
                                End If

                                t = New structTNUI
                                Try
                                    t.Text = p.TriggerName(xx)
                                    t.PlugIn = p.PluginName
                                    ' This writes an empty instance name back onto the holder
                                    ' itself, not just onto the row.
                                    If p.InstanceName Is Nothing Then p.InstanceName = ""
                                    t.PlugInInst = p.InstanceName
                                    t.Trigger = Convert.ToInt32(TT)
                                    t.Plug_Trigger = xx
                                    t.SubTrigger = 0
                                Catch ex As Exception
                                    t.Text = Nothing
                                End Try
                                If Not t.Text Is Nothing Then
                                    If Not String.IsNullOrEmpty(t.Text.Trim) Then TNUI.Add(t)
                                End If

                            Next
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try
                Next
                Return TNUI.ToArray
            Else
                ' A built-in type is listed as a single row, provided it supports conditions
                ' (queried with 0) or triggers, matching the mode.
                If ConditionsOnly Then
                    If Not ETA.HasConditions(0) Then Return TNUI.ToArray
                Else
                    If Not ETA.HasTriggers Then Return TNUI.ToArray
                End If


                Dim t As New structTNUI
                t.Text = ETA.TriggerName
                t.Trigger = Convert.ToInt32(TT)
                t.SubTrigger = 0
                TNUI.Add(t)
                Return TNUI.ToArray
            End If

        End Function

    End Class

End Namespace

' Exposes device status pairs, device graphic pairs and event operations to plug-ins through the
' hsapplication partial class, which serves both the legacy and the SDK controller interfaces.
' Device methods fetch a DeviceClass from DeviceListSync and hand the work to its VSPairs or
' VGPairs. They return False, Nothing, "" or -1 when the ref is below 1, the lookup throws or no
' device is found. Event methods fetch an EventClass from EventManager by name or ref. They toggle
' its DisableEvent misc flag, persist it with DoDBConfigItem and regenerate voice commands when
' the event has a voice trigger. The trigger setters strip leading triggers of the kind they
' replace at group 0, position 0, then add the new trigger, while the group queries convert SDK
' group data to legacy structures.
Option Strict Off
Option Explicit On
Imports System.Linq
Imports System.Text
Imports Scheduler.Classes
Imports SyvoNia
Imports SyvoNia.AlvoTra
Imports HomeSeer.PluginSdk.Devices
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Utility
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Collections.Generic

Namespace Scheduler
Partial Public Class hsapplication
    Inherits ScsService
    Implements HomeSeer.PluginSdk.IHsController, HomeSeerAPI.IHSApplication

#Region "VSVGPairs (ie: Status Pairs) Functions Exposed to Plug-ins"

    ''' <summary>
    ''' Each device method here looks the device up by the key "K" followed by the ref digits, so
    ''' ref 42 is fetched as "K42". A ref below 1 or a failed lookup returns False without touching
    ''' any pair. Otherwise the result is whatever ClearValue reports for this value across all pair
    ''' types.
    ''' </summary>
    Public Function DeviceVSP_ClearAny(ByVal dvRef As Integer, ByVal Value As Double) As Boolean
        ' clears any status pairs with this value, regardless of type
        If dvRef < 1 Then Return False
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return False
        End Try
        If dv Is Nothing Then Return False
        Return dv.VSPairs.ClearValue(Value)
    End Function

    ''' <summary>
    ''' Delegates to ClearBothOnlyValue, so a status-only or control-only pair for the same value is
    ''' left for the sibling methods below.
    ''' </summary>
    Public Function DeviceVSP_ClearBoth(ByVal dvRef As Integer, ByVal Value As Double) As Boolean
        ' clear this status pair that is both, not just it's both part
        If dvRef < 1 Then Return False
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return False
        End Try
        If dv Is Nothing Then Return False
        Return dv.VSPairs.ClearBothOnlyValue(Value)
    End Function

    ''' <summary>
    ''' Follows the same lookup pattern as the other clear methods. Only the control-only pair for
    ''' Value is targeted, through ClearControlOnlyValue.
    ''' </summary>
    Public Function DeviceVSP_ClearControl(ByVal dvRef As Integer, ByVal Value As Double) As Boolean
        ' clear this status pair that is control only, not a both or status only
        If dvRef < 1 Then Return False
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return False
        End Try
        If dv Is Nothing Then Return False
        Return dv.VSPairs.ClearControlOnlyValue(Value)
    End Function

    ''' <summary>
    ''' Status-only counterpart of DeviceVSP_ClearControl. A bad ref and a False from
    ''' ClearStatusOnlyValue both come back as False, so callers cannot tell the two cases apart.
    ''' </summary>
    Public Function DeviceVSP_ClearStatus(ByVal dvRef As Integer, ByVal Value As Double) As Boolean
        ' clear this status pair that is status only, not a both or control only
        If dvRef < 1 Then Return False
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return False
        End Try
        If dv Is Nothing Then Return False
        Return dv.VSPairs.ClearStatusOnlyValue(Value)
    End Function

    ''' <summary>
    ''' Returns Nothing when the ref is below 1, the lookup throws or no device exists. Otherwise
    ''' GetPairByValue picks the pair that matches both Value and VSPType.
    ''' </summary>
    Public Function DeviceVSP_Get(ByVal dvRef As Integer, ByVal Value As Double, ByVal VSPType As HomeSeerAPI.ePairStatusControl) As HomeSeerAPI.VSVGPairs.VSPair
        'VSPType is either Status Only or Control Only
        If dvRef < 1 Then Return Nothing
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return Nothing
        End Try
        If dv Is Nothing Then Return Nothing
        Return dv.VSPairs.GetPairByValue(Value, VSPType)
    End Function

    Public Function DeviceVSP_GetStatus(ByVal dvRef As Integer, ByVal Value As Double, ByVal VSPType As HomeSeerAPI.ePairStatusControl) As String
        'VSPType can be Status or Control; any other value returns both
        If dvRef < 1 Then Return ""
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return ""
        End Try
        If dv Is Nothing Then Return ""
        ' The text is built with the device's own scale text and additional display data, so the
        ' same Value can render differently on two devices.
        If VSPType = HomeSeerAPI.ePairStatusControl.Status Then
            ' status only
            Return dv.VSPairs.GetString(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
        ElseIf VSPType = HomeSeerAPI.ePairStatusControl.Control Then
            ' control only
            Return dv.VSPairs.GetStringControl(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
        Else
            ' status and control
            Dim t As String
            ' Any VSPType other than Status or Control lands here. If the status text for Value is
            ' A and the control text is B, the result is "Status: A, Control: B".
            t = "Status: "
            t += dv.VSPairs.GetString(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
            t += ", Control: "
            t += dv.VSPairs.GetStringControl(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
            Return t
        End If
    End Function

    ''' <summary>
    ''' Returns the array from GetStatusPairs directly. A missing device yields Nothing rather than
    ''' an empty array, so callers must check for Nothing before iterating.
    ''' </summary>
    Public Function DeviceVSP_GetAllStatus(ByVal dvRef As Integer) As HomeSeerAPI.VSVGPairs.VSPair()
        '' gets ALL possible Status pairs
        If dvRef < 1 Then Return Nothing
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return Nothing
        End Try
        If dv Is Nothing Then Return Nothing
        Return dv.VSPairs.GetStatusPairs
    End Function

    Public Function DeviceVSP_PairsProtected(ByVal dvRef As Integer) As Boolean
        If dvRef < 1 Then Return False
        ' always returns false - no vsp is ever protected
        Return False
    End Function

#End Region

#Region "VGPairs Device Graphics related Functions Exposed to Plug-ins"


    ''' <summary>
    ''' Returns whatever SetValue reports. A bad ref or missing device returns False and the pair is
    ''' not stored anywhere.
    ''' </summary>
    Public Function DeviceVGP_AddPair(ByVal dvRef As Integer, ByVal Pair As HomeSeerAPI.VSVGPairs.VGPair) As Boolean
        ' adds or changes a graphic pair
        If dvRef < 1 Then Return False
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return False
        End Try
        If dv Is Nothing Then Return False
        Return dv.VGPairs.SetValue(Pair)
    End Function

    ''' <summary>
    ''' -1 marks a bad ref, a failed lookup or a missing device. This keeps those cases distinct
    ''' from a real device that has 0 graphic pairs.
    ''' </summary>
    Public Function DeviceVGP_Count(ByVal dvRef As Integer) As Integer
        If dvRef < 1 Then Return -1
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return -1
        End Try
        If dv Is Nothing Then Return -1
        Return dv.VGPairs.Count
    End Function

    Public Sub DeviceVGP_ClearAll(ByVal dvRef As Integer, ByVal TrueConfirm As Boolean)
        'Second parameter, when set to true, will clear the device's VGPairs property.
        If dvRef < 1 Then Return
        ' Clearing happens only when the caller passes True explicitly, so a call with False does
        ' nothing.
        If TrueConfirm = False Then Return
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            ' Unlike the functions around it, this Catch does not return. dv stays Nothing and the
            ' check below ends the call, so a lookup error passes without notice.
            dv = Nothing
        End Try
        If dv Is Nothing Then Return
        dv.VGPairs.ClearAll()
    End Sub

    ''' <summary>
    ''' Removes the graphic pair for Value through VGPairs.ClearValue. Status pairs set through the
    ''' VSP methods are not touched.
    ''' </summary>
    Public Function DeviceVGP_Clear(ByVal dvRef As Integer, ByVal Value As Double) As Boolean
        If dvRef < 1 Then Return False
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return False
        End Try
        If dv Is Nothing Then Return False
        Return dv.VGPairs.ClearValue(Value)
    End Function

    ''' <summary>
    ''' Nothing signals a bad ref or no device. A device with no pair for Value gives whatever
    ''' GetPairByValue returns for a miss.
    ''' </summary>
    Public Function DeviceVGP_Get(ByVal dvRef As Integer, ByVal Value As Double) As HomeSeerAPI.VSVGPairs.VGPair
        If dvRef < 1 Then Return Nothing
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return Nothing
        End Try
        If dv Is Nothing Then Return Nothing
        Return dv.VGPairs.GetPairByValue(Value)
    End Function

    ''' <summary>
    ''' Returns the graphic that VGPairs holds for Value. Lookup failures give "".
    ''' </summary>
    Public Function DeviceVGP_GetGraphic(ByVal dvRef As Integer, ByVal Value As Double) As String
        If dvRef < 1 Then Return ""
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return ""
        End Try
        If dv Is Nothing Then Return ""
        Return dv.VGPairs.GetGraphic(Value)
    End Function

    ''' <summary>
    ''' Unlike DeviceVSP_PairsProtected, this reads the actual PairsProtected flag from the device's
    ''' graphic pairs.
    ''' </summary>
    Public Function DeviceVGP_PairsProtected(ByVal dvRef As Integer) As Boolean
        If dvRef < 1 Then Return False
        Dim dv As DeviceClass
        dv = Nothing
        Try
            dv = DeviceListSync(("K" + dvRef.ToString))
        Catch ex As Exception
            dv = Nothing
            Return False
        End Try
        If dv Is Nothing Then Return False
        Return dv.VGPairs.PairsProtected
    End Function

#End Region

    ''' <summary>
    ''' Finds the event by name and sets its DisableEvent misc flag. If the flag is already set, the
    ''' method returns before any save, so repeated calls cause no database write.
    ''' </summary>
    Public Sub DisableEvent(ByVal evname As String)
        Dim EvNameFinal As String = ""
        Dim EVChanged As Boolean = False
        Dim EV As EventClass = Nothing
        Try
            EV = EventManager.GetEvent(evname)
            If EV Is Nothing Then
                Return
            End If
            If EV.MiscCheck(evMISC.DisableEvent) Then
                ' already disabled
                Return
            Else
                EVChanged = True
                EV.Misc_Set(evMISC.DisableEvent)
            End If
        Catch ex As Exception
            ' Lookup or flag errors are logged to the monitor as errors and end the call, leaving
            ' the event unsaved.
            WriteMon("Error", "DisableEvent error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return
        End Try
        ' now, save the event
        If EVChanged = True Then
            ' When the event has a voice trigger, voice commands are regenerated after the flag
            ' change. Then DoDBConfigItem stores the event with its own evRef as the third
            ' argument.
            If EV.HasVoiceTrigger Then
                gSpeech.CreateVoiceCommands()
            End If
            DoDBConfigItem(DBDoWhat.UpdateConfig, EV, EV.evRef)
        End If
    End Sub

    ''' <summary>
    ''' Unlike DisableEvent, this sets the flag and saves even when the event is already disabled,
    ''' and passes 0 instead of evRef to DoDBConfigItem. It also saves before regenerating voice
    ''' commands and has no Try, so lookup exceptions reach the caller.
    ''' </summary>
    Public Sub DisableEventByRef(ByVal evref As Integer) Implements HomeSeerAPI.IHSApplication.DisableEventByRef, HomeSeer.PluginSdk.IHsController.DisableEventByRef
        Dim EV As EventClass = Nothing
        EV = EventManager.GetEvent(evref)
        If EV Is Nothing Then
            Return
        End If
        EV.Misc_Set(evMISC.DisableEvent)

        ' now, save the event
        DoDBConfigItem(DBDoWhat.UpdateConfig, EV, 0)
        If EV.HasVoiceTrigger Then
            gSpeech.CreateVoiceCommands()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors DisableEvent: DisableEvent is cleared only when it is set. The method returns early
    ''' without saving when the event is already enabled or the name is unknown.
    ''' </summary>
    Public Sub EnableEvent(ByVal evname As String)
        Dim EVChanged As Boolean = False
        Dim EV As EventClass = Nothing
        Try
            EV = EventManager.GetEvent(evname)
            If EV Is Nothing Then
                Exit Sub
            End If
            If EV.MiscCheck(evMISC.DisableEvent) Then
                ' currently disabled so enable it
                EVChanged = True
                EV.Misc_Clear(evMISC.DisableEvent)
            Else
                ' already enabled - nothing to change
                Exit Sub
            End If
        Catch ex As Exception
            ' Errors are logged to the monitor and end the call with no save.
            WriteMon("Error", "EnableEvent error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End Try
        ' now, save the event
        If EVChanged = True Then
            If EV.HasVoiceTrigger Then
                gSpeech.CreateVoiceCommands()
            End If
            DoDBConfigItem(DBDoWhat.UpdateConfig, EV, EV.evRef)
        End If
    End Sub

    ''' <summary>
    ''' Clears the flag unconditionally and always saves, passing 0 rather than evRef to
    ''' DoDBConfigItem. Voice commands are regenerated before the save here, the reverse of
    ''' DisableEventByRef.
    ''' </summary>
    Public Sub EnableEventByRef(ByVal evref As Integer) Implements HomeSeerAPI.IHSApplication.EnableEventByRef, HomeSeer.PluginSdk.IHsController.EnableEventByRef
        Dim EV As EventClass = Nothing
        EV = EventManager.GetEvent(evref)
        If EV Is Nothing Then
            Exit Sub
        End If
        EV.Misc_Clear(evMISC.DisableEvent)

        ' now, save the event
        If EV.HasVoiceTrigger Then
            gSpeech.CreateVoiceCommands()
        End If
        DoDBConfigItem(DBDoWhat.UpdateConfig, EV, 0)
    End Sub

    ''' <summary>
    ''' The last two arguments of EncryptData are passed as empty strings. EncryptStringEx is the
    ''' variant that lets the caller supply the third one.
    ''' </summary>
    Public Function EncryptString(ByVal sToEncrypt As String, ByVal sPassword As String) As String
        Return CryptoAPI.EncryptData(sToEncrypt, sPassword, "", "")
    End Function

    Public Function EncryptStringEx(ByVal sToEncrypt As String, ByVal sPassword As String, ByVal KeyModifier As String) As String
        ' A Nothing modifier is turned into an empty string, so EncryptData never receives Nothing
        ' for that argument.
        If KeyModifier Is Nothing Then
            KeyModifier = ""
        End If
        Return CryptoAPI.EncryptData(sToEncrypt, sPassword, KeyModifier, "")
    End Function

    Public Sub EnterCriticalSection() Implements HomeSeerAPI.IHSApplication.EnterCriticalSection

    End Sub

    ''' <summary>
    ''' Gets and sets the plug-in extra data held on an event, addressed by ref.
    ''' </summary>
    Public Property EventPlugExtraData(ByVal evRef As Integer) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Get
            ' Refs below 1, lookup errors and unknown events all read as Nothing.
            If evRef < 1 Then Return Nothing
            Dim EV As EventClass
            EV = Nothing
            Try
                EV = EventManager.GetEvent(evRef)
            Catch ex As Exception
                EV = Nothing
                Return Nothing
            End Try
            If EV Is Nothing Then Return Nothing
            Return EV.PlugExtraData
        End Get
        Set(ByVal value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
            ' The setter returns quietly for bad refs and unknown events, so the caller gets no
            ' signal that nothing was stored.
            If evRef < 1 Then Exit Property
            Dim EV As EventClass
            EV = Nothing
            Try
                EV = EventManager.GetEvent(evRef)
            Catch ex As Exception
                EV = Nothing
            End Try
            If EV Is Nothing Then Exit Property
            ' Storage goes through PlugExtraDataSET, while the getter reads PlugExtraData.
            EV.PlugExtraDataSET = value
        End Set
    End Property

    Public ReadOnly Property EventCount() As Integer Implements HomeSeerAPI.IHSApplication.EventCount, HomeSeer.PluginSdk.IHsController.EventCount
        Get
            ' Under On Error Resume Next, an exception from Count skips the Return and the
            ' property yields 0.
            On Error Resume Next
            Return EventManager.Count
        End Get
    End Property

    ''' <summary>
    ''' There is no Try here, so a lookup exception propagates to the caller. An unknown event reads
    ''' as not enabled.
    ''' </summary>
    Public Function EventEnabled(ByVal evRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.EventEnabled, HomeSeer.PluginSdk.IHsController.EventEnabled
        Dim EV As EventClass = Nothing
        EV = EventManager.GetEvent(evRef)
        If EV Is Nothing Then Return False
        Return Not (EV.MiscCheck(evMISC.DisableEvent))
    End Function

    ''' <summary>
    ''' Returns True when either lookup by name finds the event.
    ''' </summary>
    Public Function EventExists(ByVal event_name As String) As Boolean
        'function that tests if event exists 
        Dim tempEvent As EventClass = Nothing
        Try
            'first, see if it exists by name
            tempEvent = EventManager.GetEvent(event_name)
            'if done, check to see if classes found a valid event
            If tempEvent Is Nothing Then
                'not found yet, so check again
                tempEvent = EventManager.GetEvent(event_name)
                If tempEvent Is Nothing Then
                    'no event found, return False
                    EventExists = False
                    Exit Function
                Else
                    'found on the second lookup
                    EventExists = True
                    Exit Function
                End If
            Else
                'found event by name
                EventExists = True
            End If
        Catch ex As Exception
            WriteMon("Error", "EventExists error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        ' Also reached after the Catch. In that case the error has been logged and EventExists
        ' still holds its default False.
        Return EventExists
    End Function

    ''' <summary>
    ''' Any lookup exception is treated as not found, so this method does not throw for a bad ref.
    ''' </summary>
    Public Function EventExistsByRef(ByVal evRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.EventExistsByRef, HomeSeer.PluginSdk.IHsController.EventExistsByRef
        Dim EV As EventClass = Nothing
        Try
            EV = EventManager.GetEvent(evRef)
        Catch ex As Exception
            EV = Nothing
        End Try
        If EV Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Delegates to Global_Utils.EventName. The SDK interface exposes it as GetEventNameByRef.
    ''' </summary>
    Public Function EventName(ByVal evRef As Integer) As String Implements HomeSeerAPI.IHSApplication.EventName, HomeSeer.PluginSdk.IHsController.GetEventNameByRef
        Return Global_Utils.EventName(evRef)
    End Function

    ''' <summary>
    ''' Returns True only when the DontWriteToEventLog misc flag is set. Bad refs, lookup errors and
    ''' unknown events give False.
    ''' </summary>
    Public Function EventNoLog(ByVal evRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.EventNoLog
        If evRef < 1 Then Return False
        Dim EV As EventClass = Nothing
        Try
            EV = EventManager.GetEvent(evRef)
        Catch ex As Exception
            EV = Nothing
            Return False
        End Try
        If EV Is Nothing Then Return False
        Return EV.MiscCheck(evMISC.DontWriteToEventLog)
    End Function

    Private Function IsEventLoggingEnabledByRefSdk(ByVal evRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.IsEventLoggingEnabledByRef
        ' Unknown events and refs below 1 give False; otherwise True when the event is logged.
        If evRef < 1 OrElse Not EventExistsByRef(evRef) Then Return False
        ' Negates EventNoLog, since that returns True for events kept out of the event log.
        Return Not EventNoLog(evRef)
    End Function

    ''' <summary>
    ''' Gives the event a one-off time trigger, plus a date-day trigger for DT's date when DT
    ''' carries one. Returns False if the event is missing or any step throws, and triggers removed
    ''' before the throw stay removed.
    ''' </summary>
    Public Function EventSetTimeTrigger(ByVal evRef As Integer, ByVal DT As Date) As Boolean Implements HomeSeerAPI.IHSApplication.EventSetTimeTrigger, HomeSeer.PluginSdk.IHsController.EventSetTimeTrigger
        Dim evt As EventClass = Nothing
        Dim Ttime As EvTrig_TIME = Nothing
        Dim tb As EvTrig_BASE = Nothing
        Dim NeedDOTAT As Boolean
        Try
            evt = EventManager.GetEvent(evRef)
        Catch ex As Exception
            evt = Nothing
        End Try
        If evt Is Nothing Then Return False
        ' Year 1, month 1, day 1 is the default Date, read here as time only. For such a DT,
        ' NeedDOTAT is False and only the time trigger is added; any other date part sets it True.
        If DT.Month = 1 And DT.Day = 1 And DT.Year = 1 Then
            NeedDOTAT = False
        Else
            NeedDOTAT = True
        End If
        ' remove any other trigger types
        Try
            ' This repeatedly takes the trigger at group 0, position 0 and removes it while it is
            ' a simple timer or an empty or manual trigger, or a date-day trigger when a date was given. It
            ' stops at the first other type or when nothing is left, so triggers after that point
            ' stay.
            Do
                tb = evt.Triggers.GetOne(0, 0)
                If tb IsNot Nothing Then
                    If tb.TriggerType = TRIGGER_TYPE.TRIG_TIMER_SIMPLE Then
                        evt.Triggers.RemoveAt(0, 0)
                    ElseIf tb.TriggerType = TRIGGER_TYPE.TRIG_NONE Or tb.TriggerType = TRIGGER_TYPE.trigMANUAL Then
                        evt.Triggers.RemoveAt(0, 0)
                    ElseIf tb.TriggerType = TRIGGER_TYPE.TRIG_DATE_DAY And NeedDOTAT Then
                        evt.Triggers.RemoveAt(0, 0)
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            ' An exception here returns False with the triggers removed so far already gone.
            Return False
        End Try
        ' Create a new trigger for this time
        Try
            Ttime = New EvTrig_TIME()
            Ttime.evRef = evt.evRef
            Ttime.TriggerGroupID = 0
            Ttime.TriggerSubType = 1 ' once off
            ' ev_time receives the full DT, date part included, even when a separate date trigger
            ' is also added.
            Ttime.ev_time = DT
            evt.Triggers.Add(Ttime, 0)
            If NeedDOTAT = False Then
                'no date was referenced, only the time
            Else
                ' Create a new trigger for this date
                Dim dtd As EvTrig_DATE_DAY
                ' The date trigger is made through EventManager.CreateTrigger rather than New and
                ' has Condition set True. It is added with second argument 1, while the time
                ' trigger used 0.
                dtd = Global_Vars2.EventManager.CreateTrigger(TRIGGER_TYPE.TRIG_DATE_DAY)
                dtd.TriggerSubType = 1
                dtd.Condition = True
                dtd.AddSingleDate(DT.Date)
                evt.Triggers.Add(dtd, 1)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Replaces leading recurring, empty and manual triggers with one recurring trigger whose
    ''' interval is Frequency. Returns False on a missing event or any exception.
    ''' </summary>
    Public Function EventSetRecurringTrigger(ByVal evRef As Integer, ByVal Frequency As TimeSpan, ByVal Once_Per_Hour As Boolean, ByVal Reference_To_Hour As Boolean) As Boolean Implements HomeSeerAPI.IHSApplication.EventSetRecurringTrigger, HomeSeer.PluginSdk.IHsController.EventSetRecurringTrigger
        Dim evt As EventClass = Nothing
        Dim ETtime As EvTrig_RECURRING = Nothing
        Dim tb As EvTrig_BASE = Nothing
        Try
            evt = EventManager.GetEvent(evRef)
        Catch ex As Exception
            evt = Nothing
        End Try
        If evt Is Nothing Then
            Return False
        End If
        ' remove any other trigger types
        Try
            ' Leading recurring, empty or manual triggers are removed until another type or an empty list
            ' is reached. A time or voice trigger at the front stops the loop and stays in place.
            Do
                tb = evt.Triggers.GetOne(0, 0)
                If tb IsNot Nothing Then
                    If tb.TriggerType = TRIGGER_TYPE.TRIG_RECURRING Then
                        evt.Triggers.RemoveAt(0, 0)
                    ElseIf tb.TriggerType = TRIGGER_TYPE.TRIG_NONE Or tb.TriggerType = TRIGGER_TYPE.trigMANUAL Then
                        evt.Triggers.RemoveAt(0, 0)
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            Return False
        End Try
        ' Create a new trigger for this time
        Try
            ETtime = New EvTrig_RECURRING()
            ETtime.Once_Per_Hour = Once_Per_Hour
            ETtime.Reference_Hour = Reference_To_Hour
            ' Now set the trigger subtype based on the flags.
            If Not Once_Per_Hour And Not Reference_To_Hour Then
                ETtime.TriggerSubType = 1
            ElseIf Not Once_Per_Hour And Reference_To_Hour Then
                ETtime.TriggerSubType = 2
            ElseIf Once_Per_Hour And Reference_To_Hour Then
                ETtime.TriggerSubType = 3
            End If
            ' Frequency is stored as given, with no range check here, so a zero or negative
            ' TimeSpan passes through.
            ETtime.RecurringInterval = Frequency
            ETtime.evRef = evt.evRef
            ETtime.TriggerGroupID = 0
            evt.Triggers.Add(ETtime, 0)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds a voice trigger with command text VR and type VRFor after stripping leading voice,
    ''' empty and manual triggers. Returns False when the event is missing or a step throws.
    ''' </summary>
    Public Function EventSetVRTrigger(ByVal evRef As Integer, ByVal VR As String, ByVal VRFor As HomeSeerAPI.Enums.enumVCMDType) As Boolean
        Dim evt As EventClass = Nothing
        Dim ETvr As EvTrig_VOICE_REC = Nothing
        Dim tb As EvTrig_BASE = Nothing
        Try
            evt = EventManager.GetEvent(evRef)
        Catch ex As Exception
            evt = Nothing
        End Try
        If evt Is Nothing Then
            Return False
        End If
        ' remove any other trigger types
        Try
            ' Only leading voice, empty or manual triggers are removed. Any other trigger type at the
            ' front ends the loop, and the new voice trigger is added alongside it.
            Do
                tb = evt.Triggers.GetOne(0, 0)
                If tb IsNot Nothing Then
                    If tb.TriggerType = TRIGGER_TYPE.TRIG_VR Then
                        evt.Triggers.RemoveAt(0, 0)
                    ElseIf tb.TriggerType = TRIGGER_TYPE.TRIG_NONE Or tb.TriggerType = TRIGGER_TYPE.trigMANUAL Then
                        evt.Triggers.RemoveAt(0, 0)
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            Return False
        End Try
        ' Create a new trigger for this item
        Try
            ETvr = New EvTrig_VOICE_REC()
            ETvr.evRef = evt.evRef
            ETvr.TriggerGroupID = 0
            ETvr.TriggerSubType = 1
            ' VR is not checked here, so whatever text the caller passes, including Nothing, is
            ' stored as the command.
            ETvr.VoiceCommand = VR
            ETvr.VoiceCommandType = VRFor
            evt.Triggers.Add(ETvr, 0)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds a new EventClass, lets DefaultAndAddEvent fill in and register it, and returns its
    ''' evRef. NewEventGetRef does exactly the same.
    ''' </summary>
    Public Function NewEventEx(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer
        Dim evt As EventClass = Nothing
        ' Under On Error Resume Next, a failure in DefaultAndAddEvent is skipped, and whatever
        ' evRef the new EventClass holds at that point is returned.
        On Error Resume Next
        evt = New EventClass()
        DefaultAndAddEvent(evt, Name, Group, sType, True)
        Return evt.evRef
    End Function

    Public Function NewEventGetRef(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer
        Dim evt As EventClass = Nothing
        ' Same flow as NewEventEx: errors are skipped, and the evRef of the constructed event is
        ' returned either way.
        On Error Resume Next
        evt = New EventClass()
        DefaultAndAddEvent(evt, Name, Group, sType, True)
        Return evt.evRef
    End Function


    ''' <summary>
    ''' Fetches the SDK group data through Event_Group_Info_Real and converts it with ToLegacyType
    ''' for legacy callers.
    ''' </summary>
    Function Event_Group_Info(ByVal GroupRef As Integer) As HomeSeerAPI.strEventGroupData Implements HomeSeerAPI.IHSApplication.Event_Group_Info
        Return HomeSeerUtil.PluginLegacyTypeUtil.ToLegacyType(Event_Group_Info_Real(GroupRef))
    End Function

    ''' <summary>
    ''' Converts each SDK group from Event_Group_Info_All_Real one at a time. The result is returned
    ''' as an array in the same order as the source list.
    ''' </summary>
    Function Event_Group_Info_All() As HomeSeerAPI.strEventGroupData() Implements HomeSeerAPI.IHSApplication.Event_Group_Info_All
        Dim r As New List(Of HomeSeerAPI.strEventGroupData)
        Dim groups As List(Of HomeSeer.PluginSdk.Events.EventGroupData) = Event_Group_Info_All_Real()
        For Each g As HomeSeer.PluginSdk.Events.EventGroupData In groups
            r.Add(HomeSeerUtil.PluginLegacyTypeUtil.ToLegacyType(g))
        Next
        Return r.ToArray
    End Function


End Class
End Namespace

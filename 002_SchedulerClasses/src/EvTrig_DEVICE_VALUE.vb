' Holds one device-value trigger or condition for the scheduler's event editor. It stores the
' chosen device, the comparison subtype, a start or single value and a range end with flags saying
' which are set, and a time span for the "has been for" subtypes. BuildUI renders the editing
' HTML, and BuildValueSelectionUI gives the same value choices as a ui_layout object. Posted
' controls come back through ProcessPostUI or the ProcessPost setters, which rewrite that shared
' state. TriggerConfigured validates it, FormatUI describes it, and TriggerTrue tests a value
' change, the last two resolving their bounds through Set_Start_End_Both.
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices
Imports Scheduler.Util.Devices

''' <summary>
''' Marked Serializable, with OptionalField on members added later, so older serialized data without
''' those members still loads. The Newtonsoft attributes on members shape the JSON form. Every
''' EvTrig_BASE member is implemented here so the event engine can handle this trigger like the
''' others.
''' </summary>
<Serializable()> Public Class EvTrig_DEVICE_VALUE
    Implements EvTrig_BASE

    ''' <summary>
    ''' Reference of the watched device, used as the key "K" &amp; ref into
    ''' Global_Lists.DeviceListSL. A posted -2 selects any device and sets AnyDevice. Any other
    ''' posted value below 1 keeps the previous reference. BuildDeviceList offers -1 as its "(Select
    ''' A Device)" placeholder.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public ev_trig_dvRef As Integer

    ''' <summary>
    ''' Duration for the "has been ... for at least/exactly" subtypes. TriggerTrue compares it in
    ''' whole seconds against the time since the device's last change, and ProcessPostUI fills it
    ''' from the Offset picker.
    ''' </summary>
    Public dev_value_time As TimeSpan = New TimeSpan(0)

    ''' <summary>
    ''' True when the device list posted -2; TriggerTrue then accepts every device reference and
    ''' skips loading a device object.
    ''' </summary>
    Public AnyDevice As Boolean = False
    ''' <summary>
    ''' Set when the Operation list picks "any value"; TriggerConfigured and TriggerTrue then accept
    ''' any value. ProcessPostUI clears it at the start of every post, so it only survives when it
    ''' is posted again.
    ''' </summary>
    Public AnyValue As Boolean = False
    ''' <summary>
    ''' True while the user types values into text boxes instead of picking a listed status value.
    ''' It keeps listed items unselected and, in range-capable subtypes, makes Set_Start_End_Both
    ''' require both a start and an end.
    ''' </summary>
    Public CustomValueEntry As Boolean = False
    ''' <summary>
    ''' True when a listed range item (a value prefixed with R) was picked. ValStart then holds the
    ''' range start, and any specific value chosen inside that range is kept in ValEnd_Spec.
    ''' </summary>
    Public RangeStartEndUsed As Boolean = False
    ''' <summary>
    ''' Chosen through the "deviceinvalidvalue" option, which only the subtypes flagged by bVPVRange
    ''' offer. TriggerTrue then matches on the device's invalid flag instead of on a number.
    ''' </summary>
    Public DeviceInvalidValue As Boolean = False

    ''' <summary>
    ''' Tells whether mvarValue_or_Start holds a real choice. The ValStart setter turns it on, so
    ''' code that stores a placeholder through ValStart clears it again on the following line.
    ''' </summary>
    Public ValueStartSet As Boolean = False
    ''' <summary>
    ''' Newtonsoft serializes this public field directly, because the ValStart property is
    ''' JsonIgnore. Field initializers do not run during formatter deserialization, so a stream
    ''' lacking this field leaves it at 0. -9999.9999 equals the value posted by the blank Operation
    ''' item.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public mvarValue_or_Start As Double = -9999.9999 'This stored value needs to be updated as the range start value if it is using a range. Otherwise, the specific value.
    ''' <summary>
    ''' Companion flag for mvarValueEnd_or_Specific, turned on by the ValEnd_Spec setter. Picking a
    ''' different range start clears it, so an old specific value is not carried into the new range.
    ''' </summary>
    Public ValueEndSpecificSet As Boolean = False
    Private mvarValueEnd_or_Specific As Double 'This stored value needs to be updated as the range end value if it is using a range.

    ''' <summary>
    ''' Holds the result of SetUIRangeSpecificValue as stored by BuildUI or BuildValueSelectionUI;
    ''' True means a picked range must be narrowed to one specific value. TriggerConfigured reads
    ''' this stored copy rather than a fresh one, and the TriggerSubType setter resets it to False
    ''' on a subtype change.
    ''' </summary>
    Public UIRangeSpecificValue As Boolean = False
    ''' <summary>
    ''' Set by the SpecificForce checkbox, or by SetSpecificUserForced. It asks for a specific value
    ''' inside a range even when the subtype would accept the whole range.
    ''' </summary>
    Public UIRangeSpecificUserForced As Boolean = False

    ''' <summary>
    ''' Event reference for this trigger, exposed as evRef and passed to EventManager.GetEvent.
    ''' </summary>
    Private mvarRef As Integer
    Private mvarTriggerGroupID As Int16
    ''' <summary>
    ''' Bit flags read and written by Misc, Misc_Set and Misc_Clear; TriggerConfigured keeps the
    ''' TRIGGER_CONFIGURED bit here.
    ''' </summary>
    Private mvarTrigMISC As UInt32
    ''' <summary>
    ''' True when used as a condition rather than a trigger. Several subtypes then render nothing
    ''' and always evaluate False.
    ''' </summary>
    Private mvarCondition As Boolean
    ''' <summary>
    ''' Holds one of the TriggerAction values. It is a public field, but only the TriggerSubType
    ''' setter also resets the mode flags.
    ''' </summary>
    Public mvarTriggerSubType As Integer
    Private mvarMessage As String = ""

    ''' <summary>
    ''' Set whenever an Operation value is posted, and cleared when the blank item (-9999.9999) is
    ''' posted; TriggerConfigured requires it for DEVICE_EQUALS_VAL_2.
    ''' </summary>
    Public mvarOperationSelected As Boolean = False

#Region "Value Range and Support Functions Added 2.8.8.7"

    ''' <summary>
    ''' JsonIgnore because the backing field is serialized itself. The setter marks ValueStartSet on
    ''' every assignment, including placeholders such as -99999.98765, so those callers reset the
    ''' flag after assigning.
    ''' </summary>
    <JsonIgnore>
    Public Property ValStart() As Double
        Get
            Return mvarValue_or_Start
        End Get
        Set(value As Double)
            mvarValue_or_Start = value
            ValueStartSet = True
        End Set
    End Property

    ''' <summary>
    ''' Range end, or the specific value inside a picked range. Unlike ValStart this property is
    ''' serialized, so loading JSON runs the setter and also marks ValueEndSpecificSet.
    ''' TriggerConfigured may assign it from the device's range maximum, which turns the flag on as
    ''' well.
    ''' </summary>
    Public Property ValEnd_Spec As Double
        Get
            Return mvarValueEnd_or_Specific
        End Get
        Set(value As Double)
            mvarValueEnd_or_Specific = value
            ValueEndSpecificSet = True
        End Set
    End Property

#End Region

#Region "Trigger Classes"

    ''' <summary>
    ''' Data-only result of BuildValueSelectionUI. ui_select is the main Operation list and
    ''' ui_select_range holds the specific values inside a chosen range. The textbox members say
    ''' which value boxes to show and their starting numbers, and the checkbox members carry the
    ''' "choose a specific value" box.
    ''' </summary>
    Public Class ui_layout
        Public ui_select As List(Of DVSPair)
        Public ui_select_range As List(Of DVSPair)
        Public ui_textbox_start As Boolean
        Public ui_start_value As Double
        Public ui_textbox_end As Boolean
        Public ui_end_value As Double
        Public ui_checkbox As Boolean
        Public ui_checkbox_checked As Boolean

        ''' <summary>
        ''' Both lists start empty rather than Nothing, so callers can enumerate them even when
        ''' BuildValueSelectionUI returns early.
        ''' </summary>
        Public Sub New()
            ui_select = New List(Of DVSPair)
            ui_select_range = New List(Of DVSPair)
        End Sub

    End Class

#End Region

#Region "Public Routines"

    ''' <summary>
    ''' Normalizes Nothing to an empty string on both read and write, so callers never receive
    ''' Nothing.
    ''' </summary>
    <JsonIgnore>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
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

    ''' <summary>
    ''' Reports conditions as supported, whatever TriggerNumber is.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only an actual change of subtype clears the mode flags, so posting the same subtype again
    ''' keeps the user's selections.
    ''' </summary>
    Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            Return mvarTriggerSubType
        End Get
        Set(value As Integer)
            If value <> mvarTriggerSubType Then 'this will reset some items when the selection of modes is cleared (on the UI)
                ' The stored numbers, AnyValue, AnyDevice and the device reference are not touched
                ' here. Only the flags saying how to read the numbers are reset, so ValStart and
                ' ValEnd_Spec count as unset afterwards.
                CustomValueEntry = False
                RangeStartEndUsed = False
                DeviceInvalidValue = False
                ValueStartSet = False
                ValueEndSpecificSet = False
                UIRangeSpecificValue = False
                UIRangeSpecificUserForced = False
            End If
            mvarTriggerSubType = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed count reported to the host, independent of how many subtypes SubTriggerName names.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            Return 10
        End Get
    End Property

    ''' <summary>
    ''' Passes -1, which SubTriggerName(iSubTrig) reads as "use the current subtype".
    ''' </summary>
    Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return Me.SubTriggerName(-1)
        End Get
    End Property

    ''' <summary>
    ''' Gives the label for a subtype, or for the current one when iSubTrig is negative. Labels
    ''' depend on mvarCondition. The change-based subtypes return an empty string as conditions,
    ''' DEVICE_EQUALS_VAL_2 returns a label only as a condition, and DEVICE_HAS_BEEN_FOR_1 is named
    ''' in both modes. Values matching neither Select block end as an empty string.
    ''' </summary>
    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Dim lngTemp As Integer
            If iSubTrig < 0 Then
                lngTemp = mvarTriggerSubType
            Else
                lngTemp = iSubTrig
            End If

            Select Case lngTemp
                Case Convert.ToInt32(TriggerAction.DEVICE_CHANGES_VAL_TZ)
                    If mvarCondition Then
                        Return ""
                    Else
                        Return "This Device Changes and Becomes..."
                    End If
                Case Convert.ToInt32(TriggerAction.DEVICE_HAS_BEEN_FOR_1)
                    Return "This Device Has Been/For at Least..."
                Case Convert.ToInt32(TriggerAction.DEVICE_HAS_BEEN_FOR_2)
                    If mvarCondition Then
                        Return ""
                    Else
                        Return "This Device Has Been/For Exactly..."
                    End If
                Case Convert.ToInt32(TriggerAction.DEVICE_EQUALS_VAL_2) 'v2.0.0.0
                    If mvarCondition Then
                        Return "This Device Has a Value Equal to..."
                    Else
                        Return ""
                    End If
                Case Convert.ToInt32(TriggerAction.DEVICE_NOT_EQUAL_VAL_2) 'v2.0.0.0
                    If mvarCondition Then
                        Return "This Device Has a Value Not Equal to..."
                    Else
                        Return "This Device Had its Value Set and is Not Equal to..."
                    End If
                Case Convert.ToInt32(TriggerAction.DEVICE_IS_GREATER_VAL_2) 'v2.0.0.0
                    If mvarCondition Then
                        Return "This Device Has a Value Greater Than..."
                    Else
                        Return "This Device Had its Value Set and is Greater Than..."
                    End If
                Case Convert.ToInt32(TriggerAction.DEVICE_IS_LESS_VAL_2) 'v2.0.0.0
                    If mvarCondition Then
                        Return "This Device Has a Value Less Than..."
                    Else
                        Return "This Device Had its Value Set and is Less Than..."
                    End If
                Case Convert.ToInt32(TriggerAction.DEVICE_VALUE_JUST_CHANGED)
                    If mvarCondition Then
                        Return ""
                    Else
                        Return "This Device Has a Value that Just Changed:"
                    End If

            End Select

            ' Second lookup for the two remaining subtypes; the first block returns for every
            ' value it matches, so the two blocks act as one table.
            Select Case lngTemp
                Case Convert.ToInt32(TriggerAction.DEVICE_VALUE_JUST_SET)
                    If mvarCondition Then
                        Return ""
                    Else
                        Return "This Device Had its Value Set to..."
                    End If
                Case Convert.ToInt32(TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE)
                    If mvarCondition Then
                        Return ""
                    Else
                        Return "This Device Just Had its Value Set or Changed."
                    End If
            End Select

            Return ""

        End Get
    End Property

#End Region

    ''' <summary>
    ''' True only for the two "has been for" subtypes, whose TriggerTrue result depends on TimeVal
    ''' and dev_value_time rather than only on the new value.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property IsTimeTrigger As Boolean
        Get
            Select Case mvarTriggerSubType
                Case Convert.ToInt32(TriggerAction.DEVICE_HAS_BEEN_FOR_1), Convert.ToInt32(TriggerAction.DEVICE_HAS_BEEN_FOR_2)
                    'at least, for
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Decides whether enough has been chosen for the current subtype. It returns early, without
    ''' touching iTrigMisc, for a missing device, for a missing Operation on DEVICE_EQUALS_VAL_2,
    ''' and for the cases that need no value. Every other path ends by setting or clearing
    ''' TRIGGER_CONFIGURED to match its result.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured

        Get
            'The trigger is not configured unless a device is selected or the trigger type is ANY DEVICE (-2)

            Dim bTrigConf As Boolean = False
            Dim WithConds As Boolean = False

            Dim cDevice As DeviceClass = Nothing

            If ev_trig_dvRef > 0 Then
                Try
                    cDevice = CType(Global_Lists.DeviceListSL.Item("K" + ev_trig_dvRef.ToString), DeviceClass)
                Catch ex As Exception
                    cDevice = Nothing
                End Try
            End If

            Dim pEvent As EventClass = Nothing
            Try
                pEvent = EventManager.GetEvent(evRef)
            Catch ex As Exception
                pEvent = Nothing
            End Try

            ' Without AnyDevice, a reference that cannot be found in the device list makes the
            ' trigger unconfigured, even if its values are set.
            If Not AnyDevice And cDevice Is Nothing Then Return False

            ' DEVICE_EQUALS_VAL_2 also needs an Operation choice; posting the blank item clears
            ' mvarOperationSelected.
            If mvarTriggerSubType = TriggerAction.DEVICE_EQUALS_VAL_2 Then
                If Not mvarOperationSelected Then Return False
            End If

            ' These two subtypes need no value at all, and JUST_SET and CHANGES_VAL_TZ need none
            ' once AnyValue is chosen.
            If mvarTriggerSubType = TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE Or mvarTriggerSubType = TriggerAction.DEVICE_VALUE_JUST_CHANGED Then
                Return True
            ElseIf mvarTriggerSubType = TriggerAction.DEVICE_VALUE_JUST_SET And AnyValue Then
                Return True
            ElseIf mvarTriggerSubType = TriggerAction.DEVICE_CHANGES_VAL_TZ And AnyValue Then
                Return True
            End If

            ' An invalid/error-state choice is complete on its own, but only for the subtypes that
            ' offer it, the same list that sets bVPVRange in the UI builders.
            Select Case mvarTriggerSubType
                Case TriggerAction.DEVICE_CHANGES_VAL_TZ, TriggerAction.DEVICE_HAS_BEEN_FOR_1, TriggerAction.DEVICE_HAS_BEEN_FOR_2, TriggerAction.DEVICE_VALUE_JUST_SET, TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE
                    If DeviceInvalidValue = True Then
                        Return True
                    End If
            End Select

            ' Specific-value mode: a picked range only counts once a specific value inside it is
            ' stored in ValEnd_Spec; otherwise the single value in ValStart is needed.
            If UIRangeSpecificValue Or UIRangeSpecificUserForced Then
                bTrigConf = True
                If RangeStartEndUsed Then
                    If ValueEndSpecificSet Then
                        bTrigConf = True
                    Else
                        bTrigConf = False
                    End If
                Else
                    'This is a case where a user selects "between" or "together" for the range operation and the range start isn't set yet/doesn't have a value
                    If ValueStartSet Then
                        bTrigConf = True
                    Else
                        bTrigConf = False
                    End If
                    ' RangeStartEndUsed is False inside this branch, so a custom entry counts as
                    ' configured even when ValueStartSet is False.
                    If CustomValueEntry Then
                        If RangeStartEndUsed Then
                            If ValueEndSpecificSet Then
                                bTrigConf = True
                            Else
                                bTrigConf = False
                            End If
                        Else
                            bTrigConf = True
                        End If
                    End If

                End If
            Else
                ' Range mode with a range item picked: both ends must be set. When only the start
                ' is set, the end is filled from the device's own range that contains that start.
                If RangeStartEndUsed = True Then
                    'ok, so it may be a range or it may be a greater or less than trigger (single value selected but range variable determines which result to use)
                    'To be a range, the ValueEndSpecificSet and the VaueStartSet must be true. V end = v start is valid
                    If ValueStartSet Then
                        If ValueEndSpecificSet Then
                            bTrigConf = True
                        Else
                            bTrigConf = False
                            If cDevice IsNot Nothing Then
                                ' Devices with Version 4 or higher are read through
                                ' Converters.ToModernFeature and its StatusGraphics, keyed by
                                ' value; others use the legacy status VSPairs. In both paths,
                                ' assigning ValEnd_Spec also sets ValueEndSpecificSet, so reading
                                ' this property can change stored state.
                                If cDevice.Version >= 4 Then
                                    Dim feature = Converters.ToModernFeature(cDevice)
                                    If feature IsNot Nothing AndAlso feature.StatusGraphics.ContainsValue(ValStart) Then
                                        Dim graphic As StatusGraphic = feature.StatusGraphics.Item(ValStart)
                                        If graphic IsNot Nothing Then
                                            If graphic.IsRange AndAlso Not ValueEndSpecificSet Then
                                                ValEnd_Spec = graphic.RangeMax
                                                bTrigConf = True
                                            End If
                                        End If
                                    End If
                                Else
                                    Dim cVspair As VSVGPairs.VSPair = Nothing
                                    cVspair = cDevice.VSPairs.GetPairByValue(ValStart, HomeSeerAPI.ePairStatusControl.Status)

                                    If cVspair IsNot Nothing Then
                                        If cVspair.PairType = VSVGPairs.VSVGPairType.Range Then
                                            If ValueEndSpecificSet = False Then
                                                ValEnd_Spec = cVspair.RangeEnd
                                                bTrigConf = True
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Else
                        bTrigConf = False
                    End If
                    'ok so at this point, the range values have been set and need to be tested for inequality
                    If ValueStartSet And ValueEndSpecificSet Then
                        ' Accepts start <= end, or a negative start with an end below it.
                        ' Examples: 10 to 20 passes, 20 to 10 fails, and -5 to -10 passes because
                        ' the start is negative and the end is smaller.
                        If (ValStart <= ValEnd_Spec) Or (ValStart < 0 And ValEnd_Spec < ValStart) Then
                            bTrigConf = True
                        Else
                            bTrigConf = False
                        End If
                    Else
                        bTrigConf = False
                    End If
                Else
                    'Ok, so no range selected, single value
                    If ValueStartSet Then
                        bTrigConf = True
                    Else
                        bTrigConf = False
                    End If
                End If
            End If
            ' Mirrors the result into the TRIGGER_CONFIGURED bit of iTrigMisc, so reading this
            ' property has that side effect.
            If bTrigConf Then
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If
            Return bTrigConf
        End Get
    End Property
    Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
        Get
            Return "A Device's Value is..."
        End Get
    End Property
    ''' <summary>
    ''' DefaultValue together with IgnoreAndPopulate lets Newtonsoft omit 0 when writing, and fill
    ''' in 0 when the property is absent while reading.
    ''' </summary>
    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property TriggerGroupID As Int16 Implements EvTrig_BASE.TriggerGroupID
        Get
            TriggerGroupID = mvarTriggerGroupID
        End Get
        Set(value As Int16)
            mvarTriggerGroupID = value
        End Set
    End Property
    Public Property evRef As Integer Implements EvTrig_BASE.evRef
        Get
            evRef = mvarRef
        End Get
        Set(value As Integer)
            mvarRef = value
        End Set
    End Property
    Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_VALUE_CHANGE
        End Get
    End Property

    ''' <summary>
    ''' JsonIgnore, so the misc bits are not in the JSON form; after a JSON load they stay 0 until
    ''' TriggerConfigured or Misc_Set writes them.
    ''' </summary>
    <JsonIgnore>
    Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(value As UInt32)
            mvarTrigMISC = value
        End Set
    End Property
    ''' <summary>
    ''' Uses a bitwise And, so the result is True when any bit of CheckMisc is set, not necessarily
    ''' all of them.
    ''' </summary>
    Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc

        If mvarTrigMISC And CheckMisc Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' ORs the given bits in without touching the others.
    ''' </summary>
    Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        mvarTrigMISC = (mvarTrigMISC Or Misc)
    End Sub
    ''' <summary>
    ''' Clears only the given bits with And Not, leaving the rest as they were.
    ''' </summary>
    Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        mvarTrigMISC = (mvarTrigMISC And Not Misc)
    End Sub

    ''' <summary>
    ''' Renders the editing HTML for the current subtype. It shows a device list, then, once a
    ''' device is stored, a phrase and the value selection from BuildValueSelection; the two "has
    ''' been for" subtypes also get a time picker. UIRangeSpecificValue is refreshed first because
    ''' BuildValueSelection and TriggerConfigured read it. Control ids are a fixed name plus
    ''' sUnique, which ProcessPostUI decodes. Errors are logged and whatever was built so far is
    ''' returned.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI

        Dim s As New System.Text.StringBuilder
        Dim oDD As clsJQuery.jqDropList

        Try

            Select Case mvarTriggerSubType
                Case TriggerAction.DEVICE_CHANGES_VAL_TZ
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                    If mvarCondition Then
                        Return ""
                    Else
                        s.Append(oDD.Build)
                    End If
                    ' Here the value part appears for a real device or for Any Device. The other
                    ' subtypes test ev_trig_dvRef as a Boolean, which is True for any non-zero
                    ' reference, including -1 and -2.
                    If ev_trig_dvRef > 0 Or AnyDevice Then
                        s.Append(" changes and becomes ")
                        'build value selection here
                        s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, True))
                    End If
                Case TriggerAction.DEVICE_HAS_BEEN_FOR_1
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    ' IncludeAny is False here and for DEVICE_HAS_BEEN_FOR_2, so the time-based
                    ' subtypes do not offer Any Device in their list.
                    oDD = BuildDeviceList(sUnique, ev_trig_dvRef, False)
                    s.Append(oDD.Build)
                    If ev_trig_dvRef Then
                        s.Append(" has been ")
                        'build value selection here - false says exclude "any value"
                        s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
                        s.Append(" for at least ")
                        'Build a time selection here
                        Dim oTS As New clsJQuery.jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
                        oTS.showSeconds = True
                        oTS.showDays = True
                        oTS.defaultTimeSpan = dev_value_time
                        oTS.width = 3
                        oTS.submitForm = True
                        s.Append(oTS.Build)
                    End If
                Case TriggerAction.DEVICE_HAS_BEEN_FOR_2
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    oDD = BuildDeviceList(sUnique, ev_trig_dvRef, False)
                    If mvarCondition Then
                        Return ""
                    Else
                        s.Append(oDD.Build)
                    End If
                    If ev_trig_dvRef Then
                        s.Append(" has been ")

                        'build value selection here - false excludes "any value" from the list
                        s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
                        s.Append(" for exactly ")
                        'Build a time selection here
                        Dim oTS As New clsJQuery.jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
                        oTS.showSeconds = If(mvarCondition, False, True)
                        oTS.showDays = True
                        oTS.defaultTimeSpan = dev_value_time
                        oTS.width = 3
                        oTS.submitForm = True
                        s.Append(oTS.Build)
                    End If
                ' AllowAny is True here, so the Operation list offers "any value" for equals,
                ' unlike not-equal, greater and less.
                Case TriggerAction.DEVICE_EQUALS_VAL_2 'v2.0.0.0
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                    s.Append(oDD.Build)
                    If ev_trig_dvRef Then
                        s.Append(" is ")
                        'build value selection here - True: includes the "any value" in the ddl
                        s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, True))
                    End If
                Case TriggerAction.DEVICE_NOT_EQUAL_VAL_2 'v2.0.0.0
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                    s.Append(oDD.Build)
                    If ev_trig_dvRef Then
                        s.Append(" is not equal to ")

                        'build value selection here
                        s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
                    End If
                Case TriggerAction.DEVICE_IS_GREATER_VAL_2 'v2.0.0.0
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                    s.Append(oDD.Build)
                    If ev_trig_dvRef Then
                        s.Append(" is greater than ")
                        'build value selection here
                        s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
                    End If
                Case TriggerAction.DEVICE_IS_LESS_VAL_2 'v2.0.0.0
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                    s.Append(oDD.Build)
                    If ev_trig_dvRef Then
                        s.Append(" is less than ")
                        'build value selection here
                        s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
                    End If

                ' No value selection is rendered, because TriggerTrue fires this subtype on any
                ' difference between the old and new value.
                Case TriggerAction.DEVICE_VALUE_JUST_CHANGED
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    If mvarCondition Then
                        Return ""
                    Else
                        oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                        s.Append(oDD.Build)
                        s.Append(" has a value that just changed.")
                    End If
                Case TriggerAction.DEVICE_VALUE_JUST_SET
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    If mvarCondition Then
                        Return ""
                    Else
                        oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                        s.Append(oDD.Build)
                        If ev_trig_dvRef Then
                            s.Append(" is set to ")
                            'build value selection here
                            'TRUE = ShowAny... 
                            s.Append(BuildValueSelection(sUnique, ev_trig_dvRef, True))
                        End If
                    End If

                Case TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE
                    UIRangeSpecificValue = SetUIRangeSpecificValue()
                    If mvarCondition Then
                        Return ""
                    Else
                        oDD = BuildDeviceList(sUnique, ev_trig_dvRef, True)
                        s.Append(oDD.Build)
                        s.Append(" just had its value set or changed.")
                    End If

                Case Else
                    'just return blank...
                    Return ""
            End Select
        Catch ex As Exception
            WriteMon("Error", "Exception in Device Value trigger/BuildUI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return s.ToString

    End Function

    ''' <summary>
    ''' Maps the subtype to whether a picked range must be narrowed to one specific value. It
    ''' returns True for the two "has been for" subtypes, equals, greater, less and unknown values.
    ''' It returns False for changes-and-becomes, not-equal and the just-set or just-changed
    ''' subtypes, which may match a whole range. Set_Start_End_Both calls it directly; the UI code
    ''' stores the result in UIRangeSpecificValue.
    ''' </summary>
    Private Function SetUIRangeSpecificValue() As Boolean
        Try

            Select Case mvarTriggerSubType
                Case Convert.ToInt32(TriggerAction.DEVICE_CHANGES_VAL_TZ)
                    Return False
                Case Convert.ToInt32(TriggerAction.DEVICE_HAS_BEEN_FOR_1)
                    Return True
                Case Convert.ToInt32(TriggerAction.DEVICE_HAS_BEEN_FOR_2)
                    Return True
                Case Convert.ToInt32(TriggerAction.DEVICE_EQUALS_VAL_2) 'v2.0.0.0
                    Return True
                Case Convert.ToInt32(TriggerAction.DEVICE_NOT_EQUAL_VAL_2) 'v2.0.0.0
                    Return False
                Case Convert.ToInt32(TriggerAction.DEVICE_IS_GREATER_VAL_2) 'v2.0.0.0
                    Return True
                Case Convert.ToInt32(TriggerAction.DEVICE_IS_LESS_VAL_2) 'v2.0.0.0
                    Return True
                Case Convert.ToInt32(TriggerAction.DEVICE_VALUE_JUST_CHANGED)
                    Return False
                Case Convert.ToInt32(TriggerAction.DEVICE_VALUE_JUST_SET)
                    Return False
                Case Convert.ToInt32(TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE)
                    Return False
                Case Else
                    Return True
            End Select
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds the DeviceSelect drop list, which posts on change. Devices go into a SortedList keyed
    ''' by name, underscore and reference, so they appear ordered by name. A duplicate key is
    ''' retried with the reference appended again, and a second failure drops that device. When the
    ''' stored reference is not among the listed devices, a preselected "(Select A Device)" item
    ''' with value -1 is added.
    ''' </summary>
    Private Function BuildDeviceList(sUnique As String, Selected As Integer, IncludeAny As Boolean) As clsJQuery.jqDropList

        Dim ddl As New clsJQuery.jqDropList("DeviceSelect" & sUnique, "Events", True)
        ddl.autoPostBack = True
        ddl.submitForm = True
        ddl.style = "width: 300px"

        Dim bSelectedDevice As Boolean = False
        Dim dv As DeviceClass = Nothing
        Dim dvEnum As clsDeviceEnumeration = Nothing
        Dim colPairs As New SortedList


        Try

            ' When the enumerator request fails, the list comes back with no items at all, not
            ' even the placeholder.
            dvEnum = DV_Request(DeviceList_Request.Get_Enumerator, "")
            If dvEnum Is Nothing Then Return ddl

            Do While dvEnum.Finished = False

                dv = dvEnum.GetNext

                If dv Is Nothing Then Continue Do

                ' Devices carrying this dvMISC bit are left out of the list.
                If dv.dvMISC_Check(CType(131072, HomeSeerAPI.Enums.dvMISC)) = True Then Continue Do 'Skip these

                Dim devPair As Pair = Nothing
                devPair.Name = DeviceName(dv, False, False, False)
                devPair.Value = dv.HSRef.ToString

                ' Devices without a name or reference text cannot be listed.
                If StringIsNullOrEmpty(devPair.Name) Then Continue Do
                If StringIsNullOrEmpty(devPair.Value) Then Continue Do

                Try
                    colPairs.Add(devPair.Name & "_" & devPair.Value, devPair)
                Catch exi As Exception
                    Try
                        colPairs.Add(devPair.Name & "_" & devPair.Value & "_" & devPair.Value, devPair)
                    Catch ex As Exception

                    End Try

                End Try

                'compare to the stored, currently selected device
                If dv.HSRef = Selected Then bSelectedDevice = True

            Loop

            ' -1 and -2 are the two values the post handlers treat specially: -1 keeps the prior
            ' device, and -2 sets AnyDevice.
            If Not bSelectedDevice Then ddl.AddItem("(Select A Device)", "-1", True)
            If IncludeAny Then ddl.AddItem("Any Device", "-2", If(Selected = -2, True, False))

            For iPair As Integer = 0 To colPairs.Count - 1

                Dim devPair As Pair = CType(colPairs.GetByIndex(iPair), Pair)

                Dim bSel As Boolean = False
                ' Matches on reference text, so only the stored device is preselected.
                If bSelectedDevice And devPair.Value = Selected.ToString Then
                    bSel = True
                End If

                ddl.AddItem(devPair.Name, devPair.Value, bSel)

            Next

            Return ddl

        Catch ex As Exception

            WriteMon("Error", "Exception generating device list: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return ddl

        End Try

    End Function

    Public Sub SetDeviceTimeSpan(ts As TimeSpan)
        dev_value_time = ts
    End Sub
    Public Function GetDeviceTimeSpan() As TimeSpan
        Return dev_value_time
    End Function
    ''' <summary>
    ''' Formats dev_value_time for display; if FormatTimeSpan throws, the function returns Nothing.
    ''' </summary>
    Public Function DeviceTimeSpanFormatted() As String
        Try
            Return FormatTimeSpan(dev_value_time, True, True, False)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Setter for callers that use BuildValueSelectionUI instead of posting the SpecificForce
    ''' checkbox.
    ''' </summary>
    Public Sub SetSpecificUserForced(value As Boolean)
        UIRangeSpecificUserForced = value
    End Sub

    ''' <summary>
    ''' Builds the value choices as a ui_layout instead of HTML. It mirrors BuildValueSelection but
    ''' also reads devices with Version 4 or higher through StatusGraphics. Option values match what
    ''' ProcessPostDeviceValue understands: Custom or CustomSelected, anyvalue or anyvalueselected,
    ''' deviceinvalidvalue, R plus a range start, or a plain value. With no device and AllowAny
    ''' False it returns an empty layout; an exception returns Nothing.
    ''' </summary>
    Public Function BuildValueSelectionUI(AllowAny As Boolean) As ui_layout
        Dim oReturn As New ui_layout
        Dim hcDevice As DeviceClass = Nothing
        UIRangeSpecificValue = SetUIRangeSpecificValue()
        If ev_trig_dvRef > 0 Then
            Try
                hcDevice = CType(Global_Lists.DeviceListSL.Item("K" & ev_trig_dvRef.ToString), DeviceClass)
            Catch ex As Exception
                hcDevice = Nothing
            End Try
        End If

        If hcDevice Is Nothing And AllowAny = False Then
            'can't generate a valid selection
            Return oReturn
        End If
        ' Only these subtypes offer the invalid/error-state option, the same list that
        ' TriggerConfigured checks.
        Dim bVPVRange As Boolean = False
        Try
            Select Case mvarTriggerSubType
                Case TriggerAction.DEVICE_CHANGES_VAL_TZ, TriggerAction.DEVICE_HAS_BEEN_FOR_1, TriggerAction.DEVICE_HAS_BEEN_FOR_2, TriggerAction.DEVICE_VALUE_JUST_SET, TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE
                    bVPVRange = True
            End Select


            ' Text boxes replace the value list when there is no device (any device), or when the
            ' device has neither status pairs nor graphic pairs.
            Dim bUseInvalidTXT As Boolean = False
            If hcDevice Is Nothing And AllowAny = True Then
                bUseInvalidTXT = True
            ElseIf hcDevice IsNot Nothing Then
                Dim VPcnt As Integer = hcDevice.VSPairs.CountStatus
                VPcnt += hcDevice.VGPairs.Count
                If VPcnt < 1 Then bUseInvalidTXT = True
            End If

            ' The Selected variants mark the current choice, and posting them back keeps the
            ' stored values. Posting plain Custom clears ValueStartSet and ValueEndSpecificSet.
            ' The label wording depends on whether whole ranges are allowed.
            If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then
                If CustomValueEntry = True Then
                    oReturn.ui_select.Add(New DVSPair("a custom value or value range of", "CustomSelected", True))
                Else
                    oReturn.ui_select.Add(New DVSPair("(Enter a custom value or value range)", "Custom", False))
                End If
            Else
                If CustomValueEntry = True Then
                    oReturn.ui_select.Add(New DVSPair("a custom value of", "CustomSelected", True))
                Else
                    oReturn.ui_select.Add(New DVSPair("(Enter a custom value)", "Custom", False))
                End If
            End If


            ' Posting anyvalue resets the stored numbers to placeholders, while anyvalueselected
            ' only reasserts AnyValue.
            If AllowAny Then
                If AnyValue = True Then
                    oReturn.ui_select.Add(New DVSPair("ANY value", "anyvalueselected", True))
                Else
                    oReturn.ui_select.Add(New DVSPair("(Set to 'Any Value')", "anyvalue", False))
                End If
            End If

            If bVPVRange = True Then
                oReturn.ui_select.Add(New DVSPair("An Invalid or Error State", "deviceinvalidvalue", DeviceInvalidValue))
            End If
            Dim bIsSelected As Boolean = False
            Dim colVPVs As New List(Of DVSPair)
            Dim bShowRangeCheck As Boolean = False

            'get a new list of items, sort it, then use it to create the list
            If hcDevice IsNot Nothing Then
                ' Each status graphic becomes one option. A range graphic uses its label, or a
                ' generated range-of-min-to-max text, with the value R plus RangeMin. A single
                ' graphic uses its own label, else a matching status control's label, else
                ' "Value=n".
                If hcDevice.Version >= 4 Then
                    Dim feature = Converters.ToModernFeature(hcDevice)
                    If feature?.StatusGraphics IsNot Nothing Then
                        For Each graphic As StatusGraphic In feature.StatusGraphics.Values
                            If graphic Is Nothing Then Continue For
                            If graphic.IsRange Then
                                Dim oPair As New DVSPair
                                oPair.Selected = False
                                oPair.Name = If(Not StringIsNullOrEmpty(graphic.Label), graphic.Label, $"A value in range of {graphic.GetLabelForValue(graphic.RangeMin, feature?.AdditionalStatusData?.ToArray())} to {graphic.GetLabelForValue(graphic.RangeMax, feature?.AdditionalStatusData?.ToArray())}")
                                ' A stored start inside this range selects it and turns on
                                ' bShowRangeCheck, which later controls the specific-value
                                ' checkbox and the narrowing list. Custom entry suppresses the
                                ' match.
                                If ValueStartSet And Not CustomValueEntry Then
                                    If graphic.IsValueInRange(ValStart) Then
                                        bShowRangeCheck = True
                                        oPair.Selected = True
                                    End If
                                End If
                                oPair.Value = "R" & graphic.RangeMin.ToString
                                colVPVs.Add(oPair)
                            Else
                                Dim oPair As New DVSPair
                                Dim sLabel As String = ""
                                oPair.Selected = False
                                If Not graphic.TryGetLabelForValue(sLabel, graphic.Value, feature?.AdditionalStatusData?.ToArray()) Then
                                    If Not (feature.StatusControls.ContainsValue(graphic.Value) AndAlso feature.StatusControls.Item(graphic.Value).TryGetLabelForValue(sLabel, graphic.Value, feature?.AdditionalStatusData?.ToArray())) Then
                                        sLabel = $"Value={graphic.Value}"
                                    End If
                                End If
                                If ValueStartSet And Not CustomValueEntry Then
                                    If graphic.IsValueInRange(ValStart) Then
                                        oPair.Selected = True
                                    End If
                                End If
                                oPair.Name = sLabel
                                oPair.Value = graphic.Value.ToString
                                colVPVs.Add(oPair)
                            End If
                        Next
                    End If

                Else
                    'build using legacy status controls
                    If hcDevice.VSPairs IsNot Nothing Then
                        ' Legacy devices get the same options built from status VSPairs, skipping
                        ' pairs whose display text is empty. A range pair is selected when
                        ' ValStart lies in RangeStart..RangeEnd inclusive; a single pair is
                        ' selected only on exact equality.
                        For Each vsPair As HomeSeerAPI.VSVGPairs.VSPair In hcDevice.VSPairs.GetStatusPairs
                            If vsPair Is Nothing Then Continue For
                            If vsPair.PairType = VSVGPairs.VSVGPairType.Range Then
                                bIsSelected = False
                                Dim sRangeTxt As String = vsPair.GetRangePairString(vsPair.RangeStart, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                                Dim sPairVal As String = vsPair.RangeStart.ToString
                                If StringIsNullOrEmpty(sRangeTxt) Then Continue For

                                If ValueStartSet And CustomValueEntry = False Then
                                    If ValStart >= vsPair.RangeStart And ValStart <= vsPair.RangeEnd Then
                                        bShowRangeCheck = True
                                        bIsSelected = True
                                    End If
                                End If

                                Dim oPair As New DVSPair
                                oPair.Name = sRangeTxt
                                oPair.Value = "R" & sPairVal
                                oPair.Selected = bIsSelected
                                colVPVs.Add(oPair)

                            Else
                                bIsSelected = False
                                Dim sPairTxt As String = vsPair.GetPairString(vsPair.Value, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                                Dim sPairVal As String = vsPair.Value.ToString
                                If StringIsNullOrEmpty(sPairTxt) Then Continue For

                                If ValueStartSet And CustomValueEntry = False Then
                                    If vsPair.Value = ValStart Then
                                        bIsSelected = True
                                    End If
                                End If

                                Dim oPair As New DVSPair
                                oPair.Name = sPairTxt
                                oPair.Value = sPairVal
                                oPair.Selected = bIsSelected
                                colVPVs.Add(oPair)

                            End If
                        Next
                    End If
                End If


                ' When any value is active, every listed value is emitted unselected, so only the
                ' ANY item shows as chosen.
                If colVPVs IsNot Nothing Then
                    If colVPVs.Count > 0 Then
                        For Each oPair As DVSPair In colVPVs
                            oReturn.ui_select.Add(New DVSPair(oPair.Name, oPair.Value, If(AllowAny And AnyValue = True, False, oPair.Selected)))
                        Next
                    End If
                End If

            End If

            ' An invalid-state choice needs no further inputs, so the layout stops at the option
            ' list.
            If DeviceInvalidValue = True Then
                Return oReturn
            End If

            ' The checkbox appears only in subtypes that accept whole ranges, and only while a
            ' range item is selected. Its checked state mirrors UIRangeSpecificUserForced.
            If UIRangeSpecificValue = False And bShowRangeCheck = True Then
                oReturn.ui_checkbox = True
                If UIRangeSpecificUserForced = True Then
                    oReturn.ui_checkbox_checked = True
                Else
                    oReturn.ui_checkbox_checked = False
                End If
            End If

            If AnyValue = True Then Return oReturn


            ' Custom entry, or a device with no pairs, shows text boxes. Both placeholder values
            ' display as 0, so a fresh trigger presents 0 rather than -9999.9999.
            If bUseInvalidTXT = True Or CustomValueEntry = True Then

                Dim dStart As Double = ValStart
                Dim dEnd As Double = ValEnd_Spec

                If dStart = -9999.9999 Or dStart = -99999.98765 Then dStart = 0
                If dEnd = -9999.9999 Or dEnd = -99999.98765 Then dEnd = 0

                If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then
                    'A custom value IS a range start/end
                    oReturn.ui_textbox_start = True
                    oReturn.ui_start_value = dStart
                    oReturn.ui_textbox_end = True
                    oReturn.ui_end_value = dEnd
                    Return oReturn
                Else
                    ' Specific mode with a range item picked shows only the end box, because the
                    ' specific value inside the range lives in ValEnd_Spec; that value is shown as
                    ' stored, without the placeholder-to-0 mapping. Otherwise a single start box
                    ' is shown.
                    If bShowRangeCheck = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then
                        oReturn.ui_textbox_end = True
                        oReturn.ui_end_value = ValEnd_Spec
                        Return oReturn
                    Else
                        'single value
                        oReturn.ui_textbox_start = True
                        oReturn.ui_start_value = dStart
                        Return oReturn
                    End If
                End If

            ElseIf bShowRangeCheck = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then
                ' A range item is picked and must be narrowed to one value: build the list of
                ' values in that range, or an end box when the range has too many steps.
                If hcDevice IsNot Nothing Then
                    If hcDevice.Version >= 4 Then
                        Dim feature = Converters.ToModernFeature(hcDevice)
                        Dim graphic As StatusGraphic = Nothing
                        If ValueStartSet Then
                            If feature.StatusGraphics IsNot Nothing Then
                                If feature.StatusGraphics.ContainsValue(ValStart) Then
                                    graphic = feature.StatusGraphics.Item(ValStart)
                                End If
                            End If
                        End If
                        If graphic Is Nothing Or Not graphic.IsRange Then Return oReturn
                        ' One step is one unit of the graphic's last decimal place. Example:
                        ' DecimalPlaces 1 gives an increment of 0.1, so 0 to 100 is 1000 steps and
                        ' gets a text box. DecimalPlaces 0 over 0 to 100 is 100 steps and gets a
                        ' list of 101 values.
                        Dim dblStart As Double = Math.Round(graphic.RangeMin, graphic.TargetRange.DecimalPlaces)
                        Dim dblEnd As Double = Math.Round(graphic.RangeMax, graphic.TargetRange.DecimalPlaces)
                        Dim decimalIncrement As Double = Math.Pow(10, (-1 * graphic.TargetRange.DecimalPlaces))
                        Dim Actual_Disp_Counter As Double = (dblEnd - dblStart) / decimalIncrement
                        ' Over 200 steps only the end box is offered. A start outside the
                        ' graphic's range is moved to RangeMin and then marked unset; the flag
                        ' reset must come after the setter, which turns the flag on.
                        If Actual_Disp_Counter > 200 Then
                            If ValueStartSet Then
                                If (ValStart >= graphic.RangeMin) And (ValStart <= graphic.RangeMax) Then
                                    'value is ok
                                Else
                                    'value was out of bounds. set to the start value in the list
                                    ValStart = graphic.RangeMin
                                    ValueStartSet = False
                                End If
                            End If

                            Dim sEnd As String = ""
                            ' Only the -99999.98765 placeholder leaves ui_end_value at its default
                            ' 0; any other stored end is shown.
                            If Not ValEnd_Spec = -99999.98765 Then sEnd = ValEnd_Spec.ToString

                            oReturn.ui_textbox_end = True
                            If sEnd <> "" Then oReturn.ui_end_value = CDbl(sEnd)

                            Return oReturn
                        End If

                        ' Walks from the rounded minimum to the rounded maximum, adding only
                        ' values that have a non-blank label.
                        Dim decimalValue As Double = dblStart
                        Dim _DisplayVal As String
                        While decimalValue <= dblEnd
                            _DisplayVal = ""
                            If graphic.TryGetLabelForValue(_DisplayVal, decimalValue, feature.AdditionalStatusData?.ToArray()) Then
                                If Not String.IsNullOrWhiteSpace(_DisplayVal) Then
                                    bIsSelected = False
                                    ' With a picked range, the current choice is the specific
                                    ' value in ValEnd_Spec; otherwise it is ValStart. Matching
                                    ' uses a tolerance of a tenth of the increment to absorb
                                    ' floating-point drift.
                                    If RangeStartEndUsed Then
                                        If ValueEndSpecificSet And (Math.Abs(decimalValue - ValEnd_Spec) < (decimalIncrement / 10)) Then
                                            bIsSelected = True
                                        End If
                                    Else
                                        If ValueStartSet And (Math.Abs(decimalValue - ValStart) < (decimalIncrement / 10)) Then
                                            bIsSelected = True
                                        End If
                                    End If
                                    'add the option
                                    oReturn.ui_select_range.Add(New DVSPair(_DisplayVal, decimalValue.ToString, bIsSelected))
                                End If
                            End If
                            decimalValue += decimalIncrement
                            ' Snaps to the end when repeated additions land within a tenth of a
                            ' step. For example, 0.1 steps over 0 to 10 that reach
                            ' 9.99999999999998 still emit exactly 10.
                            If Math.Abs(decimalValue - dblEnd) < decimalIncrement / 10 Then decimalValue = dblEnd
                        End While

                    Else
                        ' Legacy devices: find the first status range pair with display text that
                        ' contains ValStart; if there is none, the layout is returned as built.
                        Dim vPair As VSVGPairs.VSPair = Nothing

                        If hcDevice.VSPairs IsNot Nothing Then
                            For Each vsPair As HomeSeerAPI.VSVGPairs.VSPair In hcDevice.VSPairs.GetStatusPairs
                                If vsPair Is Nothing Then Continue For
                                If vsPair.PairType = VSVGPairs.VSVGPairType.Range Then
                                    Dim sRangeTxt As String = vsPair.GetRangePairString(vsPair.RangeStart, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                                    If StringIsNullOrEmpty(sRangeTxt) Then Continue For

                                    If ValueStartSet = True Then
                                        If ValStart >= vsPair.RangeStart And ValStart <= vsPair.RangeEnd Then
                                            vPair = vsPair
                                            Exit For
                                        End If
                                    End If

                                End If
                            Next

                            If vPair Is Nothing Then
                                Return oReturn
                            End If

                            ' Size of the range in display units: RangeEnd minus RangeStart,
                            ' divided by RangeStatusDivisor when that is non-zero. Example: 0 to
                            ' 100 with divisor 0 gives 100, which is not over 120, so a list is
                            ' built; 0 to 255 gives 255, so only an end box is shown.
                            Dim RangeLow As Double = vPair.RangeEnd - vPair.RangeStart
                            If vPair.RangeStatusDivisor <> 0 Then
                                RangeLow /= vPair.RangeStatusDivisor
                            End If

                            If RangeLow > 120 Then 'if lowrange greater than 120, make a text box. Less than 120, make a list.

                                If ValueStartSet = True Then
                                    If ValStart >= vPair.RangeStart And ValStart <= vPair.RangeEnd Then
                                        '*** VALUE IS OK ***
                                    Else
                                        ValStart = vPair.RangeStart
                                        ValueStartSet = False
                                    End If
                                End If

                                Dim sEnd As String = ""
                                If Not ValEnd_Spec = -99999.98765 Then sEnd = ValEnd_Spec.ToString

                                oReturn.ui_textbox_end = True
                                ' CDbl of an empty string throws, and the exception is ignored,
                                ' leaving ui_end_value at 0 while the end still holds the
                                ' placeholder.
                                Try
                                    oReturn.ui_end_value = CDbl(sEnd)
                                Catch : End Try

                                Return oReturn
                            Else
                                'start the range list here.
                                Dim istart As Double = vPair.RangeStart
                                Dim iend As Double = vPair.RangeEnd
                                ' Steps by 1 from RangeStart to RangeEnd inclusive, skipping
                                ' values the pairs render as blank. The selected entry is the
                                ' stored end when it is set, otherwise the start.
                                For sStep As Double = istart To iend
                                    Dim sString As String = hcDevice.VSPairs.GetString(sStep, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                                    If sString Is Nothing Then sString = ""
                                    If String.IsNullOrEmpty(sString.Trim) Then Continue For

                                    bIsSelected = False

                                    If ValueEndSpecificSet = True Then
                                        If sStep = ValEnd_Spec Then bIsSelected = True
                                    Else
                                        If sStep = ValStart Then bIsSelected = True
                                    End If

                                    oReturn.ui_select_range.Add(New DVSPair(sString, sStep.ToString, bIsSelected))

                                Next

                            End If

                            Return oReturn

                        End If

                    End If

                End If

            End If

            Return oReturn

        Catch ex As Exception
            Console.WriteLine("Exception creating the Value selection UI for the Device Trigger: " & ex.Message)
        End Try
        ' Reached only after an exception, so callers must handle Nothing here, unlike the empty
        ' layout returned for a missing device.
        Return Nothing
    End Function

    ''' <summary>
    ''' HTML counterpart of BuildValueSelectionUI, reading legacy VSPairs only. It builds the
    ''' Operation list with placeholder, custom, any-value, invalid-state and status-pair items.
    ''' Depending on state it adds start and end text boxes, a list of specific values in a picked
    ''' range, or the SpecificForce checkbox, laid out in a table below the list. A fixed message
    ''' replaces the list when a required device is missing, and an error text is returned on
    ''' exception.
    ''' </summary>
    Private Function BuildValueSelection(sUnique As String, dvRef As Integer, AllowAny As Boolean) As String

        Dim hcDevice As DeviceClass = Nothing

        If dvRef > 0 Then
            Try
                hcDevice = CType(Global_Lists.DeviceListSL.Item("K" & dvRef.ToString), DeviceClass)
            Catch ex As Exception
                hcDevice = Nothing
            End Try
        End If

        If hcDevice Is Nothing And AllowAny = False Then
            'can't generate a valid selection
            Return "(No Valid Device Selection)"
        End If
        Dim bVPVRange As Boolean = False

        Try
            Select Case mvarTriggerSubType
                Case TriggerAction.DEVICE_CHANGES_VAL_TZ, TriggerAction.DEVICE_HAS_BEEN_FOR_1, TriggerAction.DEVICE_HAS_BEEN_FOR_2, TriggerAction.DEVICE_VALUE_JUST_SET, TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE
                    bVPVRange = True
            End Select

            Dim bShowRangeCheck As Boolean = False
            Dim bShowRangeEndBox As Boolean = False
            Dim colInfo As New List(Of String)
            Dim sb As New System.Text.StringBuilder

            ' FieldInputStart closes the current cell and row and opens a new left-aligned row and
            ' cell; FieldInputEnd closes the cell, row and table. Inputs wrapped in them appear
            ' under the Operation list, inside the table that sb starts further down.
            Dim FieldInputEnd As String = "</td>" & vbNewLine & "</tr>" & vbNewLine & vbNewLine & "</table>" & vbNewLine & vbNewLine
            Dim FieldInputStart As String = "</td>" & vbNewLine & "</tr>" & vbNewLine & vbNewLine & Web_UI_Util.HTML_StartRow("", "", HTML_Align.LEFT, "", CType(0, HTML_VertAlign)) & vbNewLine & Web_UI_Util.HTML_StartCell("", 1, HTML_Align.LEFT, False, 0, "", CType(0, HTML_VertAlign), 0, "") & vbNewLine

            Dim sSelectionTxt As String = ""
            Dim ddlOperation As clsJQuery.jqDropList

            ' bShowRangeCheck here means "use text boxes": no device with AllowAny, or a device
            ' with no status pairs.
            If hcDevice Is Nothing And AllowAny = True Then
                bShowRangeCheck = True
            ElseIf hcDevice IsNot Nothing Then

                ' Only status pairs are counted, so a device with control pairs alone still gets
                ' text boxes.
                Dim iCnt As Integer = hcDevice.VSPairs.CountStatus

                If iCnt < 1 Then bShowRangeCheck = True

                If iCnt > 0 Then
                    For Each vsPair As HomeSeerAPI.VSVGPairs.VSPair In hcDevice.VSPairs.GetStatusPairs
                        If vsPair Is Nothing Then Continue For

                        If vsPair.PairType = VSVGPairs.VSVGPairType.Range Then
                            If vsPair.ControlStatus = HomeSeerAPI.ePairStatusControl.Control Then
                                Continue For
                            End If


                            bShowRangeEndBox = True
                            sSelectionTxt = vsPair.RangeStart.ToString & " to " & vsPair.RangeEnd.ToString
                            colInfo.Add(sSelectionTxt)
                        End If
                    Next
                End If

            End If

            Dim bInvalidChecked As Boolean = False

            ' The list posts as Operation plus sUnique and is handled by the Operation case of
            ' ProcessPostUI.
            ddlOperation = New clsJQuery.jqDropList("Operation" & sUnique, "Events", True)
            ddlOperation.autoPostBack = True
            ddlOperation.submitForm = True
            ' The blank first item posts -9999.9999, which the post handlers read as "nothing
            ' selected": they clear mvarOperationSelected and ValueStartSet.
            ddlOperation.AddItem(" ", "-9999.9999", True)

            If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then
                If CustomValueEntry = True Then
                    ddlOperation.AddItem("a custom value or value range of", "CustomSelected", True)
                Else
                    ddlOperation.AddItem("(Enter a custom value or value range)", "Custom", False)
                End If
            Else
                If CustomValueEntry = True Then
                    ddlOperation.AddItem("a custom value of", "CustomSelected", True)
                Else
                    ddlOperation.AddItem("(Enter a custom value)", "Custom", False)
                End If
            End If


            If AllowAny Then
                If AnyValue = True Then
                    ddlOperation.AddItem("ANY value", "anyvalueselected", True)
                    bInvalidChecked = True
                Else
                    ddlOperation.AddItem("(Set to 'Any Value')", "anyvalue", False)
                End If
            End If

            If bVPVRange = True Then
                If DeviceInvalidValue = True Then
                    bInvalidChecked = True
                End If
                ddlOperation.AddItem("An Invalid or Error State", "deviceinvalidvalue", DeviceInvalidValue)
            End If

            Dim bIsSelected As Boolean = False
            Dim colVPVs As New List(Of DVSPair)
            Dim bShowRangeCheck2 As Boolean = False

            ' Same listing and selection rules as the legacy branch of BuildValueSelectionUI;
            ' bShowRangeCheck2 records that a listed range contains the stored start.
            If hcDevice IsNot Nothing Then
                If hcDevice.VSPairs IsNot Nothing Then
                    For Each vsPair As HomeSeerAPI.VSVGPairs.VSPair In hcDevice.VSPairs.GetStatusPairs
                        If vsPair Is Nothing Then Continue For
                        If vsPair.PairType = VSVGPairs.VSVGPairType.Range Then
                            bIsSelected = False
                            Dim sRangeTxt As String = vsPair.GetRangePairString(vsPair.RangeStart, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                            Dim sPairVal As String = vsPair.RangeStart.ToString
                            If StringIsNullOrEmpty(sRangeTxt) Then Continue For

                            If ValueStartSet And CustomValueEntry = False Then
                                If ValStart >= vsPair.RangeStart And ValStart <= vsPair.RangeEnd Then
                                    bShowRangeCheck2 = True
                                    bIsSelected = True
                                End If
                            End If

                            Dim oPair As New DVSPair
                            oPair.Name = sRangeTxt
                            oPair.Value = "R" & sPairVal
                            oPair.Selected = bIsSelected
                            If bIsSelected Then
                                bInvalidChecked = True
                            End If
                            colVPVs.Add(oPair)

                        Else
                            bIsSelected = False
                            Dim sPairTxt As String = vsPair.GetPairString(vsPair.Value, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                            Dim sPairVal As String = vsPair.Value.ToString
                            If StringIsNullOrEmpty(sPairTxt) Then Continue For

                            If ValueStartSet And CustomValueEntry = False Then
                                If vsPair.Value = ValStart Then
                                    bIsSelected = True
                                End If
                            End If

                            Dim oPair As New DVSPair
                            oPair.Name = sPairTxt
                            oPair.Value = sPairVal
                            oPair.Selected = bIsSelected
                            If bIsSelected Then bInvalidChecked = True

                            colVPVs.Add(oPair)

                        End If
                    Next
                End If
            End If


            If hcDevice IsNot Nothing Then
                If hcDevice.VSPairs IsNot Nothing Then
                    If colVPVs IsNot Nothing Then
                        If colVPVs.Count > 0 Then
                            For Each oPair As DVSPair In colVPVs
                                ddlOperation.AddItem(oPair.Name, oPair.Value, If(AllowAny And AnyValue = True, False, oPair.Selected))
                            Next
                        End If
                    End If
                End If
            End If

            ' An invalid-state choice returns just the list, and the table markup gathered in sb
            ' is dropped.
            If DeviceInvalidValue = True Then
                Return ddlOperation.Build
            End If

            sb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", CType(0, HTML_TableAlign), -1, -1) & vbNewLine)
            sb.Append(Web_UI_Util.HTML_StartRow("", "", HTML_Align.LEFT, "", CType(0, HTML_VertAlign)) & vbNewLine)
            sb.Append(Web_UI_Util.HTML_StartCell("", 1, HTML_Align.LEFT, True, 0, "", CType(0, HTML_VertAlign), 0, "") & vbNewLine)

            Dim ret As String

            ' The checkbox posts as SpecificForce plus sUnique with "checked" or "unchecked". It
            ' is offered only where the subtype accepts whole ranges and a range item is selected.
            If UIRangeSpecificValue = False And bShowRangeCheck2 = True Then
                Dim chkSpecific As New clsJQuery.jqCheckBox("SpecificForce" & sUnique, "", "Events", True, True)
                If UIRangeSpecificUserForced Then
                    chkSpecific.checked = True
                Else
                    chkSpecific.checked = False
                End If
                ret = chkSpecific.Build & " (Choose a specific value in this range)"
            Else
                ret = ""
            End If

            ' Any value needs no value inputs, so only the list is returned.
            If AnyValue = True Then
                Return ddlOperation.Build
            End If

            ' On the text-box path both placeholders display as 0. Range-capable subtypes get a
            ' from/to pair. Specific mode gets only the end box when a range is picked, else a
            ' single start box. The checkbox text in ret is not added on this path.
            If bShowRangeCheck = True Or CustomValueEntry = True Then

                Dim dStart As Double = ValStart
                Dim dEnd As Double = ValEnd_Spec

                If dStart = -9999.9999 Or dStart = -99999.98765 Then dStart = 0
                If dEnd = -9999.9999 Or dEnd = -99999.98765 Then dEnd = 0

                If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then

                    Dim oFromBox As New clsJQuery.jqTextBox("DeviceValueStart" & sUnique, "text", dStart.ToString, "Events", 8, True)
                    Dim oToBox As New clsJQuery.jqTextBox("DeviceValueEnd" & sUnique, "text", dEnd.ToString, "Events", 8, True)

                    sb.Append(FieldInputStart)
                    sb.Append(oFromBox.Build & " to " & oToBox.Build)
                    sb.Append(FieldInputEnd)

                    Return ddlOperation.Build & sb.ToString

                Else
                    If bShowRangeCheck2 = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then
                        Dim oToBox As New clsJQuery.jqTextBox("DeviceValueEnd" & sUnique, "text", ValEnd_Spec.ToString, "Events", 8, True)

                        Return ddlOperation.Build & (oToBox.Build)
                    Else
                        Dim oFromBox As New clsJQuery.jqTextBox("DeviceValueStart" & sUnique, "text", dStart.ToString, "Events", 8, True)

                        Return ddlOperation.Build & (oFromBox.Build)
                    End If
                End If

            ElseIf bShowRangeCheck2 = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then

                ' A range is picked in specific mode: locate the first status range pair
                ' containing ValStart, exactly as BuildValueSelectionUI does.
                Dim vPair As VSVGPairs.VSPair = Nothing

                If hcDevice IsNot Nothing Then
                    If hcDevice.VSPairs IsNot Nothing Then
                        For Each vsPair As HomeSeerAPI.VSVGPairs.VSPair In hcDevice.VSPairs.GetStatusPairs
                            If vsPair Is Nothing Then Continue For
                            If vsPair.PairType = VSVGPairs.VSVGPairType.Range Then

                                Dim sRangeTxt As String = vsPair.GetRangePairString(vsPair.RangeStart, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                                If StringIsNullOrEmpty(sRangeTxt) Then Continue For

                                If ValueStartSet = True Then
                                    If ValStart >= vsPair.RangeStart And ValStart <= vsPair.RangeEnd Then
                                        vPair = vsPair
                                        Exit For
                                    End If
                                End If

                            End If
                        Next


                        If vPair Is Nothing Then
                            Return ddlOperation.Build
                        End If

                        Dim RangeLow As Double = vPair.RangeEnd - vPair.RangeStart
                        If vPair.RangeStatusDivisor <> 0 Then
                            RangeLow /= vPair.RangeStatusDivisor
                        End If

                        If RangeLow > 120 Then 'if lowrange greater than 120, make a text box. Less than 120, make a list.

                            If ValueStartSet = True Then 'This handles the build when the value was out of range earlier
                                If ValStart >= vPair.RangeStart And ValStart <= vPair.RangeEnd Then
                                    '*** VALUE IS OK ***
                                Else
                                    ValStart = vPair.RangeStart
                                    ValueStartSet = False
                                End If
                            End If

                            ' The end box starts blank while ValEnd_Spec still holds the
                            ' -99999.98765 placeholder.
                            Dim sEnd As String = ""
                            If Not ValEnd_Spec = -99999.98765 Then sEnd = ValEnd_Spec.ToString

                            Dim oToBox As New clsJQuery.jqTextBox("DeviceValueEnd" & sUnique, "text", sEnd, "Events", 8, True)
                            ' A range starting at Integer.MinValue gets a short prompt without
                            ' numeric bounds.
                            If vPair.RangeStart = Integer.MinValue Then
                                sSelectionTxt = "the value is "
                            Else
                                sSelectionTxt = "the value, using values from "
                                sSelectionTxt &= vPair.RangeStart.ToString
                                sSelectionTxt &= " to "
                                sSelectionTxt &= vPair.RangeEnd.ToString
                                sSelectionTxt &= " is "
                            End If

                            sb.Append(FieldInputStart)
                            sb.Append(sSelectionTxt & oToBox.Build)
                            sb.Append(Web_UI_Util.AddNBSP(4) & ret)
                            sb.Append(FieldInputEnd)

                            ' The leading text is placed in front of the Operation list's own
                            ' HTML.
                            Return " a value in the range..." & ddlOperation.Build & sb.ToString

                        Else
                            'start the range list here.
                            Dim ddlVPV As New clsJQuery.jqDropList("DeviceValueEnd" & sUnique, "Events", True)
                            ddlVPV.autoPostBack = True
                            ddlVPV.submitForm = True
                            ' Posts as DeviceValueEnd, and its blank first item posts NOTHING,
                            ' which ProcessPostUI ignores. Only a set ValEnd_Spec selects an entry
                            ' here; there is no fallback to ValStart.
                            ddlVPV.AddItem(" ", "NOTHING", True)

                            Dim istart As Double = vPair.RangeStart
                            Dim iend As Double = vPair.RangeEnd
                            For sStep As Double = istart To iend
                                Dim sString As String = hcDevice.VSPairs.GetString(sStep, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                                If sString Is Nothing Then sString = ""
                                If String.IsNullOrEmpty(sString.Trim) Then Continue For

                                bIsSelected = False

                                If ValueEndSpecificSet = True Then
                                    If sStep = ValEnd_Spec Then bIsSelected = True
                                End If

                                ddlVPV.AddItem(sString, sStep.ToString, bIsSelected)

                            Next

                            sb.Append(FieldInputStart)
                            sb.Append(" and is " & ddlVPV.Build)
                            sb.Append(Web_UI_Util.AddNBSP(4) & ret)
                            sb.Append(FieldInputEnd)

                            Return "in the range..." & ddlOperation.Build & sb.ToString

                        End If

                    End If

                End If

            End If

            ' With nothing to add, the bare list is returned; otherwise the checkbox row is
            ' appended beneath it.
            If ret Is Nothing Then ret = ""

            If String.IsNullOrEmpty(ret.Trim) Then
                Return ddlOperation.Build
            Else
                sb.Append(FieldInputStart)
                sb.Append(ret)
                sb.Append(FieldInputEnd)

                Return ddlOperation.Build & sb.ToString
            End If

        Catch ex As Exception
            Return "Exception creating the Value selection UI for the Device Trigger: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Applies one Operation choice outside a form post, with the same rules as the Operation case
    ''' of ProcessPostUI. It marks an Operation as selected and clears DeviceInvalidValue and
    ''' AnyValue first, so each choice starts from a clean slate. A Nothing sValue throws at the
    ''' first Trim, which is swallowed after those resets.
    ''' </summary>
    Public Sub ProcessPostDeviceValue(sValue As String)
        'sValue may be a value ("2") corresponding to a range selected in the base drop down
        'OR a value from the secondary tie (VSPair range options)
        Try
            mvarOperationSelected = True 'v3.1.7.4 added this flag so the device value trigger can easily add "is equal to" text so it works with is not equal to too

            DeviceInvalidValue = False

            AnyValue = False

            ' Keywords are matched case-insensitively after trimming; anything else is parsed as a
            ' number.
            If sValue.Trim.ToLower = "deviceinvalidvalue" Then
                DeviceInvalidValue = True
            ElseIf sValue.Trim.ToLower = "anyvalue" Then

                'selects any for method where the CV is just if ANY value of the device is selected
                AnyValue = True
                CustomValueEntry = False
                ' Placeholders go through the setters, which mark both values as set, so the flags
                ' are cleared right after. Reversing this order would leave them set.
                ValStart = -99999.98765
                ValEnd_Spec = -99999.98765
                ValueStartSet = False
                ValueEndSpecificSet = False
                RangeStartEndUsed = False

            ElseIf sValue.Trim.ToLower = "anyvalueselected" Then
                ' The Selected form reasserts any value without wiping the stored numbers.
                AnyValue = True
                RangeStartEndUsed = False
            ElseIf sValue.Trim.ToLower = "custom" Then
                'user wants a custom value entry.
                CustomValueEntry = True
                AnyValue = False
                ValueStartSet = False
                ValueEndSpecificSet = False
            ElseIf sValue.Trim.ToLower = "customselected" Then
                'A custom value was selected and it should be displayed as selected
                CustomValueEntry = True
            Else
                ' A blank value changes nothing beyond the resets above.
                If StringIsNullOrEmpty(sValue) Then
                    'Ok, it isn't a for any value selection but no value is selected. Skip processing..

                ElseIf sValue.Trim.ToLower = "-9999.9999" Then
                    'nothing selected, so not a selection
                    mvarOperationSelected = False
                    ' The same assign-then-reset order keeps ValueStartSet False.
                    ValStart = -9999.9999
                    ValueStartSet = False

                ElseIf sValue.Trim.StartsWith("R") Then
                    'Handling a range selection
                    Dim priorValue As Double = ValStart

                    CustomValueEntry = False
                    AnyValue = False
                    RangeStartEndUsed = True

                    Dim bValFail As Boolean = False
                    Dim dTemp As Double
                    Try
                        ' Val reads the leading number and gives 0 for text that does not start
                        ' with one, so "R50" gives a start of 50 and "Rxyz" gives 0. A thrown
                        ' exception keeps the previous ValStart.
                        dTemp = Val(sValue.Trim.Substring(1))
                    Catch ex As Exception
                        bValFail = True
                    End Try

                    If bValFail = False Then
                        ValStart = dTemp
                    End If

                    ' Posting the same range again keeps ValueEndSpecificSet, so a chosen specific
                    ' value survives. Picking another range, such as R50 after R0, clears it.
                    If ValStart = priorValue Then
                        'this was the value previously selected
                    Else
                        'this is a new selection
                        ValueEndSpecificSet = False
                    End If

                Else

                    'Handling an exact value selection
                    AnyValue = False
                    ' Exact value: handled like a range pick, except RangeStartEndUsed is cleared
                    ' so ValStart is compared as a single value.
                    Dim dTemp As Double
                    Dim priorValue As Double = ValStart

                    CustomValueEntry = False
                    RangeStartEndUsed = False

                    Dim bValFail As Boolean = False
                    Try
                        dTemp = Val(sValue.Trim)
                    Catch ex As Exception
                        bValFail = True
                    End Try

                    If bValFail = False Then
                        ValStart = dTemp
                    End If

                    If ValStart = priorValue Then
                        'this was the value previously selected
                    Else
                        'this is a new selection
                        ValueEndSpecificSet = False
                    End If

                End If
            End If
        Catch : End Try

    End Sub

    ''' <summary>
    ''' Applies a device choice outside a form post, with the same rules as the DeviceSelect case of
    ''' ProcessPostUI. -2 selects any device. Any other value below 1 keeps the previous device,
    ''' including unparsable text (Val gives 0) and overflow (caught, becomes -1).
    ''' </summary>
    Public Sub ProcessPostSelectDevice(sValue As String)
        Try
            Dim priorValue As Integer = ev_trig_dvRef

            Try
                ev_trig_dvRef = CInt(Val(sValue.Trim))
            Catch
                ev_trig_dvRef = -1
            End Try

            If ev_trig_dvRef = -2 Then
                AnyDevice = True
            Else
                AnyDevice = False
                If ev_trig_dvRef < 1 Then ev_trig_dvRef = priorValue
            End If

            ' A different device, or a switch to or from -2, invalidates the stored values. They
            ' return to the -99999.98765 placeholder with all value flags cleared, the flags reset
            ' after the setters. DeviceInvalidValue and AnyValue are left as they were.
            If ev_trig_dvRef <> priorValue Then
                CustomValueEntry = False
                ValStart = -99999.98765
                ValEnd_Spec = -99999.98765
                ValueStartSet = False
                ValueEndSpecificSet = False
                RangeStartEndUsed = False

            End If

        Catch : End Try

    End Sub

    ''' <summary>
    ''' Parses the form post in Data and updates state, returning error text, or an empty string
    ''' when no error occurred. Keys are decoded by eventsPageBuilder.Util_Get_Control_Info, and
    ''' only controls whose group and trigger IDs match this trigger are applied. They are applied
    ''' in the order they appear, so a DeviceSelect change after an Operation value in the same post
    ''' resets that value. Unexpected exceptions end the loop silently.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""

        Dim reEdit As System.Collections.Specialized.NameValueCollection
        Dim errors As New StringBuilder
        Dim key As String 'ctrl
        Dim value As String 'value
        Dim r As eventsPageBuilder.EventWebControlInfo

        Dim sTime As String = "" 'a timespan for time difference value... only found on device value since that is the only place it is captured..

        Dim bTimeFound As Boolean = False

        ' Cleared before parsing, so AnyValue ends True only when this post carries anyvalue or
        ' anyvalueselected.
        AnyValue = False

        Try

            ' ParseQueryString decodes the URL-encoded pairs; a repeated key comes back as one
            ' entry with its values joined by commas.
            reEdit = System.Web.HttpUtility.ParseQueryString(Data)

            If reEdit Is Nothing Then Return errors.ToString
            If reEdit.Count < 1 Then Return errors.ToString

            For ItemIndex As Integer = 0 To reEdit.Count - 1

                key = reEdit.GetKey(ItemIndex)
                value = reEdit.Item(key).Trim


                If StringIsNullOrEmpty(key) Then Continue For
                ' Companion _name fields and the id key carry no trigger setting.
                If key.EndsWith("_name") Then Continue For
                If key.Trim = "id" Then Continue For
                r = eventsPageBuilder.Util_Get_Control_Info(key.Trim)

                If r.Decoded Then

                    If r.EventTriggerGroupID = mvarTriggerGroupID And r.TriggerORActionID = TriggerID Then
                        Select Case r.Name_or_ID
                            ' Only the text is kept here; it is parsed once after the loop, so the
                            ' last Offset seen wins.
                            Case "Offset"
                                If r.EventTriggerGroupID = mvarTriggerGroupID And r.TriggerORActionID = TriggerID Then
                                    'turn this value into a usable timespan
                                    If Not StringIsNullOrEmpty(value) Then
                                        sTime = value.Trim
                                        bTimeFound = True
                                    End If
                                End If
                            ' Same device rules as ProcessPostSelectDevice.
                            Case "DeviceSelect"
                                Dim priorValue As Integer = ev_trig_dvRef
                                Try
                                    ev_trig_dvRef = CInt(Val(value.Trim))
                                Catch
                                    ev_trig_dvRef = -1
                                End Try

                                If ev_trig_dvRef = -2 Then
                                    AnyDevice = True
                                Else
                                    AnyDevice = False
                                    If ev_trig_dvRef < 1 Then ev_trig_dvRef = priorValue
                                End If

                                If ev_trig_dvRef <> priorValue Then
                                    CustomValueEntry = False
                                    ValStart = -99999.98765
                                    ValEnd_Spec = -99999.98765
                                    ValueStartSet = False
                                    ValueEndSpecificSet = False
                                    RangeStartEndUsed = False

                                End If

                            ' Same value rules as ProcessPostDeviceValue, except that AnyValue was
                            ' cleared once for the whole post instead of per value.
                            Case "Operation"
                                mvarOperationSelected = True 'v3.1.7.4 added this flag so the device value trigger can easily add "is equal to" text so it works with is not equal to too

                                DeviceInvalidValue = False

                                If value.Trim.ToLower = "deviceinvalidvalue" Then
                                    DeviceInvalidValue = True
                                ElseIf value.Trim.ToLower = "anyvalue" Then

                                    'selects any for method where the CV is just if ANY value of the device is selected
                                    AnyValue = True
                                    CustomValueEntry = False
                                    ValStart = -99999.98765
                                    ValEnd_Spec = -99999.98765
                                    ValueStartSet = False
                                    ValueEndSpecificSet = False
                                    RangeStartEndUsed = False

                                ElseIf value.Trim.ToLower = "anyvalueselected" Then
                                    AnyValue = True
                                    RangeStartEndUsed = False
                                ElseIf value.Trim.ToLower = "custom" Then
                                    'user wants a custom value entry.
                                    CustomValueEntry = True
                                    AnyValue = False
                                    ValueStartSet = False
                                    ValueEndSpecificSet = False
                                ElseIf value.Trim.ToLower = "customselected" Then
                                    'A custom value was selected and it should be displayed as selected
                                    CustomValueEntry = True
                                Else
                                    If StringIsNullOrEmpty(value) Then
                                        'Ok, it isn't a for any value selection but no value is selected. Skip processing..

                                    ElseIf value.Trim.ToLower = "-9999.9999" Then
                                        'nothing selected, so not a selection
                                        mvarOperationSelected = False
                                        ValStart = -9999.9999
                                        ValueStartSet = False

                                    ElseIf value.Trim.StartsWith("R") Then
                                        'Handling a range selection
                                        Dim priorValue As Double = ValStart

                                        CustomValueEntry = False
                                        AnyValue = False
                                        RangeStartEndUsed = True

                                        Dim bValFail As Boolean = False
                                        Dim dTemp As Double
                                        Try
                                            dTemp = Val(value.Trim.Substring(1))
                                        Catch ex As Exception
                                            bValFail = True
                                        End Try

                                        If bValFail = False Then
                                            ValStart = dTemp
                                        End If

                                        If ValStart = priorValue Then
                                            'this was the value previously selected
                                        Else
                                            'this is a new selection
                                            ValueEndSpecificSet = False
                                        End If

                                    Else

                                        'Handling an exact value selection
                                        Dim dTemp As Double
                                        Dim priorValue As Double = ValStart

                                        CustomValueEntry = False
                                        RangeStartEndUsed = False

                                        Dim bValFail As Boolean = False
                                        Try
                                            dTemp = Val(value.Trim)
                                        Catch ex As Exception
                                            bValFail = True
                                        End Try

                                        If bValFail = False Then
                                            ValStart = dTemp
                                        End If

                                        If ValStart = priorValue Then
                                            'this was the value previously selected
                                        Else
                                            'this is a new selection
                                            ValueEndSpecificSet = False
                                        End If

                                    End If
                                End If
                            ' Any other value leaves UIRangeSpecificUserForced unchanged.
                            Case "SpecificForce"
                                If value.Trim.ToLower = "checked" Then
                                    UIRangeSpecificUserForced = True
                                ElseIf value.Trim.ToLower = "unchecked" Then
                                    UIRangeSpecificUserForced = False
                                End If

                            ' A start text box or a range item. An R prefix marks a range start,
                            ' as in the Operation case. Unlike that case, a plain number here does
                            ' not clear CustomValueEntry, so custom entry stays on while the user
                            ' types values.
                            Case "DeviceValueStart" 'Contained in a range of values coming back
                                If StringIsNullOrEmpty(value) Then
                                    'Let's hope this was intended as the zero setting...
                                ElseIf value.Trim.StartsWith("R") Then
                                    'Handling a range selection
                                    Dim priorValue As Double = ValStart

                                    CustomValueEntry = False
                                    AnyValue = False
                                    RangeStartEndUsed = True

                                    Dim bValFail As Boolean = False
                                    Dim dTemp As Double
                                    Try
                                        dTemp = Val(value.Trim.Substring(1))
                                    Catch ex As Exception
                                        bValFail = True
                                    End Try

                                    If bValFail = False Then
                                        ValStart = dTemp
                                    End If

                                    If ValStart = priorValue Then
                                        'this was the value previously selected
                                    Else
                                        'this is a new selection
                                        ValueEndSpecificSet = False
                                    End If

                                Else
                                    Dim priorValue As Double = ValStart
                                    'This value is the device's exact value
                                    RangeStartEndUsed = False

                                    Dim bValFail As Boolean = False
                                    Dim dTemp As Double
                                    Try
                                        dTemp = Val(value.Trim)
                                    Catch ex As Exception
                                        bValFail = True
                                    End Try

                                    If bValFail = False Then
                                        ValStart = dTemp
                                    End If

                                    If ValStart = priorValue Then
                                        'this was the value previously selected
                                    Else
                                        'this is a new selection
                                        ValueEndSpecificSet = False
                                    End If

                                End If

                            Case "DeviceValueEnd" 'Contained in a range of values coming back (last value)
                                ' An empty end box, or the blank list item (NOTHING), leaves ValEnd_Spec as it was.
                                If StringIsNullOrEmpty(value) OrElse value.Trim.ToUpper = "NOTHING" Then
                                    'Let's hope this was intended as the zero setting...
                                Else
                                    Dim dTemp As Double
                                    Dim bValFail As Boolean = False
                                    Try
                                        dTemp = Val(value.Trim)
                                    Catch ex As Exception
                                        bValFail = True
                                    End Try

                                    'Handling a range final value
                                    If bValFail = False Then
                                        ' Assigning through ValEnd_Spec marks ValueEndSpecificSet.
                                        ' Non-numeric text parses as 0 through Val, which then
                                        ' counts as a set end.
                                        ValEnd_Spec = dTemp
                                    End If

                                End If

                        End Select


                    End If
                End If
            Next

            'We will check the last time only and set the time back in now.
            If bTimeFound = True And StringIsNullOrEmpty(sTime) = False Then
                Try
                    ' TryParse writes straight into dev_value_time, so a malformed entry leaves it
                    ' at TimeSpan.Zero and also returns the message. Example: "00:05:00" gives
                    ' five minutes, and "1.02:00:00" gives one day and two hours.
                    If Not TimeSpan.TryParse(sTime, dev_value_time) Then
                        errors.Append("Time value of " & sTime & " is not formatted properly.")
                    End If

                Catch ex As Exception
                    'just return the error
                    errors.Append("Exception parsing the value entered (" & sTime & "): " & ex.Message)
                End Try
            End If
            bTimeFound = False

        Catch

        End Try

        Return errors.ToString


    End Function

    ''' <summary>
    ''' Builds the read-only sentence shown for the saved trigger: device name, subtype phrase,
    ''' values and, for "has been for", the formatted time. Values come from Set_Start_End_Both and
    ''' are replaced by the device's status labels where one exists, falling back to the number.
    ''' Condition mode returns empty text for the change-based subtypes, and an exception returns
    ''' what was built so far.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI

        Dim sb As New System.Text.StringBuilder

        Dim hcDevice As DeviceClass = Nothing

        Dim sDeviceName As String = ""

        Try
            If ev_trig_dvRef < 1 Then
                'no device selected yet (start of trigger creation)
            Else
                hcDevice = CType(Global_Lists.DeviceListSL("K" & ev_trig_dvRef.ToString), DeviceClass)
            End If
        Catch ex As Exception
            hcDevice = Nothing
        End Try


        ' -2 shows Any Device; any other missing device, including a trigger with no device chosen
        ' yet, shows the error text.
        If hcDevice Is Nothing Then
            If ev_trig_dvRef = -2 Then
                sDeviceName = Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & "Any Device</font>"
            Else
                sDeviceName = Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Device Not Found)</font>"
            End If
        Else
            sDeviceName = Web_UI_Util.HTML_Font("", "", "event_Txt_Option") & DeviceName(hcDevice, True, False, False) & "</font>"
        End If

        Dim sStartVal As String = ""
        Dim sEndVal As String = ""
        Dim sVal As String = ""
        Dim dblStart As Double
        Dim dblEnd As Double
        Dim BothSet As Boolean
        Dim Result As Boolean = False

        ' Invalid-state triggers skip the bounds entirely; when the bounds are incomplete (Result
        ' False), both value texts stay empty.
        If Not DeviceInvalidValue Then
            Set_Start_End_Both(dblStart, dblEnd, BothSet, Result)
            If Result Then
                If BothSet Then
                    sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & dblStart.ToString & "</font>"
                    sEndVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & dblEnd.ToString & "</font>"
                Else
                    sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & dblStart.ToString & "</font>"
                End If
            End If
        End If

        If hcDevice IsNot Nothing Then
            ' Devices with Version 4 or higher take labels from StatusGraphics first and then
            ' StatusControls, keyed by the exact value. Without a match, the numeric text from
            ' above is kept.
            If hcDevice.Version >= 4 Then
                Dim feature = Converters.ToModernFeature(hcDevice)
                If BothSet Then 'both values are set OR a custom value is selected and has a range of values
                    If feature?.StatusGraphics IsNot Nothing AndAlso feature.StatusGraphics.ContainsValue(dblStart) AndAlso feature.StatusGraphics.Item(dblStart).TryGetLabelForValue(sVal, dblStart, feature.AdditionalStatusData?.ToArray()) Then
                        sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"
                    ElseIf feature?.StatusControls IsNot Nothing AndAlso feature.StatusControls.ContainsValue(dblStart) AndAlso feature.StatusControls.Item(dblStart).TryGetLabelForValue(sVal, dblStart, feature.AdditionalStatusData?.ToArray()) Then
                        sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"
                    End If

                    If feature?.StatusGraphics IsNot Nothing AndAlso feature.StatusGraphics.ContainsValue(dblEnd) AndAlso feature.StatusGraphics.Item(dblEnd).TryGetLabelForValue(sVal, dblEnd, feature.AdditionalStatusData?.ToArray()) Then
                        sEndVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"
                    ElseIf feature?.StatusControls IsNot Nothing AndAlso feature.StatusControls.ContainsValue(dblEnd) AndAlso feature.StatusControls.Item(dblEnd).TryGetLabelForValue(sVal, dblEnd, feature.AdditionalStatusData?.ToArray()) Then
                        sEndVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"
                    End If

                Else 'Only First Set
                    If feature?.StatusGraphics IsNot Nothing AndAlso feature.StatusGraphics.ContainsValue(dblStart) AndAlso feature.StatusGraphics.Item(dblStart).TryGetLabelForValue(sVal, dblStart, feature.AdditionalStatusData?.ToArray()) Then
                        sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"
                    ElseIf feature?.StatusControls IsNot Nothing AndAlso feature.StatusControls.ContainsValue(dblStart) AndAlso feature.StatusControls.Item(dblStart).TryGetLabelForValue(sVal, dblStart, feature.AdditionalStatusData?.ToArray()) Then
                        sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"
                    End If

                    sEndVal = ""
                End If
            Else
                Dim StatusPairs As Integer

                If hcDevice.VSPairs Is Nothing Then
                    StatusPairs = 0
                Else
                    StatusPairs = hcDevice.VSPairs.CountStatus
                End If

                ' Legacy labels come from VSPairs.GetString, and the number itself is used when
                ' the label is blank. Devices without status pairs keep the numeric text.
                If StatusPairs > 0 Then

                    If BothSet Then 'both values are set OR a custom value is selected and has a range of values
                        sVal = hcDevice.VSPairs.GetString(dblStart, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                        If sVal Is Nothing Then sVal = ""
                        If String.IsNullOrEmpty(sVal.Trim) Then sVal = dblStart.ToString
                        sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"

                        sVal = hcDevice.VSPairs.GetString(dblEnd, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                        If sVal Is Nothing Then sVal = ""
                        If String.IsNullOrEmpty(sVal.Trim) Then sVal = dblEnd.ToString
                        sEndVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"

                    Else 'Only First Set
                        sVal = hcDevice.VSPairs.GetString(dblStart, hcDevice.HSScaleText, hcDevice.HSAdditionalDisplayData)
                        If sVal Is Nothing Then sVal = ""
                        If String.IsNullOrEmpty(sVal.Trim) Then sVal = dblStart.ToString
                        sStartVal = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sVal & "</font>"

                        sEndVal = ""
                    End If

                End If

            End If

        End If

        ' Any value replaces the start text, without the selection font, for every subtype that
        ' prints sStartVal.
        If AnyValue Then
            sStartVal = "Any Value"
        End If

        Dim dTimeOffset As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(dev_value_time, True, True, False) & "</font>"

        Try

            Select Case mvarTriggerSubType
                Case TriggerAction.DEVICE_CHANGES_VAL_TZ
                    If mvarCondition Then
                        Return ""
                    Else
                        sb.Append(sDeviceName)
                        sb.Append(" changes and becomes ")

                        If DeviceInvalidValue = True Then
                            sb.Append("an " & Web_UI_Util.HTML_StartFont("#FF0000") & "INVALID/ERROR</font> state.")
                        Else

                            If BothSet Then
                                sb.Append("a value in the range of ")
                                sb.Append(sStartVal)
                                sb.Append(" to ")
                                sb.Append(sEndVal)
                            Else
                                sb.Append(sStartVal)
                            End If

                        End If
                    End If
                Case TriggerAction.DEVICE_HAS_BEEN_FOR_1

                    sb.Append(sDeviceName)
                    sb.Append(" has been ")

                    If DeviceInvalidValue = True Then
                        sb.Append("in an " & Web_UI_Util.HTML_StartFont("#FF0000") & "INVALID/ERROR</font> state")
                    Else

                        If BothSet Then
                            sb.Append("a value in the range of ")
                            sb.Append(sStartVal)
                            sb.Append(" to ")
                            sb.Append(sEndVal)
                        Else
                            sb.Append(sStartVal)
                        End If
                    End If

                    sb.Append(" for at least ")
                    sb.Append(dTimeOffset)

                Case TriggerAction.DEVICE_HAS_BEEN_FOR_2

                    If mvarCondition Then
                        Return ""
                    Else
                        sb.Append(sDeviceName)
                        sb.Append(" has been ")

                        If DeviceInvalidValue = True Then
                            sb.Append("in an " & Web_UI_Util.HTML_StartFont("#FF0000") & "INVALID/ERROR</font> state")
                        Else

                            If BothSet Then
                                sb.Append("a value in the range of ")
                                sb.Append(sStartVal)
                                sb.Append(" to ")
                                sb.Append(sEndVal)
                            Else
                                sb.Append(sStartVal)
                            End If
                        End If

                        sb.Append(" for exactly ")
                        sb.Append(dTimeOffset)

                    End If

                Case TriggerAction.DEVICE_EQUALS_VAL_2 'v2.0.0.0 (added new trigger type)
                    sb.Append(sDeviceName)
                    If mvarCondition Then
                        sb.Append(" has a value equal to ")
                    Else
                        sb.Append(" was set and has a value equal to ")
                    End If

                    If BothSet Then
                        sb.Append("a value in the range of ")
                        sb.Append(sStartVal)
                        sb.Append(" to ")
                        sb.Append(sEndVal)
                    Else
                        sb.Append(sStartVal)
                    End If

                Case TriggerAction.DEVICE_NOT_EQUAL_VAL_2 'v2.0.0.0 (added new trigger type)
                    sb.Append(sDeviceName)
                    If mvarCondition Then
                        sb.Append(" has a value that is not equal to ")
                    Else
                        sb.Append(" was set and has a value that is not equal to ")
                    End If

                    If BothSet Then
                        sb.Append("a value in the range of ")
                        sb.Append(sStartVal)
                        sb.Append(" to ")
                        sb.Append(sEndVal)
                    Else
                        sb.Append(sStartVal)
                    End If

                Case TriggerAction.DEVICE_IS_GREATER_VAL_2 'v2.0.0.0 (added new trigger type)
                    sb.Append(sDeviceName)
                    If mvarCondition Then
                        sb.Append(" has a value that is greater than ")
                    Else
                        sb.Append(" was set and has a value that is greater than ")
                    End If

                    ' For greater-than, a two-value bound prints the end, which is the bound
                    ' TriggerTrue compares against.
                    If BothSet Then
                        sb.Append(sEndVal)
                    Else
                        sb.Append(sStartVal)
                    End If

                Case TriggerAction.DEVICE_IS_LESS_VAL_2 'v2.0.0.0 (added new trigger type)
                    sb.Append(sDeviceName)
                    If mvarCondition Then
                        sb.Append(" has a value that is less than ")
                    Else
                        sb.Append(" was set and has a value that is less than ")
                    End If

                    If BothSet Then
                        sb.Append(sEndVal)
                    Else
                        sb.Append(sStartVal)
                    End If

                Case TriggerAction.DEVICE_VALUE_JUST_CHANGED
                    If mvarCondition Then
                        Return ""
                    Else

                        sb.Append(sDeviceName)
                        sb.Append(" has a value that just changed.")

                    End If
                Case TriggerAction.DEVICE_VALUE_JUST_SET
                    If mvarCondition Then
                        Return ""
                    Else
                        sb.Append(sDeviceName)

                        If DeviceInvalidValue = True Then
                            sb.Append(" was set to an " & Web_UI_Util.HTML_StartFont("#FF0000") & "INVALID/ERROR</font> State.")
                        Else
                            sb.Append(" had its value set to ")

                            If BothSet Then
                                sb.Append("a value in the range of ")
                                sb.Append(sStartVal)
                                sb.Append(" to ")
                                sb.Append(sEndVal)
                            Else
                                sb.Append(sStartVal)
                            End If
                        End If

                    End If

                Case TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE
                    If mvarCondition Then
                        Return ""
                    Else

                        sb.Append(sDeviceName)
                        sb.Append(" just had its value set or changed.")

                    End If

                Case Else
                    'just return blank...
                    Return ""

            End Select

        Catch : End Try

        Return sb.ToString

    End Function

    <DefaultValue(False)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Condition As Boolean Implements EvTrig_BASE.Condition
        Get
            Condition = mvarCondition
        End Get
        Set(value As Boolean)
            mvarCondition = value
        End Set
    End Property

    ''' <summary>
    ''' Turns the flags into comparison bounds through ByRef outputs. In specific mode (the subtype
    ''' requires it, or the user forced it) both bounds get one value: ValEnd_Spec when a range was
    ''' picked, else ValStart. Otherwise a picked range or custom entry needs both ends and sets
    ''' Both True, while a plain value sets only _Start. Result False means a value is missing, and
    ''' the outputs keep the caller's values. Example: custom 10 and 20 in range mode give 10, 20
    ''' with Both True.
    ''' </summary>
    Private Sub Set_Start_End_Both(ByRef _Start As Double, ByRef _End As Double, ByRef Both As Boolean, ByRef Result As Boolean)
        Try
            If SetUIRangeSpecificValue() Or UIRangeSpecificUserForced Then
                If RangeStartEndUsed Then
                    If ValueEndSpecificSet Then
                        _Start = ValEnd_Spec
                        _End = ValEnd_Spec
                    Else
                        Result = False
                        Return
                    End If
                Else
                    If ValueStartSet Then
                        _Start = ValStart
                        _End = ValStart
                    Else
                        Result = False
                        Return
                    End If
                    ' ValueStartSet is already known True in this branch, so custom entry keeps
                    ' ValStart as the single bound whether or not an end is set.
                    If CustomValueEntry Then
                        If ValueEndSpecificSet Then
                        ElseIf ValueStartSet Then
                            _Start = ValStart
                            _End = ValStart
                        Else
                            Result = False
                            Return
                        End If
                    End If
                End If
            Else
                If RangeStartEndUsed Or CustomValueEntry Then
                    If ValueStartSet Then
                        If ValueEndSpecificSet Then
                            _Start = ValStart
                            _End = ValEnd_Spec
                            Both = True
                        Else
                            Result = False
                            Return
                        End If
                    Else
                        Result = False
                        Return
                    End If
                Else
                    If ValueStartSet Then
                        _Start = ValStart
                        Both = False
                    Else
                        Result = False
                        Return
                    End If
                End If
            End If
            Result = True

        Catch ex As Exception
            Result = False
        End Try
    End Sub

    ''' <summary>
    ''' Evaluates one value notification for TrigDVRef against this trigger and returns True when it
    ''' fires or, as a condition, holds. The checks run in order: startup and device filters, the
    ''' past-event rule while catching up, condition exclusions, value-free subtypes, bounds from
    ''' Set_Start_End_Both, then the per-subtype comparison. Single values must match exactly and
    ''' ranges are inclusive; a 10 to 20 range matches 10, 15 and 20 but not 20.5.
    ''' </summary>
    Public Function TriggerTrue(TrigDVRef As Integer, OldValue As Double, NewValue As Double, OldInvalid As Boolean, NewInvalid As Boolean, TimeVal As Date) As Boolean

        ' Nothing fires while gStartingUp is set.
        If gStartingUp = True Then Return False

        'ok, this verifies that either any device (-2) is OK, or the specific device value change is a trigger

        If Not AnyDevice And Not ev_trig_dvRef = TrigDVRef Then Return False

        Dim TheEvent As EventClass = Nothing

        Try
            TheEvent = EventManager.GetEvent(evRef)
        Catch ex As Exception
            TheEvent = Nothing
        End Try

        ' While catching up on past events, only events with INCLUDE_PF set may fire.
        If gCatchingUp Then
            If Not TheEvent.MiscCheck(evMISC.INCLUDE_PF) Then
                'Exit this trigger. Polling past events not set to include past events.
                Return False
            End If
        End If

        Dim cDevice As DeviceClass = Nothing
        ' With AnyDevice, cDevice stays Nothing. Otherwise a device missing from the list means
        ' the trigger cannot fire.
        If Not AnyDevice Then
            Try
                cDevice = CType(Global_Lists.DeviceListSL.Item("K" & ev_trig_dvRef.ToString), DeviceClass)
            Catch ex As Exception
                cDevice = Nothing
            End Try

            If cDevice Is Nothing Then
                'the HS Device was no longer in the list
                Return False
            End If
        End If

        ' As conditions, these change-based subtypes always evaluate False.
        If mvarCondition Then
            Select Case mvarTriggerSubType

                Case TriggerAction.DEVICE_CHANGES_VAL_TZ, TriggerAction.DEVICE_HAS_BEEN_FOR_2
                    Return False
                Case TriggerAction.DEVICE_VALUE_JUST_CHANGED, TriggerAction.DEVICE_VALUE_JUST_SET, TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE
                    Return False
            End Select
        End If

        If mvarTriggerSubType = TriggerAction.DEVICE_VALUE_JUST_CHANGED Then
            If Not OldValue = NewValue Then
                Return True
            Else
                Return False
            End If
        End If

        ' Any set or change fires this subtype without looking at values.
        If mvarTriggerSubType = TriggerAction.DEVICE_VALUE_JUST_SET_INCHANGE Then
            Return True

        ElseIf mvarTriggerSubType = TriggerAction.DEVICE_CHANGES_VAL_TZ Or mvarTriggerSubType = TriggerAction.DEVICE_VALUE_JUST_SET Then

            ' Any value, or an invalid state, fires these two subtypes before the unchanged-value
            ' test further down, so they do not require OldValue to differ from NewValue.
            If AnyValue Then
                Return True
            End If
            If DeviceInvalidValue And NewInvalid Then
                Return True
            End If

        End If

        ' Distinct starting values for the ByRef bounds. They remain only when Set_Start_End_Both
        ' fails, and evaluation then continues only for an invalid-state trigger.
        Dim dblStart As Double = -9999.01234
        Dim dblEnd As Double = -9999.56789
        Dim boolBoth As Boolean = False
        Dim Result As Boolean = False
        Set_Start_End_Both(dblStart, dblEnd, boolBoth, Result)
        ' Missing bounds end evaluation unless the trigger matches an invalid state, which needs
        ' no bounds.
        If Not Result And Not DeviceInvalidValue Then
            Return False
        End If

        Try
            Select Case mvarTriggerSubType
                Case TriggerAction.DEVICE_HAS_BEEN_FOR_1

                    ' Elapsed seconds since the device's last change, rounded by Convert.ToInt32
                    ' to the nearest integer, halves to even. The elapsed time must be strictly
                    ' greater than the span: with a 300 s span, 301 fires and 300 does not. The
                    ' device's current value is tested here, not NewValue.
                    Dim DeltaSeconds As Integer
                    Try
                        DeltaSeconds = Convert.ToInt32(TimeVal.Subtract(cDevice.HSLast_Change).TotalSeconds)
                    Catch ex As Exception
                        DeltaSeconds = 0
                    End Try

                    If DeltaSeconds > dev_value_time.TotalSeconds Then
                        'time is right, otherwise, exit now

                        If AnyValue Then
                            Return True
                        End If
                        If DeviceInvalidValue And cDevice.InvalidValue Then
                            Return True
                        End If

                        If boolBoth Then
                            If cDevice.HSdevValue >= dblStart And cDevice.HSdevValue <= dblEnd Then
                                Return True
                            End If
                        Else
                            If cDevice.HSdevValue = dblStart Then
                                Return True
                            End If
                        End If
                    End If
                    Return False
                Case TriggerAction.DEVICE_HAS_BEEN_FOR_2

                    ' Same elapsed seconds, but they must equal the span. With 300 s, an elapsed
                    ' 299.6 rounds to 300 and fires, while 300.6 rounds to 301 and does not.
                    Dim DeltaSeconds As Integer
                    Try
                        DeltaSeconds = Convert.ToInt32(TimeVal.Subtract(cDevice.HSLast_Change).TotalSeconds)
                    Catch ex As Exception
                        DeltaSeconds = 0
                    End Try

                    If DeltaSeconds = dev_value_time.TotalSeconds Then
                        'time is right, otherwise, exit now, all other criteria are met.. time is the last step.

                        If AnyValue Then
                            Return True
                        End If
                        If DeviceInvalidValue And cDevice.InvalidValue Then
                            Return True
                        End If

                        If boolBoth Then
                            If cDevice.HSdevValue >= dblStart And cDevice.HSdevValue <= dblEnd Then
                                Return True
                            End If
                        Else
                            If cDevice.HSdevValue = dblStart Then
                                Return True
                            End If
                        End If
                    End If

                    Return False

                Case TriggerAction.DEVICE_VALUE_JUST_CHANGED
                    If Not NewValue = OldValue Then
                        Return True
                    End If

                ' An unchanged value never fires this subtype; a changed value must land in the
                ' inclusive range or equal the single value.
                Case TriggerAction.DEVICE_CHANGES_VAL_TZ
                    If NewValue = OldValue Then
                        Exit Select
                    End If

                    If AnyValue Then
                        Return True
                    End If
                    If boolBoth Then
                        If NewValue >= dblStart And NewValue <= dblEnd Then
                            Return True
                        End If
                    Else
                        If NewValue = dblStart Then
                            Return True
                        End If
                    End If

                Case TriggerAction.DEVICE_EQUALS_VAL_2

                    If AnyValue Then
                        Return True
                    End If
                    If boolBoth Then
                        If NewValue >= dblStart And NewValue <= dblEnd Then
                            Return True
                        End If
                    Else
                        If NewValue = dblStart Then
                            Return True
                        End If
                    End If

                ' Fires outside the inclusive range or on any value different from the single one;
                ' for example, range 10 to 20 fires for 9 and 21.
                Case TriggerAction.DEVICE_NOT_EQUAL_VAL_2

                    If boolBoth Then
                        If NewValue < dblStart Or NewValue > dblEnd Then
                            Return True
                        End If
                    Else
                        If Not NewValue = dblStart Then
                            Return True
                        End If
                    End If

                ' Fires above the range end, or above the single value.
                Case TriggerAction.DEVICE_IS_GREATER_VAL_2

                    If boolBoth Then
                        If NewValue > dblEnd Then
                            Return True
                        End If
                    Else
                        If NewValue > dblStart Then
                            Return True
                        End If
                    End If

                ' Fires below the start in both cases.
                Case TriggerAction.DEVICE_IS_LESS_VAL_2

                    If boolBoth Then
                        If NewValue < dblStart Then
                            Return True
                        End If
                    Else
                        If NewValue < dblStart Then
                            Return True
                        End If
                    End If

                Case TriggerAction.DEVICE_VALUE_JUST_SET
                    'the specific value that the device value becomes can be a range

                    If boolBoth Then
                        If NewValue >= dblStart And NewValue <= dblEnd Then
                            Return True
                        End If
                    Else
                        If NewValue = dblStart Then
                            Return True
                        End If
                    End If

            End Select

        Catch ex As Exception

            WriteMon("Error", "CheckTriggerStatusChange error (EE), " & ex.Message, "", 0, "HomeSeer", 0, True)

        End Try

        ' Every unmatched case ends as False, including one where a comparison threw and was
        ' logged.
        Return False
    End Function



End Class

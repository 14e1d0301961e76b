' Holds the settings for a date-and-day event condition and tests them against a given time. Its
' twelve sub-types cover a list of stored dates (is, before, after), a day-of-week bit mask, the
' nth given day of a month, even or odd days, days or weeks left, a day or week number, and a
' count of weekdays or weekend days between two dates. Setting TriggerSubType clears enum option
' fields that belong to other sub-types and presets the comparison or even/odd type where the
' sub-type fixes it. BuildUI renders web controls whose IDs ProcessPostUI decodes back into the
' same fields, FormatUI turns the fields into a sentence, and TriggerTrue evaluates them. Most
' option fields start at -1 as an unset marker that Enum.IsDefined rejects, and TriggerConfigured
' checks them per sub-type and mirrors the result into a flag bit of iTrigMisc.
Option Explicit On
Imports System.Web
Imports Scheduler.eventsPageBuilder
Imports System.Globalization
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Text
Imports System.Web.UI

''' <summary>
''' Marked Serializable, and also written through Newtonsoft.Json attributes on its members.
''' Json.NET serializes public fields by default, so the public mvar fields below are part of the
''' stored state, and renaming one changes what is written and read back.
''' </summary>
<Serializable()> Public Class EvTrig_DATE_DAY

    Implements EvTrig_BASE

#Region "Variables"
    Private mvarMessage As String = ""
    ''' <summary>
    ''' Holds the enumDATE_Subtrigger value as a plain Integer from 1 to 12. Every Select Case in
    ''' the class branches on it. For a value outside that range, BuildUI and FormatUI return an
    ''' empty string, TriggerConfigured reports False and TriggerTrue returns False.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    ''' <summary>
    ''' Compared in ProcessPostUI with the group number decoded from each posted control key,
    ''' together with the trigger number, to decide which posted values belong to this instance.
    ''' </summary>
    Private mvarTriggerGroupID As Short
    Private mvarCondition As Boolean
    Private mvarRef As Integer
    ''' <summary>
    ''' Bit field read and written through Misc, Misc_Set and Misc_Clear. TriggerConfigured keeps
    ''' its TRIGGER_CONFIGURED bit in step with the configuration check.
    ''' </summary>
    Private mvarTrigMISC As UInteger
    ''' <summary>
    ''' Within this class only the TriggerSubType setter assigns this field, for cases 6 to 9.
    ''' TriggerTrue reads it to decide the even/odd test, and the -1 start value matches none of the
    ''' members.
    ''' </summary>
    Private mvarEvenOddType As enumDAY_EVENODD_TYPE = CType(-1, enumDAY_EVENODD_TYPE)
    ''' <summary>
    ''' The nth choice (first to fifth, or last) for SPECIFIC_DAY. It is -1 until a DayType value is
    ''' posted or deserialized.
    ''' </summary>
    Public mvarDayType As enumDAY_IS_TYPE = CType(-1, enumDAY_IS_TYPE)
    ''' <summary>
    ''' The period for AMOUNT_LEFT. It also chooses which range check ProcessPostUI applies to a
    ''' posted AmountLeft value.
    ''' </summary>
    Public mvarNumberLeft As enumD_W_LEFT_M_Y = CType(-1, enumD_W_LEFT_M_Y)
    ''' <summary>
    ''' The period for DAY_WEEK_NUMBER. It also chooses the range check for a posted AmountOf value.
    ''' </summary>
    Public mvarNumberOf As enumNUMBER_of_M_Y = CType(-1, enumNUMBER_of_M_Y)
    ''' <summary>
    ''' Weekdays or weekend days for DAYS_BETWEEN. It also chooses the range check for a posted
    ''' AmountBetween value.
    ''' </summary>
    Public mvarBetweenType As enumDAYS_BETWEEN = CType(-1, enumDAYS_BETWEEN)
    ''' <summary>
    ''' Unlike the other option fields, it starts at AT rather than -1. The stored-date,
    ''' AMOUNT_LEFT, DAY_WEEK_NUMBER and DAYS_BETWEEN sub-types all read this one field.
    ''' </summary>
    Public mvarCompare As enumDATE_Compare = enumDATE_Compare.AT
    ''' <summary>
    ''' HSDAY bit mask of selected days: 0 means no day and a negative value means unset. For
    ''' SPECIFIC_DAY it normally holds one day bit. TriggerSubType never resets it, so a group mask
    ''' left by DOW is still present after switching to SPECIFIC_DAY.
    ''' </summary>
    Public mvarHSDOW As Integer = 0
    ''' <summary>
    ''' Zero-based month from enumHSMonth, with 12 meaning any month and -1 unset.
    ''' </summary>
    Public mvarHSMonth As enumHSMonth = CType(-1, enumHSMonth)
    ''' <summary>
    ''' One number shared by AMOUNT_LEFT, DAY_WEEK_NUMBER and DAYS_BETWEEN; its meaning follows the
    ''' current sub-type. It starts at -1, which TriggerConfigured rejects, and TriggerSubType does
    ''' not reset it between sub-types.
    ''' </summary>
    Public mvarNumValue As Integer = -1

    ''' <summary>
    ''' JsonIgnore keeps the message out of stored JSON. The getter also repairs a Nothing field, so
    ''' callers always receive a string.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> _
    Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Answers True for every trigger number; the argument is not consulted.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Fixed at False for this type, independent of any stored setting.
    ''' </summary>
    Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return False
        End Get
    End Property
#End Region
    Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            Return mvarTriggerSubType
        End Get
        Set(value As Integer)
            mvarTriggerSubType = value
            ' The Case numbers are the enumDATE_Subtrigger values in order, from 1 DATE_IS to 12
            ' DAYS_BETWEEN. Each case writes -1, the unset marker, into option fields the new
            ' sub-type does not keep, so a stale choice fails Enum.IsDefined instead of reaching
            ' TriggerConfigured or TriggerTrue. mvarHSDOW and mvarNumValue are never touched here,
            ' and a value outside 1 to 12 changes only the stored number.
            Select Case value
                ' Cases 1 to 3 differ only in the preset comparison: AT, BEFORE or AFTER
                ' respectively.
                Case 1
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = enumDATE_Compare.AT
                Case 2
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = enumDATE_Compare.BEFORE
                Case 3
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = enumDATE_Compare.AFTER
                ' DOW leaves every enum option unset, the comparison included, because only the
                ' day mask mvarHSDOW is tested for it.
                Case 4
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = CType(-1, enumDATE_Compare)
                ' SPECIFIC_DAY keeps mvarHSMonth and mvarDayType, the selectors it shows next to
                ' the day. An earlier month and nth choice therefore survive a switch into this
                ' sub-type.
                Case 5
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = CType(-1, enumDATE_Compare)
                ' Cases 6 to 9 preset mvarEvenOddType, which is what TriggerTrue actually tests
                ' for the even/odd sub-types. This setter must run before TriggerTrue for them, or
                ' the unset -1 makes the test False.
                Case 6
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = enumDAY_EVENODD_TYPE.MONTH_EVEN
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = CType(-1, enumDATE_Compare)
                Case 7
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = enumDAY_EVENODD_TYPE.MONTH_ODD
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = CType(-1, enumDATE_Compare)
                Case 8
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = enumDAY_EVENODD_TYPE.YEAR_EVEN
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = CType(-1, enumDATE_Compare)
                Case 9
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = enumDAY_EVENODD_TYPE.YEAR_ODD
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarCompare = CType(-1, enumDATE_Compare)
                ' AMOUNT_LEFT keeps mvarNumberLeft and mvarCompare, the two drop-downs its UI
                ' shows.
                Case 10
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)
                ' DAY_WEEK_NUMBER keeps mvarNumberOf and mvarCompare, the two drop-downs its UI
                ' shows.
                Case 11
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarBetweenType = CType(-1, enumDAYS_BETWEEN)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                ' DAYS_BETWEEN keeps mvarBetweenType and mvarCompare. The date pair strings live
                ' in separate fields and are not cleared here.
                Case 12
                    mvarHSMonth = CType(-1, enumHSMonth)
                    mvarEvenOddType = CType(-1, enumDAY_EVENODD_TYPE)
                    mvarDayType = CType(-1, enumDAY_IS_TYPE)
                    mvarNumberLeft = CType(-1, enumD_W_LEFT_M_Y)
                    mvarNumberOf = CType(-1, enumNUMBER_of_M_Y)

            End Select
        End Set
    End Property

#Region "Properties"

    ''' <summary>
    ''' Matches the twelve consecutive enumDATE_Subtrigger values, so a caller that walks 1 to
    ''' SubTriggerCount visits every sub-type name.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            Return 12
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' Passing -1 makes the indexed overload describe the stored sub-type.
            Return SubTriggerName(-1)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Dim MySub As Integer
            ' Any negative index means the stored sub-type. Zero and numbers above 12 reach Case
            ' Else and give an empty string.
            If iSubTrig < 0 Then
                MySub = mvarTriggerSubType
            Else
                MySub = iSubTrig
            End If
            Select Case MySub
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_IS)
                    Return "The Date is..."
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_BEFORE)
                    Return "The Date is Before..."
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_AFTER)
                    Return "The Date is After..."
                Case Convert.ToInt32(enumDATE_Subtrigger.DOW)
                    Return "The Day is..."
                Case Convert.ToInt32(enumDATE_Subtrigger.SPECIFIC_DAY)
                    Return "The Date is a Specific Day of the Week of the Month."
                Case Convert.ToInt32(enumDATE_Subtrigger.MONTH_EVEN)
                    Return "The Date is an Even day of the Month."
                Case Convert.ToInt32(enumDATE_Subtrigger.MONTH_ODD)
                    Return "The Date is an Odd day of the Month."
                Case Convert.ToInt32(enumDATE_Subtrigger.YEAR_EVEN)
                    Return "The Date is an Even day of the Year."
                Case Convert.ToInt32(enumDATE_Subtrigger.YEAR_ODD)
                    Return "The Date is an Odd day of the Year."
                Case Convert.ToInt32(enumDATE_Subtrigger.AMOUNT_LEFT)
                    Return "The Number of Days or Weeks Left in the Month or Year are..."
                Case Convert.ToInt32(enumDATE_Subtrigger.DAY_WEEK_NUMBER)
                    Return "The Day or Week Number of the Year is..."
                Case Convert.ToInt32(enumDATE_Subtrigger.DAYS_BETWEEN)
                    Return "The Number of Weekend Days or Weekdays Between Two Dates is..."
                Case Else
                    Return ""
            End Select

        End Get
    End Property

    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' Starts True, and each failed requirement clears it. A sub-type with nothing to
            ' check, such as the four even/odd ones, therefore counts as configured.
            Dim bTrigConf As Boolean = True
            Select Case mvarTriggerSubType
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_IS)
                    ' DATE_IS needs a defined comparison and at least one stored date string. The
                    ' entries are only counted, not parsed, at this point.
                    If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                        bTrigConf = False
                    End If
                    If mvarDates Is Nothing Then
                        bTrigConf = False
                    Else
                        If mvarDates.Count < 1 Then bTrigConf = False
                    End If
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_BEFORE), Convert.ToInt32(enumDATE_Subtrigger.DATE_AFTER)
                    If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                        bTrigConf = False
                    End If
                    If mvarDates.Count = 0 Then
                        bTrigConf = False
                    End If
                ' DOW needs at least one day bit as judged by ValidHSDay, so a mask of 0 or -1
                ' leaves the condition unconfigured.
                Case Convert.ToInt32(enumDATE_Subtrigger.DOW)
                    If Not ValidHSDay(mvarHSDOW) Then
                        bTrigConf = False
                    End If
                Case Convert.ToInt32(enumDATE_Subtrigger.SPECIFIC_DAY)
                    ' SPECIFIC_DAY needs a day, an nth choice and a month. ValidHSDay also accepts
                    ' group masks here, and TriggerTrue has branches for them.
                    If Not ValidHSDay(mvarHSDOW) Then bTrigConf = False
                    If Not System.Enum.IsDefined(GetType(enumDAY_IS_TYPE), mvarDayType) Then bTrigConf = False
                    If Not System.Enum.IsDefined(GetType(enumHSMonth), mvarHSMonth) Then bTrigConf = False
                ' The even/odd sub-types list no requirements and keep the initial True.
                Case Convert.ToInt32(enumDATE_Subtrigger.MONTH_EVEN), Convert.ToInt32(enumDATE_Subtrigger.MONTH_ODD),
                Convert.ToInt32(enumDATE_Subtrigger.YEAR_EVEN), Convert.ToInt32(enumDATE_Subtrigger.YEAR_ODD)
                Case Convert.ToInt32(enumDATE_Subtrigger.AMOUNT_LEFT)
                    ' The number must lie in 0 to 366 whatever the period. The narrower per-period
                    ' limits are applied only when ProcessPostUI receives a value.
                    If Not System.Enum.IsDefined(GetType(enumD_W_LEFT_M_Y), mvarNumberLeft) Then bTrigConf = False
                    If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then bTrigConf = False
                    If mvarNumValue < 0 Then bTrigConf = False
                    If mvarNumValue > 366 Then bTrigConf = False
                Case Convert.ToInt32(enumDATE_Subtrigger.DAY_WEEK_NUMBER)
                    If Not System.Enum.IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then bTrigConf = False
                    If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then bTrigConf = False
                    If mvarNumValue < 0 Then bTrigConf = False
                    If mvarNumValue > 366 Then bTrigConf = False
                Case Convert.ToInt32(enumDATE_Subtrigger.DAYS_BETWEEN)
                    ' Both pair strings must parse after DateStringReplaceWildcards, and the end
                    ' must be strictly later than the start. For example, identical start and end
                    ' strings fail the dte2 > dte1 test and mark the condition unconfigured.
                    If Not System.Enum.IsDefined(GetType(enumDAYS_BETWEEN), mvarBetweenType) Then bTrigConf = False
                    If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then bTrigConf = False
                    If mvarNumValue < 0 Then bTrigConf = False
                    If Global_Utils.StringIsNullOrEmpty(mvarBetween_Start) Then bTrigConf = False
                    If Global_Utils.StringIsNullOrEmpty(mvarBetween_End) Then bTrigConf = False
                    ' The sentinels sit at opposite extremes. A failed start parse gives MaxValue,
                    ' which no end date exceeds, and a failed end parse gives MinValue, which is
                    ' never later than a start, so either failure also fails the order test.
                    Dim dte1 As Date = Date.MaxValue
                    Dim dte2 As Date = Date.MinValue
                    Try
                        dte1 = Date.Parse(Global_Utils.DateStringReplaceWildcards(mvarBetween_Start.Trim))
                    Catch ex As Exception
                        dte1 = Date.MaxValue
                    End Try
                    Try
                        dte2 = Date.Parse(Global_Utils.DateStringReplaceWildcards(mvarBetween_End.Trim))
                    Catch ex As Exception
                        dte2 = Date.MinValue
                    End Try
                    If dte1 = Date.MaxValue Then bTrigConf = False
                    If dte2 = Date.MinValue Then bTrigConf = False
                    If Not dte2 > dte1 Then bTrigConf = False

                Case Else
                    bTrigConf = False
            End Select
            ' Reading this property has a side effect: it copies the result into the
            ' TRIGGER_CONFIGURED bit of mvarTrigMISC. Misc(evTrigMISC.TRIGGER_CONFIGURED) is only
            ' current after this getter has run.
            If bTrigConf Then
                Me.Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Me.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If
            Return bTrigConf
        End Get
    End Property

    ''' <summary>
    ''' Returns True when at least one of the seven day bits is set. Because each group flag is
    ''' made of day bits, the single-day tests already cover every case the group tests catch. A
    ''' value of 0 returns False. A negative value such as -1 is the unset sentinel, so it
    ''' returns False.
    ''' </summary>
    Private Function ValidHSDay(ByVal intHSDOW As Integer) As Boolean
        If intHSDOW < 0 Then Return False
        If (intHSDOW And CInt(HSDAY.All_Days)) = CInt(HSDAY.All_Days) Then Return True
        If (intHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Then Return True
        If (intHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then Return True
        If (intHSDOW And CInt(HSDAY.Sunday)) = CInt(HSDAY.Sunday) Then Return True
        If (intHSDOW And CInt(HSDAY.Monday)) = CInt(HSDAY.Monday) Then Return True
        If (intHSDOW And CInt(HSDAY.Tuesday)) = CInt(HSDAY.Tuesday) Then Return True
        If (intHSDOW And CInt(HSDAY.Wednesday)) = CInt(HSDAY.Wednesday) Then Return True
        If (intHSDOW And CInt(HSDAY.Thursday)) = CInt(HSDAY.Thursday) Then Return True
        If (intHSDOW And CInt(HSDAY.Friday)) = CInt(HSDAY.Friday) Then Return True
        If (intHSDOW And CInt(HSDAY.Saturday)) = CInt(HSDAY.Saturday) Then Return True
        Return False
    End Function

    Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
        Get
            Return "The Date or Day is..."
        End Get
    End Property
    ''' <summary>
    ''' DefaultValue 0 with IgnoreAndPopulate makes Json.NET leave out a zero group ID when writing
    ''' and fill in 0 when the property is missing on read.
    ''' </summary>
    <DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return mvarTriggerGroupID
        End Get
        Set(value As Short)
            mvarTriggerGroupID = value
        End Set
    End Property

    Public Property evRef() As Integer Implements EvTrig_BASE.evRef
        Get
            Return mvarRef
        End Get
        Set(value As Integer)
            mvarRef = value
        End Set
    End Property

    Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_DATE_DAY
        End Get
    End Property
    ''' <summary>
    ''' JsonIgnore keeps the flag bits out of stored JSON. After a reload, reading TriggerConfigured
    ''' is what sets the configured bit again within this class.
    ''' </summary>
    <JsonIgnore>
    Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(value As UInteger)
            mvarTrigMISC = value
        End Set
    End Property

    Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        ' Any overlap between the stored bits and the argument counts as True, so passing several
        ' flags at once asks whether at least one is set. The UInteger result of the And is
        ' converted to Boolean implicitly, with nonzero meaning True.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        ' OR adds the given bits and leaves every other bit as it was.
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' And Not clears exactly the given bits and keeps the rest.
        mvarTrigMISC = mvarTrigMISC And Not Misc
    End Sub
#End Region

#Region "User Interface Functions"
    ''' <summary>
    ''' Returns HTML for the controls of the current sub-type, each with an ID made of a base name
    ''' plus sUnique. The base names SingleDates, HSDay..., DayType, SingleHSDay, MonthName,
    ''' NumberLeftType, DateCompareType2, AmountLeft, NumberOfType, AmountOf, DaysBetweenType,
    ''' DatePairStart, DatePairEnd and AmountBetween are the Case labels ProcessPostUI matches after
    ''' decoding, so renaming either side breaks the round trip.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim stb As New StringBuilder
        Try
            Select Case mvarTriggerSubType
                ' The three stored-date sub-types share one multi-date picker. Whether the date
                ' means is, before or after comes from the sub-type, not from any control.
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_IS), Convert.ToInt32(enumDATE_Subtrigger.DATE_BEFORE), Convert.ToInt32(enumDATE_Subtrigger.DATE_AFTER)
                    stb.Append(Select_SingleDates(sUnique, "", True))
                Case Convert.ToInt32(enumDATE_Subtrigger.DOW)
                    ' Rendering a DOW condition with an unset mask stores all seven days (127), so
                    ' a new day-of-week condition starts with every day selected and this call
                    ' changes state.
                    If mvarHSDOW < 0 Then mvarHSDOW = CInt(HSDAY.All_Days)
                    stb.Append(Select_HSDay(sUnique))
                ' The pieces read as one sentence, for example "Today is the Second Tuesday of Any
                ' Month", with each choice a drop-down.
                Case Convert.ToInt32(enumDATE_Subtrigger.SPECIFIC_DAY)
                    stb.Append("Today is the ")
                    stb.Append(Select_DayType(sUnique).Build)
                    stb.Append(Select_SingleHSDay(sUnique).Build)
                    stb.Append(" of ")
                    stb.Append(Select_Month(sUnique).Build)
                ' The sub-type itself fixes even or odd and month or year, so nothing is rendered
                ' and the result is an empty string.
                Case Convert.ToInt32(enumDATE_Subtrigger.MONTH_EVEN), Convert.ToInt32(enumDATE_Subtrigger.MONTH_ODD),
                    Convert.ToInt32(enumDATE_Subtrigger.YEAR_EVEN), Convert.ToInt32(enumDATE_Subtrigger.YEAR_ODD)
                Case Convert.ToInt32(enumDATE_Subtrigger.AMOUNT_LEFT)
                    stb.Append("The ")
                    stb.Append(Select_NumberLeftType(sUnique).Build)
                    stb.Append(" ")
                    stb.Append(Select_DateCompareType2(sUnique).Build)
                    stb.Append(" ")
                    ' The box shows the shared mvarNumValue, which reads -1 until a number is
                    ' entered. Its value comes back in ProcessPostUI under the name AmountLeft.
                    Dim jqt As clsJQuery.jqTextBox = New clsJQuery.jqTextBox("AmountLeft" & sUnique, "text", mvarNumValue.ToString, "Events", 2, True)
                    stb.Append(jqt.Build)
                Case Convert.ToInt32(enumDATE_Subtrigger.DAY_WEEK_NUMBER)
                    stb.Append("The ")
                    stb.Append(Select_NumberOfType(sUnique).Build)
                    stb.Append(" ")
                    stb.Append(Select_DateCompareType2(sUnique).Build)
                    stb.Append(" ")
                    ' Same shared number as the other counting sub-types, posted back under the
                    ' name AmountOf.
                    Dim jqt As clsJQuery.jqTextBox = New clsJQuery.jqTextBox("AmountOf" & sUnique, "text", mvarNumValue.ToString, "Events", 2, True)
                    stb.Append(jqt.Build)
                Case Convert.ToInt32(enumDATE_Subtrigger.DAYS_BETWEEN)
                    stb.Append("The number of ")
                    stb.Append(Select_DaysBetweenType(sUnique).Build)
                    stb.Append(" between ")
                    stb.Append(Select_DatePairs(sUnique))
                    stb.Append(" ")
                    stb.Append(Select_DateCompareType2(sUnique).Build)
                    stb.Append(" ")
                    ' Same shared number, posted back under the name AmountBetween and
                    ' range-checked by the weekday or weekend choice.
                    Dim jqt As clsJQuery.jqTextBox = New clsJQuery.jqTextBox("AmountBetween" & sUnique, "text", mvarNumValue.ToString, "Events", 2, True)
                    stb.Append(jqt.Build)
                ' An unknown sub-type returns an empty string rather than partial markup.
                Case Else
                    Return ""

            End Select
        Catch ex As Exception

        End Try
        Return stb.ToString

    End Function
    ''' <summary>
    ''' Gets the data from the web page response and saves the data into this object.  Returns nothing if OK.  Error message is returned if error.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks>Use this to unserialize data from the detailed condition page.</remarks>
    Public Function ProcessPostUI(ByVal Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' An empty post changes nothing and reports no error. The return value collects
        ' user-facing messages, so an empty string means every recognised value was accepted.
        If (Global_Utils.StringIsNullOrEmpty(Data)) Then Return ""
        Dim collection As Specialized.NameValueCollection
        Dim stb As New StringBuilder
        Dim sKey As String
        Dim sVal As String
        Dim ewci As EventWebControlInfo
        ' Dates in a multi-date value are split on a comma, unless the culture's date separator is
        ' itself a comma, in which case "!" is used. This must agree with the separator given to
        ' the pickers in Select_SingleDates and Select_DatePairs.
        Dim ss As String = ","
        Dim separator As String = DateTimeFormatInfo.CurrentInfo.DateSeparator
        If (separator = ",") Then
            ss = "!"
        End If

        Try
            ' Data is a URL-encoded query string. ParseQueryString turns it into name/value pairs
            ' that are visited in posted order, and that order matters below because several
            ' checks read fields set by earlier keys.
            collection = HttpUtility.ParseQueryString(Data)
            If Not collection Is Nothing Then

                If collection.Count > 0 Then
                    For iCtr As Integer = 0 To collection.Count - 1
                        sKey = collection.GetKey(iCtr)
                        sVal = collection.Item(sKey).Trim
                        If Global_Utils.StringIsNullOrEmpty(sKey) Then Continue For
                        ' The id entry is not one of this condition's controls and is skipped.
                        If (sKey.Trim = "id") Then Continue For
                        ' Util_Get_Control_Info splits a control key back into its base name and
                        ' the group and trigger numbers it carries. A key it cannot decode is
                        ' ignored.
                        ewci = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                        If ewci.Decoded Then 'the id was broken down ok
                            ' Controls of several conditions can arrive in one post. Only keys
                            ' whose group matches mvarTriggerGroupID and whose trigger number
                            ' matches TriggerID change this instance.
                            If ewci.EventTriggerGroupID = mvarTriggerGroupID And ewci.TriggerORActionID = TriggerID Then ' ours
                                Select Case ewci.Name_or_ID
                                    ' Day checkboxes post "checked" or "unchecked". Each key
                                    ' updates mvarHSDOW incrementally, so the final mask depends
                                    ' on which boxes were posted and in what order.
                                    Case "HSDayAllDays", "HSDayWeekends", "HSDayWeekdays", "HSDaySunday",
                                         "HSDayMonday", "HSDayTuesday", "HSDayWednesday", "HSDayThursday", "HSDayFriday", "HSDaySaturday"
                                        Select Case sVal.Trim.ToLower
                                            Case "checked"
                                                If ewci.Name_or_ID = "HSDayAllDays" Then
                                                    ' All Days replaces the whole mask with 127,
                                                    ' dropping any other bits.
                                                    mvarHSDOW = CInt(HSDAY.All_Days)
                                                End If
                                                If ewci.Name_or_ID = "HSDayWeekends" Then
                                                    ' Weekends is 96, made of the Saturday (32) and
                                                    ' Sunday (64) bits. Clearing both and then OR-ing 96
                                                    ' leaves those two bits set and the weekday bits
                                                    ' untouched.
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Saturday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Sunday)
                                                    mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Weekends)
                                                End If
                                                If ewci.Name_or_ID = "HSDayWeekdays" Then
                                                    ' Weekdays is 31, made of the Monday (1) through
                                                    ' Friday (16) bits, so this sets all five weekday
                                                    ' bits and leaves the weekend bits as they were.
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Monday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Tuesday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Wednesday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Thursday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Friday)
                                                    mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Weekdays)
                                                End If
                                                If ewci.Name_or_ID = "HSDaySunday" Then
                                                    ' Sunday and Saturday have no group guard, so their
                                                    ' keys always apply.
                                                    mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Sunday)
                                                End If
                                                If ewci.Name_or_ID = "HSDayMonday" Then
                                                    ' (Not mvarHSDOW) And 31 is nonzero only while at
                                                    ' least one weekday bit is clear. With a mask of 31,
                                                    ' Not 31 And 31 is 0, so a Monday key changes
                                                    ' nothing while the whole weekday group is set.
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Monday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayTuesday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Tuesday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayWednesday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Wednesday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayThursday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Thursday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayFriday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Friday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDaySaturday" Then
                                                    mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Saturday)
                                                End If
                                            Case "unchecked"
                                                If ewci.Name_or_ID = "HSDayAllDays" Then
                                                    ' Unchecking All Days empties the mask to 0, which
                                                    ' FormatUI shows as never true.
                                                    mvarHSDOW = 0
                                                End If
                                                If ewci.Name_or_ID = "HSDayWeekends" Then
                                                    ' Unchecking Weekends clears bits 32 and 64 and
                                                    ' leaves the weekday bits unchanged.
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Saturday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Sunday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Weekends)
                                                End If
                                                If ewci.Name_or_ID = "HSDayWeekdays" Then
                                                    ' Unchecking Weekdays clears bits 1 through 16 and
                                                    ' leaves the weekend bits unchanged.
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Monday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Tuesday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Wednesday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Thursday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Friday)
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Weekdays)
                                                End If
                                                If ewci.Name_or_ID = "HSDaySunday" Then
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Sunday)
                                                End If
                                                If ewci.Name_or_ID = "HSDayMonday" Then
                                                    ' The same guard applies to unchecking. With a mask
                                                    ' of 31, an "unchecked" Tuesday leaves 31 in place;
                                                    ' only the Weekdays key can break up the full group.
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Monday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayTuesday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Tuesday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayWednesday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Wednesday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayThursday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Thursday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDayFriday" Then
                                                    If ((Not mvarHSDOW) And CInt(HSDAY.Weekdays)) <> 0 Then
                                                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Friday)
                                                    End If
                                                End If
                                                If ewci.Name_or_ID = "HSDaySaturday" Then
                                                    mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Saturday)
                                                End If
                                        End Select

                                    Case "SingleHSDay"
                                        ' The single-day drop-down posts one HSDAY bit, which
                                        ' replaces the mask entirely, so choosing Tuesday (2)
                                        ' discards any group mask. The placeholder posts -1, which
                                        ' leaves the mask unset.
                                        mvarHSDOW = CType(Val(sVal.Trim), Integer)
                                    Case "MonthName"
                                        ' Val reads the leading number of the text, so a blank or
                                        ' non-numeric value gives 0, which is January here, while
                                        ' the placeholder -1 stays unset. The month is not
                                        ' validated at this step.
                                        mvarHSMonth = CType(CType(Val(sVal.Trim), Integer), enumHSMonth)
                                    Case "DayType"
                                        ' The nth choice is stored without a range check. An
                                        ' undefined value is caught later by TriggerConfigured and
                                        ' TriggerTrue.
                                        mvarDayType = CType(CType(Val(sVal.Trim), Integer), enumDAY_IS_TYPE)
                                    Case "NumberLeftType"
                                        ' An undefined value, the -1 placeholder included, is
                                        ' still stored and also adds a message.
                                        mvarNumberLeft = CType(CType(Val(sVal.Trim), Integer), enumD_W_LEFT_M_Y)
                                        If Not System.Enum.IsDefined(GetType(enumD_W_LEFT_M_Y), mvarNumberLeft) Then
                                            stb.Append("Please select a valid time period type.")
                                        End If
                                    Case "AmountLeft"
                                        ' The prior value is kept in i so that an out-of-range
                                        ' entry can be rolled back. The range depends on
                                        ' mvarNumberLeft as it stands now, so if NumberLeftType
                                        ' comes later in the post, the older period is used; with
                                        ' an undefined period no range applies.
                                        Dim i As Integer = mvarNumValue
                                        mvarNumValue = CType(Val(sVal.Trim), Integer)
                                        Select Case mvarNumberLeft
                                            Case enumD_W_LEFT_M_Y.WEEKS_LEFT
                                                ' For example, 60 weeks lies outside 0 to 52, so
                                                ' mvarNumValue returns to its prior value and a
                                                ' message is added.
                                                If (mvarNumValue > 52) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The number of weeks left must be in the range of 0 to 52 inclusive.")
                                                End If
                                            Case enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR
                                                If (mvarNumValue > 366) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The number of days left must be in the range of 0 to 366 inclusive.")
                                                End If
                                            Case enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH
                                                If (mvarNumValue > 31) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The number of days left must be in the range of 0 to 31 inclusive.")
                                                End If
                                        End Select
                                    Case "AmountOf"
                                        Dim i As Integer = mvarNumValue
                                        ' Same rollback pattern as AmountLeft, with the limit
                                        ' taken from mvarNumberOf as it stands when this key is
                                        ' read.
                                        mvarNumValue = CType(Val(sVal.Trim), Integer)
                                        Select Case mvarNumberOf
                                            Case enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS
                                                If (mvarNumValue > 52) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The number of the week must be in the range of 0 to 52 inclusive.")
                                                End If
                                            Case enumNUMBER_of_M_Y.DAY_OF_YEAR_IS
                                                If (mvarNumValue > 366) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The day of the year must be in the range of 0 to 366 inclusive.")
                                                End If
                                            Case enumNUMBER_of_M_Y.DAY_OF_MONTH_IS
                                                If (mvarNumValue > 31) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The day of the month must be in the range of 0 to 31 inclusive.")
                                                End If
                                        End Select
                                    Case "DateCompareType2"
                                        ' Posted values are 0 for AT, 1 for AFTER and 2 for
                                        ' BEFORE, so a blank value reads as 0 and becomes AT.
                                        mvarCompare = CType(CType(Val(sVal.Trim), Integer), enumDATE_Compare)
                                        If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
                                            stb.Append("Please select a valid date comparison type.")
                                        End If
                                    Case "NumberOfType"
                                        mvarNumberOf = CType(CType(Val(sVal.Trim), Integer), enumNUMBER_of_M_Y)
                                        If Not System.Enum.IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then
                                            stb.Append("Please select a valid time period type.")
                                        End If
                                    Case "DaysBetweenType"
                                        mvarBetweenType = CType(CType(Val(sVal.Trim), Integer), enumDAYS_BETWEEN)
                                        If Not System.Enum.IsDefined(GetType(enumDAYS_BETWEEN), mvarBetweenType) Then
                                            stb.Append("Please select weekdays or weekend days.")
                                        End If
                                    Case "DatePairStart"
                                        ' The pair strings are stored as typed, with only outer
                                        ' spaces removed, and are not parsed here.
                                        ' TriggerConfigured is where they must parse and be in
                                        ' order.
                                        mvarBetween_Start = sVal.Trim
                                    Case "DatePairEnd"
                                        mvarBetween_End = sVal.Trim
                                    Case "AmountBetween"
                                        Dim i As Integer = mvarNumValue
                                        ' The limits are 0 to 260 weekdays or 0 to 104 weekend
                                        ' days, chosen by mvarBetweenType as it stands when this
                                        ' key is read. An unset type stores the number without a
                                        ' check.
                                        mvarNumValue = CType(Val(sVal.Trim), Integer)
                                        Select Case mvarBetweenType
                                            Case enumDAYS_BETWEEN.WEEKDAYS_BETWEEN
                                                If (mvarNumValue > 260) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The number of weekdays must be in the range of 0 to 260 inclusive.")
                                                End If
                                            Case enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN
                                                If (mvarNumValue > 104) Or (mvarNumValue < 0) Then
                                                    mvarNumValue = i
                                                    stb.Append("The number of weekend days must be in the range of 0 to 104 inclusive.")
                                                End If
                                        End Select
                                    Case "SingleDates"
                                        Try
                                            ' The posted list, split on ss, replaces mvarDates
                                            ' completely, so an empty value clears every stored
                                            ' date.
                                            Me.DateString_to_Dates(sVal, ss)
                                        Catch ex As Exception
                                            stb.Append("The string of dates failed to be converted.  Dates=" & sVal & ", Exception=" & ex.Message)
                                        End Try
                                    Case Else
                                End Select
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' A failure while parsing or applying the post becomes a message. Values applied
            ' before the failure stay applied.
            stb.Append("The posted values could not be processed.  Exception=" & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the read-only sentence for the condition from the stored fields. It also normalizes
    ''' state: the date cases rewrite mvarDates without blank entries and the DOW case rewrites the
    ''' day mask, so calling it has side effects.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI

        Dim stb As New StringBuilder
        Try
            Select Case mvarTriggerSubType
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_IS)
                    stb.Append("The date is ")
                    ' No date prints a placeholder, one date prints as stored, and several are
                    ' joined with " or ", for example "The date is A or B".
                    If mvarDates.Count < 1 Then
                        stb.Append("(Not Yet Set)")
                    ElseIf mvarDates.Count = 1 Then
                        stb.Append(Dates_to_DateString())
                    Else
                        stb.Append(Dates_to_DateString(" or "))
                    End If
                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_BEFORE)
                    stb.Append("The date is before ")
                    If mvarDates.Count < 1 Then
                        stb.Append("(Not Yet Set)")
                    ElseIf mvarDates.Count = 1 Then
                        stb.Append(Dates_to_DateString())
                    Else
                        stb.Append(Dates_to_DateString(" or "))
                    End If

                Case Convert.ToInt32(enumDATE_Subtrigger.DATE_AFTER)
                    stb.Append("The date is after ")
                    If mvarDates.Count < 1 Then
                        stb.Append("(Not Yet Set)")
                    ElseIf mvarDates.Count = 1 Then
                        stb.Append(Dates_to_DateString())
                    Else
                        stb.Append(Dates_to_DateString(" or "))
                    End If
                Case Convert.ToInt32(enumDATE_Subtrigger.DOW)
                    ' With both groups present, the mask becomes 127, which also drops any bit
                    ' above the seven day bits. The next two rewrites clear and then set the same
                    ' bits, because each group value is the sum of its day bits.
                    If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) And (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
                        mvarHSDOW = CInt(HSDAY.All_Days)
                    End If
                    If (mvarHSDOW And CInt(HSDAY.Sunday)) = CInt(HSDAY.Sunday) And (mvarHSDOW And CInt(HSDAY.Saturday)) = CInt(HSDAY.Saturday) Then
                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Sunday)
                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Saturday)
                        mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Weekends)
                    End If
                    If (mvarHSDOW And CInt(HSDAY.Monday)) = CInt(HSDAY.Monday) And
                        (mvarHSDOW And CInt(HSDAY.Tuesday)) = CInt(HSDAY.Tuesday) And
                        (mvarHSDOW And CInt(HSDAY.Wednesday)) = CInt(HSDAY.Wednesday) And
                        (mvarHSDOW And CInt(HSDAY.Thursday)) = CInt(HSDAY.Thursday) And
                        (mvarHSDOW And CInt(HSDAY.Friday)) = CInt(HSDAY.Friday) Then
                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Monday)
                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Tuesday)
                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Wednesday)
                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Thursday)
                        mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Friday)
                        mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Weekdays)
                    End If
                    ' DayNames depends on the culture and starts with Sunday at index 0, which is
                    ' how the arrDays indexes below are chosen.
                    Dim arrDays() As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.DayNames
                    Dim stbd As New StringBuilder
                    Dim bFlag As Boolean = False
                    ' A negative mask is unset and 0 means no day; only a positive mask reaches
                    ' the listing below.
                    If mvarHSDOW < 0 Then
                        stb.Append("The day of the week is (Not Set)")
                    ElseIf mvarHSDOW = 0 Then
                        stb.Append("The day of the week is NONE SELECTED (Condition is never true.)")
                    Else
                        ' Group labels come first, then single days not covered by a set group, in
                        ' the order Sunday, Monday to Friday, Saturday. For example, a mask of 97
                        ' (Weekends 96 plus Monday 1) gives "Weekend days, Monday".
                        If (mvarHSDOW And CInt(HSDAY.All_Days)) = CInt(HSDAY.All_Days) Then
                            stbd.Append("Everyday")
                            bFlag = True
                        ElseIf (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Or
                            (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
                            If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Then
                                If bFlag Then stbd.Append(", ")
                                stbd.Append("Weekend days")
                                bFlag = True
                            End If
                            If (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
                                If bFlag Then stbd.Append(", ")
                                stbd.Append("Weekdays")
                                bFlag = True
                            End If
                        End If
                        ' When both groups are set, the text is already "Everyday" and no day
                        ' names are added.
                        If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) And (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
                        Else
                            If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Then
                            Else
                                If (mvarHSDOW And CInt(HSDAY.Sunday)) = CInt(HSDAY.Sunday) Then
                                    If bFlag Then stbd.Append(", ")
                                    stbd.Append(arrDays(0))
                                    bFlag = True
                                End If
                            End If
                            If (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
                            Else
                                If (mvarHSDOW And CInt(HSDAY.Monday)) = CInt(HSDAY.Monday) Then
                                    If bFlag Then stbd.Append(", ")
                                    stbd.Append(arrDays(1))
                                    bFlag = True
                                End If
                                If (mvarHSDOW And CInt(HSDAY.Tuesday)) = CInt(HSDAY.Tuesday) Then
                                    If bFlag Then stbd.Append(", ")
                                    stbd.Append(arrDays(2))
                                    bFlag = True
                                End If
                                If (mvarHSDOW And CInt(HSDAY.Wednesday)) = CInt(HSDAY.Wednesday) Then
                                    If bFlag Then stbd.Append(", ")
                                    stbd.Append(arrDays(3))
                                    bFlag = True
                                End If
                                If (mvarHSDOW And CInt(HSDAY.Thursday)) = CInt(HSDAY.Thursday) Then
                                    If bFlag Then stbd.Append(", ")
                                    stbd.Append(arrDays(4))
                                    bFlag = True
                                End If
                                If (mvarHSDOW And CInt(HSDAY.Friday)) = CInt(HSDAY.Friday) Then
                                    If bFlag Then stbd.Append(", ")
                                    stbd.Append(arrDays(5))
                                    bFlag = True
                                End If
                            End If
                            If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Then
                            Else
                                If (mvarHSDOW And CInt(HSDAY.Saturday)) = CInt(HSDAY.Saturday) Then
                                    If bFlag Then stbd.Append(", ")
                                    stbd.Append(arrDays(6))
                                    bFlag = True
                                End If
                            End If
                        End If
                    End If
                    ' Plural wording is chosen from the text itself: a comma or any group label
                    ' counts as several days. A mask of 97 prints "The days of the week are:
                    ' Weekend days, Monday", while 4 prints "The day of the week is Wednesday" in
                    ' an English culture.
                    If stbd.ToString.Contains(",") Or stbd.ToString.Contains("Weekend") Or stbd.ToString.Contains("Weekdays") Or stbd.ToString.Contains("Everyday") Then
                        stb.Append("The days of the week are: " & stbd.ToString)
                    ElseIf mvarHSDOW > 0 Then
                        stb.Append("The day of the week is " & stbd.ToString)
                    End If
                Case Convert.ToInt32(enumDATE_Subtrigger.SPECIFIC_DAY)
                    ' Each part keeps "(Invalid Selection)" when its field matches no case. The
                    ' day must equal exactly one HSDAY bit, so a group mask such as 31 shows as
                    ' invalid here.
                    Dim sDate As String = "(Invalid Selection)"
                    Dim sDay As String = "(Invalid Selection)"
                    Dim sMonth As String = "(Invalid Selection)"
                    Select Case mvarDayType
                        Case enumDAY_IS_TYPE.FIRST
                            sDate = "First"
                        Case enumDAY_IS_TYPE.SECOND
                            sDate = "Second"
                        Case enumDAY_IS_TYPE.THIRD
                            sDate = "Third"
                        Case enumDAY_IS_TYPE.FOURTH
                            sDate = "Fourth"
                        Case enumDAY_IS_TYPE.FIFTH
                            sDate = "Fifth"
                        Case enumDAY_IS_TYPE.LAST
                            sDate = "Last"
                    End Select
                    Dim arrDays() As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.DayNames
                    Select Case mvarHSDOW
                        Case CInt(HSDAY.Sunday)
                            sDay = arrDays(0)
                        Case CInt(HSDAY.Monday)
                            sDay = arrDays(1)
                        Case CInt(HSDAY.Tuesday)
                            sDay = arrDays(2)
                        Case CInt(HSDAY.Wednesday)
                            sDay = arrDays(3)
                        Case CInt(HSDAY.Thursday)
                            sDay = arrDays(4)
                        Case CInt(HSDAY.Friday)
                            sDay = arrDays(5)
                        Case CInt(HSDAY.Saturday)
                            sDay = arrDays(6)
                    End Select
                    ' MonthNames index i holds month i+1, which equals the enumHSMonth value for
                    ' January (0) through December (11).
                    Dim arrMonth() As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.MonthNames
                    Select Case mvarHSMonth
                        Case enumHSMonth.January
                            sMonth = arrMonth(0)
                        Case enumHSMonth.February
                            sMonth = arrMonth(1)
                        Case enumHSMonth.March
                            sMonth = arrMonth(2)
                        Case enumHSMonth.April
                            sMonth = arrMonth(3)
                        Case enumHSMonth.May
                            sMonth = arrMonth(4)
                        Case enumHSMonth.June
                            sMonth = arrMonth(5)
                        Case enumHSMonth.July
                            sMonth = arrMonth(6)
                        Case enumHSMonth.August
                            sMonth = arrMonth(7)
                        Case enumHSMonth.September
                            sMonth = arrMonth(8)
                        Case enumHSMonth.October
                            sMonth = arrMonth(9)
                        Case enumHSMonth.November
                            sMonth = arrMonth(10)
                        Case enumHSMonth.December
                            sMonth = arrMonth(11)
                        Case enumHSMonth.Any_Month
                            sMonth = "Any Month"
                    End Select
                    stb.Append("The date is the ")
                    stb.Append(sDate)
                    stb.Append(" ")
                    stb.Append(sDay)
                    stb.Append(" of ")
                    stb.Append(sMonth)
                Case Convert.ToInt32(enumDATE_Subtrigger.MONTH_EVEN)
                    stb.Append("The date is an EVEN day of the MONTH.")
                Case Convert.ToInt32(enumDATE_Subtrigger.MONTH_ODD)
                    stb.Append("The date is an ODD day of the MONTH.")
                Case Convert.ToInt32(enumDATE_Subtrigger.YEAR_EVEN)
                    stb.Append("The date is an EVEN day of the YEAR.")
                Case Convert.ToInt32(enumDATE_Subtrigger.YEAR_ODD)
                    stb.Append("The date is an ODD day of the YEAR.")
                Case Convert.ToInt32(enumDATE_Subtrigger.AMOUNT_LEFT)
                    stb.Append("The ")
                    Select Case mvarNumberLeft
                        Case enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH
                            stb.Append("number of days left in the month ")
                        Case enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR
                            stb.Append("number of days left in the year ")
                        Case enumD_W_LEFT_M_Y.WEEKS_LEFT
                            stb.Append("number of weeks left in the year ")
                        Case Else
                            stb.Append("(invalid time period) ")
                    End Select
                    ' BEFORE reads as "is less than" and AFTER as "is more than", the same wording
                    ' as the DateCompareType2 drop-down and the same sense as TriggerTrue's < and
                    ' > tests. An example result is "The number of days left in the month is less
                    ' than 5".
                    Select Case mvarCompare
                        Case enumDATE_Compare.AT
                            stb.Append("is ")
                        Case enumDATE_Compare.BEFORE
                            stb.Append("is less than ")
                        Case enumDATE_Compare.AFTER
                            stb.Append("is more than ")
                        Case Else
                            stb.Append("(invalid comparison) ")
                    End Select
                    stb.Append(mvarNumValue.ToString)
                Case Convert.ToInt32(enumDATE_Subtrigger.DAY_WEEK_NUMBER)
                    stb.Append("The ")
                    Select Case mvarNumberOf
                        Case enumNUMBER_of_M_Y.DAY_OF_MONTH_IS
                            stb.Append("day of the month ")
                        Case enumNUMBER_of_M_Y.DAY_OF_YEAR_IS
                            stb.Append("day of the year ")
                        Case enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS
                            stb.Append("week of the year ")
                        Case Else
                            stb.Append("(invalid time period chosen) ")
                    End Select
                    Select Case mvarCompare
                        Case enumDATE_Compare.AT
                            stb.Append("is ")
                        Case enumDATE_Compare.AFTER
                            stb.Append("is more than ")
                        Case enumDATE_Compare.BEFORE
                            stb.Append("is less than ")
                        Case Else
                            stb.Append("(invalid comparison)")
                    End Select
                    stb.Append(mvarNumValue.ToString)
                Case Convert.ToInt32(enumDATE_Subtrigger.DAYS_BETWEEN)
                    stb.Append("The number of ")
                    ' An unset type adds no type text. The pair strings are printed raw, with any
                    ' wildcards as entered.
                    Select Case mvarBetweenType
                        Case enumDAYS_BETWEEN.WEEKDAYS_BETWEEN
                            stb.Append("weekdays between ")
                        Case enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN
                            stb.Append("weekend days between ")
                    End Select
                    stb.Append(mvarBetween_Start)
                    stb.Append(" and ")
                    stb.Append(mvarBetween_End)
                    stb.Append(" ")

                    Select Case mvarCompare
                        Case enumDATE_Compare.AT
                            stb.Append("is ")
                        Case enumDATE_Compare.AFTER
                            stb.Append("is more than ")
                        Case enumDATE_Compare.BEFORE
                            stb.Append("is less than ")
                        Case Else
                            stb.Append("(invalid comparison)")
                    End Select
                    stb.Append(mvarNumValue.ToString)
                Case Else
                    Return ""
            End Select
        Catch ex As Exception

        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' DefaultValue False with IgnoreAndPopulate makes Json.NET omit a False flag on write and set
    ''' False when it is missing on read.
    ''' </summary>
    <DefaultValue(False)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
        Get
            Return mvarCondition
        End Get
        Set(value As Boolean)
            mvarCondition = value
        End Set
    End Property

    ''' <summary>
    ''' Renders two single-date pickers, DatePairStart and DatePairEnd, that accept wildcards and
    ''' preload the stored strings. An empty or blank sUnique yields no markup.
    ''' </summary>
    Private Function Select_DatePairs(ByVal sUnique As String) As String
        If String.IsNullOrEmpty(sUnique) Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""
        Dim stb As New StringBuilder
        Dim ss As String = ","
        Dim separator As String = DateTimeFormatInfo.CurrentInfo.DateSeparator
        If (separator = ",") Then
            ss = "!"
        End If

        ' The separator passed to each picker is computed the same way as in ProcessPostUI, so
        ' posted text splits consistently.
        Dim jq_dt As New clsJQuery.jqDatePicker("DatePairStart" & sUnique, "", "Events", True, ss)
        jq_dt.allowWildcards = True
        jq_dt.multipleDates = False
        jq_dt.defaultDate = mvarBetween_Start
        stb.Append(jq_dt.Build)

        stb.Append(" and ")
        jq_dt = New clsJQuery.jqDatePicker("DatePairEnd" & sUnique, "", "Events", True, ss)
        jq_dt.allowWildcards = True
        jq_dt.multipleDates = False
        jq_dt.defaultDate = mvarBetween_End
        stb.Append(jq_dt.Build)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Will build a select date control to use for multiple dates.
    ''' </summary>
    ''' <param name="sUnique"></param>
    ''' <param name="sName"></param>
    ''' <param name="AllowWildCards"></param>
    ''' <returns></returns>
    ''' <remarks>The dates in the stored list from the web page will remain selected when the date selection box opens.  
    ''' When it closes, the values in the list will be updated with the selected values.</remarks>
    Private Function Select_SingleDates(ByVal sUnique As String, ByVal sName As String, ByVal AllowWildCards As Boolean) As String
        If String.IsNullOrEmpty(sUnique) Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""
        If String.IsNullOrEmpty(sName) Then sName = ""
        ' A blank name falls back to "SingleDates", the base name ProcessPostUI expects for the
        ' date list.
        If String.IsNullOrEmpty(sName.Trim) Then sName = "SingleDates"
        Dim ss As String = ","
        Dim separator As String = DateTimeFormatInfo.CurrentInfo.DateSeparator
        If (separator = ",") Then
            ss = "!"
        End If
        Dim jq_dt As New clsJQuery.jqDatePicker(sName & sUnique, "", "Events", True, ss)
        jq_dt.allowWildcards = AllowWildCards
        jq_dt.multipleDates = True
        ' Preloading with Dates_to_DateString(ss) joins the stored dates with the same separator
        ' the picker posts back. As a side effect, it trims the list and drops blank entries.
        jq_dt.defaultDate = Dates_to_DateString(ss)
        jq_dt.width = 50
        Return jq_dt.Build()
    End Function

    ''' <summary>
    ''' Builds an Even/Odd drop-down from mvarEvenOddType: Odd is marked for MONTH_ODD and YEAR_ODD,
    ''' and Even for the other types. A "(Select)" entry is added first while the type is unset.
    ''' </summary>
    Private Function Select_EvenOdd(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("EvenOdd" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumDAY_EVENODD_TYPE), mvarEvenOddType) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        Dim bSelected As Boolean
        Select Case mvarEvenOddType
            Case enumDAY_EVENODD_TYPE.MONTH_EVEN
                bSelected = False
            Case enumDAY_EVENODD_TYPE.MONTH_ODD
                bSelected = True
            Case enumDAY_EVENODD_TYPE.YEAR_EVEN
                bSelected = False
            Case enumDAY_EVENODD_TYPE.YEAR_ODD
                bSelected = True
        End Select
        drpList.AddItem("Even", "even", CBool(IIf(bSelected, False, True)))
        drpList.AddItem("Odd", "odd", CBool(IIf(bSelected, True, False)))
        Return drpList
    End Function

    ''' <summary>
    ''' Builds a Month/Year drop-down from mvarEvenOddType: Month is marked for the two month types
    ''' and Year otherwise, with "(Select)" first while the type is unset.
    ''' </summary>
    Private Function Select_MonthYear(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("MonthYear" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumDAY_EVENODD_TYPE), mvarEvenOddType) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        Dim bSelected As Boolean
        Select Case mvarEvenOddType
            Case enumDAY_EVENODD_TYPE.MONTH_EVEN
                bSelected = True
            Case enumDAY_EVENODD_TYPE.MONTH_ODD
                bSelected = True
            Case enumDAY_EVENODD_TYPE.YEAR_EVEN
                bSelected = False
            Case enumDAY_EVENODD_TYPE.YEAR_ODD
                bSelected = False
        End Select
        drpList.AddItem("Month", "month", CBool(IIf(bSelected, True, False)))
        drpList.AddItem("Year", "year", CBool(IIf(bSelected, False, True)))
        Return drpList
    End Function

    ''' <summary>
    ''' Option values are the integer enumDAY_IS_TYPE values, which ProcessPostUI reads back with
    ''' Val under the name DayType. The stored choice is the one marked selected.
    ''' </summary>
    Private Function Select_DayType(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("DayType" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumDAY_IS_TYPE), mvarDayType) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        drpList.AddItem("First", Convert.ToInt32(enumDAY_IS_TYPE.FIRST).ToString, CBool(IIf(mvarDayType = enumDAY_IS_TYPE.FIRST, True, False)))
        drpList.AddItem("Second", Convert.ToInt32(enumDAY_IS_TYPE.SECOND).ToString, CBool(IIf(mvarDayType = enumDAY_IS_TYPE.SECOND, True, False)))
        drpList.AddItem("Third", Convert.ToInt32(enumDAY_IS_TYPE.THIRD).ToString, CBool(IIf(mvarDayType = enumDAY_IS_TYPE.THIRD, True, False)))
        drpList.AddItem("Fourth", Convert.ToInt32(enumDAY_IS_TYPE.FOURTH).ToString, CBool(IIf(mvarDayType = enumDAY_IS_TYPE.FOURTH, True, False)))
        drpList.AddItem("Fifth", Convert.ToInt32(enumDAY_IS_TYPE.FIFTH).ToString, CBool(IIf(mvarDayType = enumDAY_IS_TYPE.FIFTH, True, False)))
        drpList.AddItem("Last", Convert.ToInt32(enumDAY_IS_TYPE.LAST).ToString, CBool(IIf(mvarDayType = enumDAY_IS_TYPE.LAST, True, False)))
        Return drpList
    End Function

    ''' <summary>
    ''' Offers the three enumD_W_LEFT_M_Y periods by integer value. The posted choice also sets
    ''' which range ProcessPostUI applies to AmountLeft.
    ''' </summary>
    Private Function Select_NumberLeftType(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("NumberLeftType" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumD_W_LEFT_M_Y), mvarNumberLeft) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        drpList.AddItem("Days Left in the Month", Convert.ToInt32(enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH).ToString, CBool(IIf(mvarNumberLeft = enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH, True, False)))
        drpList.AddItem("Days Left in the Year", Convert.ToInt32(enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR).ToString, CBool(IIf(mvarNumberLeft = enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR, True, False)))
        drpList.AddItem("Weeks Left in the Year", Convert.ToInt32(enumD_W_LEFT_M_Y.WEEKS_LEFT).ToString, CBool(IIf(mvarNumberLeft = enumD_W_LEFT_M_Y.WEEKS_LEFT, True, False)))
        Return drpList
    End Function

    ''' <summary>
    ''' Offers the three enumNUMBER_of_M_Y periods by their integer values 5, 4 and 6 in display
    ''' order. The posted choice sets the AmountOf range check.
    ''' </summary>
    Private Function Select_NumberOfType(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("NumberOfType" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        drpList.AddItem("Day of the Month", Convert.ToInt32(enumNUMBER_of_M_Y.DAY_OF_MONTH_IS).ToString, CBool(IIf(mvarNumberOf = enumNUMBER_of_M_Y.DAY_OF_MONTH_IS, True, False)))
        drpList.AddItem("Day of the Year", Convert.ToInt32(enumNUMBER_of_M_Y.DAY_OF_YEAR_IS).ToString, CBool(IIf(mvarNumberOf = enumNUMBER_of_M_Y.DAY_OF_YEAR_IS, True, False)))
        drpList.AddItem("Week of the Year", Convert.ToInt32(enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS).ToString, CBool(IIf(mvarNumberOf = enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS, True, False)))
        Return drpList
    End Function

    ''' <summary>
    ''' Offers weekdays (1) or weekend days (2). The posted choice sets the AmountBetween range
    ''' check.
    ''' </summary>
    Private Function Select_DaysBetweenType(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("DaysBetweenType" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumDAYS_BETWEEN), mvarBetweenType) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        drpList.AddItem("Weekdays", Convert.ToInt32(enumDAYS_BETWEEN.WEEKDAYS_BETWEEN).ToString, CBool(IIf(mvarBetweenType = enumDAYS_BETWEEN.WEEKDAYS_BETWEEN, True, False)))
        drpList.AddItem("Weekend Days", Convert.ToInt32(enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN).ToString, CBool(IIf(mvarBetweenType = enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN, True, False)))

        Return drpList
    End Function

    ''' <summary>
    ''' Same three comparisons labelled At, Before and After, under the base name DateCompareType.
    ''' </summary>
    Private Function Select_DateCompareType(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("DateCompareType" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        drpList.AddItem("At", Convert.ToInt32(enumDATE_Compare.AT).ToString, CBool(IIf(mvarCompare = enumDATE_Compare.AT, True, False)))
        drpList.AddItem("Before", Convert.ToInt32(enumDATE_Compare.BEFORE).ToString, CBool(IIf(mvarCompare = enumDATE_Compare.BEFORE, True, False)))
        drpList.AddItem("After", Convert.ToInt32(enumDATE_Compare.AFTER).ToString, CBool(IIf(mvarCompare = enumDATE_Compare.AFTER, True, False)))
        Return drpList
    End Function

    ''' <summary>
    ''' The labels "is", "is less than" and "is more than" carry the values of AT, BEFORE and AFTER,
    ''' so the number test in TriggerTrue reads as the label says.
    ''' </summary>
    Private Function Select_DateCompareType2(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("DateCompareType2" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        drpList.AddItem("is", Convert.ToInt32(enumDATE_Compare.AT).ToString, CBool(IIf(mvarCompare = enumDATE_Compare.AT, True, False)))
        drpList.AddItem("is less than", Convert.ToInt32(enumDATE_Compare.BEFORE).ToString, CBool(IIf(mvarCompare = enumDATE_Compare.BEFORE, True, False)))
        drpList.AddItem("is more than", Convert.ToInt32(enumDATE_Compare.AFTER).ToString, CBool(IIf(mvarCompare = enumDATE_Compare.AFTER, True, False)))
        Return drpList
    End Function

    Private Function Select_SingleHSDay(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("SingleHSDay" & sUnique, "Events", True)
        ' The placeholder appears when the mask is unset, empty or one of the three group values,
        ' since none of these equals a single option. Other multi-day masks, such as 5, get
        ' neither a placeholder nor a marked option.
        If mvarHSDOW < 1 Or mvarHSDOW = CInt(HSDAY.All_Days) Or mvarHSDOW = CInt(HSDAY.Weekdays) Or mvarHSDOW = CInt(HSDAY.Weekends) Then
            drpList.AddItem("(Select Day)", "-1", True)
        End If
        Dim arrDay() As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.DayNames
        ' Option values are HSDAY bits while labels come from DayNames, where index 0 is Sunday.
        ' Each label is paired with its bit by name, not by position, for example Sunday with 64.
        drpList.AddItem(arrDay(0), Convert.ToInt32(HSDAY.Sunday).ToString, CBool(IIf(mvarHSDOW = CInt(HSDAY.Sunday), True, False)))
        drpList.AddItem(arrDay(1), Convert.ToInt32(HSDAY.Monday).ToString, CBool(IIf(mvarHSDOW = CInt(HSDAY.Monday), True, False)))
        drpList.AddItem(arrDay(2), Convert.ToInt32(HSDAY.Tuesday).ToString, CBool(IIf(mvarHSDOW = CInt(HSDAY.Tuesday), True, False)))
        drpList.AddItem(arrDay(3), Convert.ToInt32(HSDAY.Wednesday).ToString, CBool(IIf(mvarHSDOW = CInt(HSDAY.Wednesday), True, False)))
        drpList.AddItem(arrDay(4), Convert.ToInt32(HSDAY.Thursday).ToString, CBool(IIf(mvarHSDOW = CInt(HSDAY.Thursday), True, False)))
        drpList.AddItem(arrDay(5), Convert.ToInt32(HSDAY.Friday).ToString, CBool(IIf(mvarHSDOW = CInt(HSDAY.Friday), True, False)))
        drpList.AddItem(arrDay(6), Convert.ToInt32(HSDAY.Saturday).ToString, CBool(IIf(mvarHSDOW = CInt(HSDAY.Saturday), True, False)))
        Return drpList
    End Function

    ''' <summary>
    ''' Renders the DOW checkboxes with groups collapsed. All days shows only All Days; otherwise a
    ''' Weekends box appears only while that group is set, a Weekdays box always appears, and
    ''' single-day boxes appear just for days no set group covers. Like FormatUI, it first rewrites
    ''' mvarHSDOW into group form.
    ''' </summary>
    Private Function Select_HSDay(ByVal sUnique As String) As String
        If String.IsNullOrEmpty(sUnique) Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) Then Return ""
        Dim stb As New StringBuilder
        Dim drpCheck As clsJQuery.jqCheckBox
        If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) And (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
            mvarHSDOW = CInt(HSDAY.All_Days)
        End If
        If (mvarHSDOW And CInt(HSDAY.Sunday)) = CInt(HSDAY.Sunday) And (mvarHSDOW And CInt(HSDAY.Saturday)) = CInt(HSDAY.Saturday) Then
            mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Sunday)
            mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Saturday)
            mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Weekends)
        End If
        If (mvarHSDOW And CInt(HSDAY.Monday)) = CInt(HSDAY.Monday) And
            (mvarHSDOW And CInt(HSDAY.Tuesday)) = CInt(HSDAY.Tuesday) And
            (mvarHSDOW And CInt(HSDAY.Wednesday)) = CInt(HSDAY.Wednesday) And
            (mvarHSDOW And CInt(HSDAY.Thursday)) = CInt(HSDAY.Thursday) And
            (mvarHSDOW And CInt(HSDAY.Friday)) = CInt(HSDAY.Friday) Then
            mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Monday)
            mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Tuesday)
            mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Wednesday)
            mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Thursday)
            mvarHSDOW = mvarHSDOW And Not CInt(HSDAY.Friday)
            mvarHSDOW = mvarHSDOW Or CInt(HSDAY.Weekdays)
        End If
        Dim arrDays() As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.DayNames
        ' For example, a mask of 96 shows Weekends checked, Weekdays unchecked and boxes for
        ' Monday to Friday. Sunday and Saturday are hidden because the Weekends box stands for
        ' them.
        If (mvarHSDOW And CInt(HSDAY.All_Days)) = CInt(HSDAY.All_Days) Then
            drpCheck = New clsJQuery.jqCheckBox("HSDayAllDays" & sUnique, "All Days", "Events", True, True)
            drpCheck.checked = True
            stb.Append(drpCheck.Build)
        ElseIf (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Or (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
            If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Then
                drpCheck = New clsJQuery.jqCheckBox("HSDayWeekends" & sUnique, "Weekends", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends), True, False))
                stb.Append(drpCheck.Build & Web_UI_Util.AddNBSP(2))
            End If
            If (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
            End If
        End If

        If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) And (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
        Else
            ' The Weekdays box appears in every case except all days, so the weekday group can be
            ' switched on from any partial mask.
            drpCheck = New clsJQuery.jqCheckBox("HSDayWeekdays" & sUnique, "Weekdays", "Events", True, True)
            drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays), True, False))
            stb.Append(drpCheck.Build & Web_UI_Util.AddNBSP(2))
            If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Then
            Else
                ' Single-day boxes have an empty label, and the culture's day name is appended
                ' after each one.
                drpCheck = New clsJQuery.jqCheckBox("HSDaySunday" & sUnique, "", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Sunday)) = CInt(HSDAY.Sunday), True, False))
                stb.Append(drpCheck.Build)
                stb.Append(arrDays(0) & Web_UI_Util.AddNBSP(2))
            End If
            If (mvarHSDOW And CInt(HSDAY.Weekdays)) = CInt(HSDAY.Weekdays) Then
            Else
                drpCheck = New clsJQuery.jqCheckBox("HSDayMonday" & sUnique, "", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Monday)) = CInt(HSDAY.Monday), True, False))
                stb.Append(drpCheck.Build)
                stb.Append(arrDays(1) & Web_UI_Util.AddNBSP(2))
                drpCheck = New clsJQuery.jqCheckBox("HSDayTuesday" & sUnique, "", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Tuesday)) = CInt(HSDAY.Tuesday), True, False))
                stb.Append(drpCheck.Build)
                stb.Append(arrDays(2) & Web_UI_Util.AddNBSP(2))
                drpCheck = New clsJQuery.jqCheckBox("HSDayWednesday" & sUnique, "", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Wednesday)) = CInt(HSDAY.Wednesday), True, False))
                stb.Append(drpCheck.Build)
                stb.Append(arrDays(3) & Web_UI_Util.AddNBSP(2))
                drpCheck = New clsJQuery.jqCheckBox("HSDayThursday" & sUnique, "", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Thursday)) = CInt(HSDAY.Thursday), True, False))
                stb.Append(drpCheck.Build)
                stb.Append(arrDays(4) & Web_UI_Util.AddNBSP(2))
                drpCheck = New clsJQuery.jqCheckBox("HSDayFriday" & sUnique, "", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Friday)) = CInt(HSDAY.Friday), True, False))
                stb.Append(drpCheck.Build)
                stb.Append(arrDays(5) & Web_UI_Util.AddNBSP(2))
            End If
            If (mvarHSDOW And CInt(HSDAY.Weekends)) = CInt(HSDAY.Weekends) Then
            Else
                drpCheck = New clsJQuery.jqCheckBox("HSDaySaturday" & sUnique, "", "Events", True, True)
                drpCheck.checked = CBool(IIf((mvarHSDOW And CInt(HSDAY.Saturday)) = CInt(HSDAY.Saturday), True, False))
                stb.Append(drpCheck.Build)
                stb.Append(arrDays(6))
            End If
        End If
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Option values 0 to 11 are the enumHSMonth numbers for January to December, and 12 is
    ''' Any_Month. The placeholder appears while mvarHSMonth is undefined.
    ''' </summary>
    Private Function Select_Month(ByVal sUnique As String) As clsJQuery.jqDropList
        If String.IsNullOrEmpty(sUnique) Then Return Nothing
        If String.IsNullOrEmpty(sUnique.Trim) Then Return Nothing
        Dim drpList As New clsJQuery.jqDropList("MonthName" & sUnique, "Events", True)
        If Not System.Enum.IsDefined(GetType(enumHSMonth), mvarHSMonth) Then
            drpList.AddItem("(Select)", "-1", True)
        End If
        Dim arrMonth() As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.MonthNames
        ' MonthNames carries a thirteenth entry for thirteen-month calendars, so the loop stops at
        ' index 11.
        For i As Integer = 0 To 11
            drpList.AddItem(arrMonth(i), i.ToString, CBool(IIf(CInt(mvarHSMonth) = i, True, False)))
        Next
        drpList.AddItem("Any Month", 12.ToString, CBool(IIf(mvarHSMonth = enumHSMonth.Any_Month, True, False)))
        Return drpList
    End Function


#End Region
#Region "Properties for API"

    ''' <summary>
    ''' Sets or gets the the amount between (number of weekdays between or weekend days between)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AmountBetween() As Integer
        Get
            ' Returns the shared mvarNumValue. AmountOf and AmountLeft return the same field, and
            ' which meaning applies follows the current sub-type.
            Return mvarNumValue
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the date in string format that is the start of the period of time
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DatePairStart() As String
        Get
            ' Returns the start text as posted, possibly holding wildcards, not a parsed date.
            Return mvarBetween_Start
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the date in string format that is at the end of the period of time
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DatePairEnd() As String
        Get
            ' Returns the end text as posted, possibly holding wildcards, not a parsed date.
            Return mvarBetween_End
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the Weekdays or Weekend days from enumDAYS_BETWEEN as integer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DaysBetweenType() As Integer
        Get
            ' Gives -1 while unset, otherwise 1 for weekdays or 2 for weekend days.
            Return CType(mvarBetweenType, Integer)
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the number type (day of year, month, week of year) from enumNUMBER_of_M_Y as integer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NumberOfType() As Integer
        Get
            ' Gives -1 while unset, otherwise 4, 5 or 6 for DAY_OF_YEAR_IS, DAY_OF_MONTH_IS or
            ' WEEK_OF_YEAR_IS.
            Return CType(mvarNumberOf, Integer)
        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property AmountOf() As Integer
        Get
            ' Same shared field as AmountBetween and AmountLeft.
            Return mvarNumValue
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the number left (Day, month, week) from enumD_W_LEFT_M_Y as integer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NumberLeftType() As Integer
        Get
            ' Gives -1 while unset, otherwise 1 for days left in the year, 2 for days left in the
            ' month or 3 for weeks left.
            Return CType(mvarNumberLeft, Integer)
        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Property AmountLeft() As Integer
        Get
            ' Same shared field as AmountBetween and AmountOf.
            Return mvarNumValue
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the comparison type from enumDATE_Compare as integer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DateCompareType2() As Integer
        Get
            ' Gives 0 for AT, 1 for AFTER or 2 for BEFORE. It gives -1 after the DOW, SPECIFIC_DAY
            ' and even/odd sub-types have cleared it.
            Return CType(mvarCompare, Integer)
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the day from enumDAY_IS_TYPE as integer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DayType() As Integer
        Get
            ' Gives the integer nth choice, or -1 while unset.
            Return CType(mvarDayType, Integer)
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Sets or gets the HSDay HSDOW (day of week) as an integer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SingleHSDay() As Integer
        Get
            ' Returns the whole mask, not necessarily a single day. ProcessPostUI stores one bit
            ' for SPECIFIC_DAY, but a group mask left by DOW can still be here.
            Return CType(mvarHSDOW, Integer)
        End Get
        Set(value As Integer)

        End Set
    End Property
    Public Property MonthName() As Integer
        Get
            ' Gives 0 to 11 for January to December, 12 for any month, or -1 while unset.
            Return CType(mvarHSMonth, Integer)
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Returns the selected days of the week as an Integer value.  To convert to a day of week, use the HSDAY enumeration as integers.
    ''' To convert to the same convention as the .Net day of week, use the ConvertHSDOWToNetDOW value to convert to the NET Day of week.
    ''' So Sunday = 0, Monday = 1... Saturday = 6
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDOW() As Integer
        ' The value is the HSDAY mask, with Monday 1 and Sunday 64. It cannot be cast straight to
        ' DayOfWeek, where Sunday is 0 and Monday 1.
        Return mvarHSDOW
    End Function
    ''' <summary>
    ''' Gets an array list of dates for the date condition.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDates() As List(Of String)
        ' Returns the list object held in mvarDates, not a copy, so a caller's changes affect this
        ' condition. DateString_to_Dates later assigns a new list, after which a reference
        ' obtained here no longer follows the condition.
        Return mvarDates
    End Function
    ''' <summary>
    ''' Adds a date to the date array list.  It will not check for duplicates before adding the date to the list.
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <remarks></remarks>
    Public Sub AddDateToList(dt As DateTime)
        Try
            ' ToShortDateString follows the current culture, so the stored text uses that
            ' culture's short date pattern. The same date can be added twice.
            mvarDates.Add(dt.ToShortDateString)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes a date from the date array list.  Will do nothing if error.
    ''' </summary>
    ''' <param name="sdt"></param>
    ''' <remarks></remarks>
    Public Sub DeleteDateFromList(sdt As String)
        Try
            ' List.Remove matches the exact string and removes only its first occurrence, so sdt
            ' must be written exactly as stored.
            mvarDates.Remove(sdt)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub AddSingleDate(dt As DateTime)
        Try
            ' Routing one date through DateString_to_Dates replaces the whole list instead of
            ' appending, unlike AddDateToList.
            Me.DateString_to_Dates(dt.ToShortDateString, ",")
        Catch ex As Exception

        End Try
    End Sub


#End Region
#Region "JSON Dates Storage Support for Web Page"
    ''' <summary>
    ''' JSON dates are stored in a list of strings in this object
    ''' </summary>
    ''' <remarks></remarks>
    Public mvarDates As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Start and end of the DAYS_BETWEEN range, kept as entered. TriggerConfigured parses them
    ''' after DateStringReplaceWildcards, and TriggerTrue parses them after DateStringDisplayFormat.
    ''' </summary>
    Public mvarBetween_Start As String = ""
    Public mvarBetween_End As String = ""

    Private mvarDateBeforeAfter As String = ""

    ''' <summary>
    ''' Returns the date strings to display
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Dates_to_DateString(ByVal Sep As String) As String
        ' A blank separator becomes a comma. A padded separator such as " or " has non-blank
        ' content, so it is kept with its spaces.
        If String.IsNullOrEmpty(Sep) Then Sep = ""
        If String.IsNullOrEmpty(Sep.Trim) Then Sep = ","
        If mvarDates Is Nothing Then Return ""
        If mvarDates.Count < 1 Then Return ""
        ' Blank entries are dropped and the rest trimmed, and the output joins the same entries.
        ' For example, entries "A ", "" and "B" with "," give "A,B" and leave mvarDates holding
        ' "A" and "B".
        Dim dtList As New List(Of String)
        For Each sdte As String In mvarDates
            If String.IsNullOrEmpty(sdte) Then Continue For
            If String.IsNullOrEmpty(sdte.Trim) Then Continue For
            dtList.Add(sdte.Trim)
        Next
        ' Clearing and refilling keeps the same list object, so a reference obtained from GetDates
        ' sees the cleaned entries.
        mvarDates.Clear()
        Dim started As Boolean = False
        Dim sOut As String = ""
        For Each sdte As String In dtList
            mvarDates.Add(sdte)
            If Not started Then
                sOut = sdte
                started = True
            Else
                sOut = sOut & Sep & sdte
            End If
        Next
        Return sOut
    End Function
    ''' <summary>
    ''' Same cleanup as the overload above, but joins with a single space. FormatUI uses it only
    ''' when one date is stored.
    ''' </summary>
    Private Function Dates_to_DateString() As String
        If mvarDates Is Nothing Then Return ""
        If mvarDates.Count < 1 Then Return ""
        Dim dtList As New List(Of String)
        For Each sdte As String In mvarDates
            If String.IsNullOrEmpty(sdte) Then Continue For
            If String.IsNullOrEmpty(sdte.Trim) Then Continue For
            dtList.Add(sdte.Trim)
        Next
        mvarDates.Clear()
        Dim started As Boolean = False
        Dim sOut As String = ""
        For Each sdte As String In dtList
            mvarDates.Add(sdte)
            If Not started Then
                sOut = sdte
                started = True
            Else
                sOut = sOut & " " & sdte
            End If
        Next
        Return sOut
    End Function
    ''' <summary>
    ''' Saves dates into a list of string date values.  Will overwrite the values in the list.  Seperator shares what value spaces the values in the string.
    ''' </summary>
    ''' <param name="sIN"></param>
    ''' <remarks></remarks>
    Private Sub DateString_to_Dates(ByVal sIN As String, ByVal Sep As String)
        ' A blank separator becomes a comma. Only the first character of Sep is used, because the
        ' Split below converts it to Char.
        If String.IsNullOrEmpty(Sep) Then Sep = ""
        If String.IsNullOrEmpty(Sep.Trim) Then Sep = ","
        Dim dtList As New List(Of String)
        ' Empty or blank input clears the list, which is how an emptied date picker removes every
        ' date.
        If String.IsNullOrEmpty(sIN) Then
            mvarDates.Clear()
            Exit Sub
        End If
        If String.IsNullOrEmpty(sIN.Trim) Then
            mvarDates.Clear()
            Exit Sub
        End If
        Dim arrString() As String = sIN.Split(CType(Sep, Char))
        If arrString Is Nothing Then
            mvarDates.Clear()
            Exit Sub
        End If
        If arrString.Count < 1 Then
            mvarDates.Clear()
            Exit Sub
        End If
        For Each sdte As String In arrString
            If String.IsNullOrEmpty(sdte) Then Continue For
            If String.IsNullOrEmpty(sdte.Trim) Then Continue For
            dtList.Add(sdte.Trim)
        Next
        ' Assigning a new list instead of refilling the old one detaches any reference obtained
        ' earlier from GetDates.
        mvarDates = dtList
    End Sub


    ''' <summary>
    ''' Returns Nothing, which for a Date is its minimum value, when the text is empty or cannot be
    ''' read; callers test for that value to skip an entry. The text first goes through
    ''' DateStringDisplayFormat. A numeric result that Date.TryParse rejects is then tried against
    ''' the month-only formats M, MM and MMM.
    ''' </summary>
    Private Function ParseDateString(ByVal dte As String) As Date
        If Global_Utils.StringIsNullOrEmpty(dte) Then Return Nothing
        Dim sMMM As String = ""
        Dim datemonth As Date = Nothing

        sMMM = Global_Utils.DateStringDisplayFormat(dte, True)
        If Not Date.TryParse(sMMM, datemonth) Then ' this will try to parse the string in the expected display format
            If IsNumeric(sMMM) Then ' must be m, mm, or mmm, ok, m wasn't handled before...
                Try
                    Dim sFmtS() As String = {"M", "MM", "MMM"} ' one month string formats
                    datemonth = Date.ParseExact(sMMM, sFmtS, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault)
                Catch ex As Exception
                    If sMMM = "" Then
                        datemonth = DateAdd(DateInterval.Minute, 0, TimeSpan.Zero)
                    Else
                        datemonth = Nothing
                    End If
                End Try
            Else
                datemonth = Nothing
            End If
        End If
        Return datemonth
    End Function
    ''' <summary>
    ''' Splits on commas only, parses each piece with ParseDateString and drops pieces that come
    ''' back as Nothing. A null or blank input returns Nothing rather than an empty list.
    ''' </summary>
    Private Function myDateStringToCollection(ByVal DS As String) As List(Of Date)
        If DS Is Nothing Then Return Nothing
        If DS.Trim = "" Then Return Nothing
        Dim ListDates As New List(Of Date)
        Dim i As Integer
        Dim datemonth As Date
        Dim arrSplit() As String = Split(DS, ",")
        For i = 0 To UBound(arrSplit)
            If String.IsNullOrEmpty(arrSplit(i)) Then Continue For
            If String.IsNullOrEmpty(arrSplit(i).Trim) Then Continue For
            Try
                datemonth = ParseDateString(arrSplit(i).Trim)
                If Not datemonth = Nothing Then ListDates.Add(datemonth)
            Catch ex As Exception
            End Try
        Next
        Return ListDates
    End Function

#End Region
#Region "Trigger Functions"
    ''' <summary>
    ''' Reduces a mask to one .NET DayOfWeek by testing Monday through Saturday, then Sunday, so the
    ''' first set bit in that order wins. For example, 33 (Monday 1 plus Saturday 32) gives Monday,
    ''' and 0 also gives Monday.
    ''' </summary>
    Private Function ConvertHSDOWToNetDOW(ByVal hsDOW As Integer) As Integer
        ' The And result is an Integer that is converted implicitly, so any nonzero overlap counts
        ' as True.
        If (hsDOW And CInt(HSDAY.Monday)) Then
            Return CInt(DayOfWeek.Monday)
        ElseIf (hsDOW And CInt(HSDAY.Tuesday)) Then
            Return CInt(DayOfWeek.Tuesday)
        ElseIf (hsDOW And CInt(HSDAY.Wednesday)) Then
            Return CInt(DayOfWeek.Wednesday)
        ElseIf (hsDOW And CInt(HSDAY.Thursday)) Then
            Return CInt(DayOfWeek.Thursday)
        ElseIf (hsDOW And CInt(HSDAY.Friday)) Then
            Return CInt(DayOfWeek.Friday)
        ElseIf (hsDOW And CInt(HSDAY.Saturday)) Then
            Return CInt(DayOfWeek.Saturday)
        ElseIf (hsDOW And CInt(HSDAY.Sunday)) Then
            Return CInt(DayOfWeek.Sunday)
        Else
            Return CInt(DayOfWeek.Monday)
        End If

    End Function
    ''' <summary>
    ''' Passes in the date to test.  Use DateTime.Now if checking to see if the trigger should be True now.
    ''' </summary>
    ''' <param name="TimeVal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TriggerTrue(ByVal TimeVal As DateTime) As Boolean
        ' TimeVal is used by the stored-date, day-of-week, specific-day and even/odd branches. The
        ' counting branches further down work from the clock or from the stored pair instead.
        Dim TrigDate As DateTime = TimeVal
        Dim MyDateTrigger As enumDATE_Subtrigger = CType(mvarTriggerSubType, enumDATE_Subtrigger)
        ' A sub-type number outside the enum is rejected before any branch runs.
        If Not System.Enum.IsDefined(GetType(enumDATE_Subtrigger), MyDateTrigger) Then Return False

        Select Case MyDateTrigger
            Case enumDATE_Subtrigger.DATE_IS
                ' time interval check entered value to see if it is on the same date as specified time interval, ignores time of day
                Dim ListDates As New List(Of Date)
                Dim dteTrig As Date
                Dim datemonth As Date

                ' Entries that fail to parse are skipped. The condition is true if any remaining
                ' date falls on the same calendar day as TimeVal; with no match the Select ends
                ' and the final Return False applies.
                If mvarDates Is Nothing Then Return False
                If mvarDates.Count < 1 Then Return False
                For Each sDate As String In mvarDates
                    If Global_Utils.StringIsNullOrEmpty(sDate) Then Continue For
                    datemonth = ParseDateString(sDate)
                    If Date.Equals(datemonth, Nothing) Then Continue For
                    ListDates.Add(datemonth)
                Next
                For Each dteTrig In ListDates
                    If Date.Equals(TrigDate.Date, dteTrig.Date) Then Return True
                Next

            Case enumDATE_Subtrigger.DATE_BEFORE
                ' Returns true if trigger is before the specified time and false if time is not before
                For Each sDate As String In mvarDates
                    If Global_Utils.StringIsNullOrEmpty(sDate) Then Continue For
                    Dim datemonth As Date = Nothing
                    datemonth = ParseDateString(sDate)
                    If (Date.Equals(datemonth.Date, Nothing)) Then Return False
                    If (TrigDate.Date < datemonth.Date) Then Continue For
                    Return False
                Next
                Return True ' the trigger date was before the specified date

            Case enumDATE_Subtrigger.DATE_AFTER
                ' Returns true if trigger is after the specified time and false otherwise.
                For Each sDate As String In mvarDates
                    If Global_Utils.StringIsNullOrEmpty(sDate) Then Continue For
                    Dim datemonth As Date = Nothing
                    datemonth = ParseDateString(sDate)
                    If (Date.Equals(datemonth.Date, Nothing)) Then Return False
                    If (TrigDate.Date > datemonth.Date) Then Continue For
                    Return False
                Next
                Return True ' the trigger date was after the specified date
            Case enumDATE_Subtrigger.DOW
                ' Returns the boolean value of type of day. Weekday, even, odd, etc...
                If (mvarHSDOW And CInt(HSDay.All_Days)) = 127 Then Return True ' all days selected
                ' Each day passes on its own bit or on its full group, so Saturday is true for a
                ' mask of 32 or 96 and Wednesday for a mask of 4 or 31. A day whose bit is clear
                ' falls to the final False.
                Select Case TrigDate.DayOfWeek
                    Case DayOfWeek.Sunday
                        If (mvarHSDOW And CInt(HSDay.Sunday)) = CInt(HSDay.Sunday) Then Return True
                        If (mvarHSDOW And CInt(HSDay.Weekends)) = CInt(HSDay.Weekends) Then Return True
                    Case DayOfWeek.Monday
                        If (mvarHSDOW And CInt(HSDay.Monday)) = CInt(HSDay.Monday) Then Return True
                        If (mvarHSDOW And CInt(HSDay.Weekdays)) = CInt(HSDay.Weekdays) Then Return True
                    Case DayOfWeek.Tuesday
                        If (mvarHSDOW And CInt(HSDay.Tuesday)) = CInt(HSDay.Tuesday) Then Return True
                        If (mvarHSDOW And CInt(HSDay.Weekdays)) = CInt(HSDay.Weekdays) Then Return True
                    Case DayOfWeek.Wednesday
                        If (mvarHSDOW And CInt(HSDay.Wednesday)) = CInt(HSDay.Wednesday) Then Return True
                        If (mvarHSDOW And CInt(HSDay.Weekdays)) = CInt(HSDay.Weekdays) Then Return True
                    Case DayOfWeek.Thursday
                        If (mvarHSDOW And CInt(HSDay.Thursday)) = CInt(HSDay.Thursday) Then Return True
                        If (mvarHSDOW And CInt(HSDay.Weekdays)) = CInt(HSDay.Weekdays) Then Return True
                    Case DayOfWeek.Friday
                        If (mvarHSDOW And CInt(HSDay.Friday)) = CInt(HSDay.Friday) Then Return True
                        If (mvarHSDOW And CInt(HSDay.Weekdays)) = CInt(HSDay.Weekdays) Then Return True
                    Case DayOfWeek.Saturday
                        If (mvarHSDOW And CInt(HSDay.Saturday)) = CInt(HSDay.Saturday) Then Return True
                        If (mvarHSDOW And CInt(HSDay.Weekends)) = CInt(HSDay.Weekends) Then Return True
                End Select
                Return False ' day of the week is incorrect
            Case enumDATE_Subtrigger.SPECIFIC_DAY
                ' Returns the boolean value if it is the specified day of the week of the specified week of month of the specified month or any month.
                ' daytype - 1 = "First", 2 = "Second", 3 = "Third", 4 = "Fourth", 5 = "Last", 6 = "Fifth"
                ' Precalculates the day and compares to it.  Similar to holiday calculation.

                If Not System.Enum.IsDefined(GetType(enumDAY_IS_TYPE), mvarDayType) Then Return False
                ' ValidHSDay accepts any nonempty mask, so group masks reach the weekday and
                ' weekend branches below.
                If Not ValidHSDay(mvarHSDOW) Then Return False
                If Not System.Enum.IsDefined(GetType(enumHSMonth), mvarHSMonth) Then Return False

                Dim datemonth As Date
                ' With Any_Month the reference date is today's date. Otherwise it is the first of
                ' the chosen month in the current year, built from the culture's month name;
                ' GetMonthName takes 1 to 12, hence the +1 on the zero-based enumHSMonth value.
                If mvarHSMonth = enumHSMonth.Any_Month Then
                    datemonth = Date.Parse(Now.ToShortDateString)
                Else
                    Dim MyMonStr As String = CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(CType(mvarHSMonth, Integer) + 1) ' convert to a string name of the month
                    datemonth = Date.Parse(MyMonStr & " 1, " & Year(Now).ToString)
                End If


                ' The weekday group is tested first, so a mask holding both Weekdays and
                ' Weekends takes this branch. For every nth choice except LAST, the earliest
                ' weekday of the month is found and then moved forward by the integer value of
                ' mvarDayType minus one, in weekdays, skipping Saturday and Sunday. For example,
                ' a first weekday on Friday moved forward 3 weekdays lands on Wednesday.
                If (mvarHSDOW And CInt(HSDay.Weekdays)) = CInt(HSDay.Weekdays) Then ' weekdays only was selected. This will also catch the select day of all days self select of week-day since daytype was set to LAST or FIRST.
                    ' calculate the weeknumber of the day/daytype/month and adjust for weekend days if falls on weekend.  
                    ' Not 100% certain this is what Homeseer does.
                    Dim sdt As Date = Date.MinValue
                    Dim TempDate As Date
                    ' For LAST, GetSpecialDay_Real is asked for each of Monday to Friday with the
                    ' LAST choice, and the latest result becomes the target.
                    If mvarDayType = enumDAY_IS_TYPE.LAST Then
                        ' get the late date of the weekdays
                        For i As Integer = CInt(DayOfWeek.Monday) To CInt(DayOfWeek.Friday)
                            TempDate = Global_Utils.GetSpecialDay_Real(i, mvarDayType, datemonth, False)
                            If TempDate > sdt Then sdt = TempDate
                        Next
                    Else
                        ' get the earliest date of the weekdays
                        sdt = Date.MaxValue
                        ' For every other choice, the earliest of the FIRST results for Monday to
                        ' Friday is the starting weekday.
                        For i As Integer = CInt(DayOfWeek.Monday) To CInt(DayOfWeek.Friday)
                            TempDate = Global_Utils.GetSpecialDay_Real(i, enumDAY_IS_TYPE.FIRST, datemonth, False)
                            If TempDate < sdt Then sdt = TempDate
                        Next
                        TempDate = sdt
                        For n As Integer = 1 To CInt(mvarDayType - 1)
                            sdt = DateAdd(DateInterval.Day, 1, sdt)
                            If sdt.DayOfWeek = DayOfWeek.Saturday Then sdt = DateAdd(DateInterval.Day, 2, sdt)
                        Next
                    End If
                    ' compare the date with out time
                    If TrigDate.Date = sdt.Date Then Return True
                ElseIf (mvarHSDOW And CInt(HSDay.Weekends)) = CInt(HSDay.Weekends) Then
                    ' calculate the dates and adjust if needed.
                    Dim sdt As Date = Date.MinValue
                    Dim TempDate As Date
                    If mvarDayType = enumDAY_IS_TYPE.LAST Then
                        ' get the late date of the weekends
                        For i As Integer = CInt(DayOfWeek.Sunday) To CInt(DayOfWeek.Saturday) Step 6
                            TempDate = Global_Utils.GetSpecialDay_Real(i, mvarDayType, datemonth, False)
                            If TempDate > sdt Then sdt = TempDate
                        Next
                    Else
                        ' get the earliest date of the weekends
                        sdt = Date.MaxValue
                        For i As Integer = CInt(DayOfWeek.Sunday) To CInt(DayOfWeek.Saturday) Step 6
                            TempDate = Global_Utils.GetSpecialDay_Real(i, enumDAY_IS_TYPE.FIRST, datemonth, False)
                            If TempDate < sdt Then sdt = TempDate
                        Next
                    End If
                    ' Counts weekend days in order from the first one. If the first is a Saturday
                    ' on day 1, the weekend days are 1, 2, 8, 9 and 15, reached by adding 0, 1, 7,
                    ' 8 and 14. If it is a Sunday on day 1, they are 1, 7, 8, 14 and 15, reached
                    ' by adding 0, 6, 7, 13 and 14. LAST needs no adjustment.
                    Select Case mvarDayType
                        Case enumDAY_IS_TYPE.FIRST
                            ' no adjustment needed.
                        Case enumDAY_IS_TYPE.SECOND
                            If sdt.DayOfWeek = DayOfWeek.Saturday Then
                                sdt = DateAdd(DateInterval.Day, 1, sdt) ' first saturday + 1 day = sunday
                            ElseIf sdt.DayOfWeek = DayOfWeek.Sunday Then
                                sdt = DateAdd(DateInterval.Day, 6, sdt) ' first sunday + 6 days = saturday
                            End If
                        Case enumDAY_IS_TYPE.THIRD
                            sdt = DateAdd(DateInterval.Day, 7, sdt) ' falls the same day of the week as the first of the month or year
                        Case enumDAY_IS_TYPE.FOURTH
                            If sdt.DayOfWeek = DayOfWeek.Saturday Then
                                sdt = DateAdd(DateInterval.Day, 8, sdt) ' first saturday + 8 days = sunday next week
                            ElseIf sdt.DayOfWeek = DayOfWeek.Sunday Then
                                sdt = DateAdd(DateInterval.Day, 13, sdt) ' first sunday + 13 days = saturday next week
                            End If
                        Case enumDAY_IS_TYPE.FIFTH
                            If sdt.DayOfWeek = DayOfWeek.Saturday Then
                                sdt = DateAdd(DateInterval.Day, 14, sdt) ' first saturday + 14 days = saturday two weeks later
                            ElseIf sdt.DayOfWeek = DayOfWeek.Sunday Then
                                sdt = DateAdd(DateInterval.Day, 14, sdt) ' first sunday + 14 days = sunday two weeks later
                            End If
                    End Select
                    If TrigDate.Date = sdt.Date Then Return True ' if the same value, day values match
                Else
                    ' use get special day function normally.
                    Dim TriggerDay As DayOfWeek = CType(ConvertHSDOWToNetDOW(mvarHSDOW), DayOfWeek)
                    ' A single day, or any multi-day mask that is not a group, is reduced by
                    ' ConvertHSDOWToNetDOW to its first day in Monday-to-Sunday order.
                    Dim datehold As Date = Global_Utils.GetSpecialDay_Real(TriggerDay, mvarDayType, datemonth, False)
                    ' compare the date with out time
                    If TrigDate.Date = datehold.Date Then Return True
                End If
                Return False ' Value not found.  Not True.
            Case enumDATE_Subtrigger.MONTH_EVEN, enumDATE_Subtrigger.MONTH_ODD, enumDATE_Subtrigger.YEAR_EVEN, enumDATE_Subtrigger.YEAR_ODD
                ' Returns true if the month or year is even or odd as specified.
                Dim temp As enumDAY_EvenOdd
                ' The branch follows mvarEvenOddType, not the sub-type number, so the
                ' TriggerSubType setter must have preset it; while it is unset no case matches and
                ' the result is False. Month types call EvenOddMonth_Real and year types
                ' EvenOddDay_Real.
                Select Case mvarEvenOddType
                    Case enumDAY_EVENODD_TYPE.MONTH_EVEN
                        temp = Global_Utils.EvenOddMonth_Real(TrigDate)
                        If temp = enumDAY_EvenOdd.Even Then Return True
                    Case enumDAY_EVENODD_TYPE.MONTH_ODD
                        temp = Global_Utils.EvenOddMonth_Real(TrigDate)
                        If temp = enumDAY_EvenOdd.Odd Then Return True
                    Case enumDAY_EVENODD_TYPE.YEAR_EVEN
                        temp = Global_Utils.EvenOddDay_Real(TrigDate)
                        If temp = enumDAY_EvenOdd.Even Then Return True
                    Case enumDAY_EVENODD_TYPE.YEAR_ODD
                        temp = Global_Utils.EvenOddDay_Real(TrigDate)
                        If temp = enumDAY_EvenOdd.Odd Then Return True
                End Select
                Return False
            Case enumDATE_Subtrigger.DAY_WEEK_NUMBER
                ' Returns true if the day, month, or week number at today point in time is at, less than or after what is currently passed in.
                If Not System.Enum.IsDefined(GetType(enumNUMBER_of_M_Y), mvarNumberOf) Then Return False
                If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then Return False
                If mvarNumValue < 1 Then Return False

                Dim iTemp As Integer
                Select Case mvarNumberOf
                    Case enumNUMBER_of_M_Y.DAY_OF_YEAR_IS
                        If mvarNumValue > 366 Then Return False
                        ' These values are read from Now, so the answer reflects the clock at the
                        ' moment of the call, not TimeVal.
                        iTemp = Now.DayOfYear
                    Case enumNUMBER_of_M_Y.DAY_OF_MONTH_IS
                        If mvarNumValue > 31 Then Return False
                        iTemp = Now.Day
                    Case enumNUMBER_of_M_Y.WEEK_OF_YEAR_IS
                        If mvarNumValue > 52 Then Return False
                        iTemp = Global_Utils.WeekNumber_Real(Now, 0)

                End Select
                Select Case mvarCompare
                    Case enumDATE_Compare.AT
                        If iTemp = mvarNumValue Then Return True
                    Case enumDATE_Compare.AFTER
                        If iTemp > mvarNumValue Then Return True
                    Case enumDATE_Compare.BEFORE
                        If iTemp < mvarNumValue Then Return True
                End Select
                Return False
            Case enumDATE_Subtrigger.DAYS_BETWEEN
                ' Returns the number of weekdays or weekend days between two dates. Inclusive, so comparing Saturday and Sunday is 1 weekday and 2 weekend days.
                Dim Dte1 As Date = Date.Parse(Global_Utils.DateStringDisplayFormat(mvarBetween_Start, True))
                Dim Dte2 As Date = Date.Parse(Global_Utils.DateStringDisplayFormat(mvarBetween_End, True))
                Dim iBetween As Integer
                Select Case mvarBetweenType
                    Case enumDAYS_BETWEEN.WEEKDAYS_BETWEEN
                        ' The earlier date is always passed first, so a reversed pair counts the
                        ' same span.
                        If Dte1 > Dte2 Then
                            iBetween = Global_Utils.WeekDays_Real(Dte2, Dte1)
                        Else
                            iBetween = Global_Utils.WeekDays_Real(Dte1, Dte2)
                        End If
                    Case enumDAYS_BETWEEN.WEEKEND_DAYS_BETWEEN
                        If Dte1 > Dte2 Then
                            iBetween = Global_Utils.WeekEndDays_Real(Dte2, Dte1)
                        Else
                            iBetween = Global_Utils.WeekEndDays_Real(Dte1, Dte2)
                        End If
                End Select
                ' AFTER means the count is greater than the stored number and BEFORE that it is
                ' smaller. An unset type leaves iBetween at 0 for this comparison.
                Select Case mvarCompare
                    Case enumDATE_Compare.AFTER
                        If iBetween > mvarNumValue Then Return True
                    Case enumDATE_Compare.AT
                        If iBetween = mvarNumValue Then Return True
                    Case enumDATE_Compare.BEFORE
                        If iBetween < mvarNumValue Then Return True
                End Select

                Return False
            Case enumDATE_Subtrigger.AMOUNT_LEFT
                ' Returns true if the amount of days or weeks left in the month or year matches.
                If Not System.Enum.IsDefined(GetType(enumD_W_LEFT_M_Y), mvarNumberLeft) Then Return False
                If Not System.Enum.IsDefined(GetType(enumDATE_Compare), mvarCompare) Then Return False
                If mvarNumValue < 1 Then Return False
                Dim iLeft As Integer
                Select Case mvarNumberLeft
                    Case enumD_W_LEFT_M_Y.DAYS_LEFT_YEAR
                        ' The helpers take no date argument, so TimeVal plays no part. If the
                        ' helper returns 5, BEFORE with 7 is true and AT with 7 is false.
                        iLeft = Global_Utils.DaysLeftInYear_Real()
                    Case enumD_W_LEFT_M_Y.DAYS_LEFT_MONTH
                        iLeft = Global_Utils.DaysLeftInMonth_Real()
                    Case enumD_W_LEFT_M_Y.WEEKS_LEFT
                        iLeft = Global_Utils.WeeksLeftInYear_Real(0)
                End Select
                Select Case mvarCompare
                    Case enumDATE_Compare.AT
                        If iLeft = mvarNumValue Then Return True
                    Case enumDATE_Compare.AFTER
                        If iLeft > mvarNumValue Then Return True
                    Case enumDATE_Compare.BEFORE
                        If iLeft < mvarNumValue Then Return True
                End Select
                Return False
            Case Else

        End Select

        ' Reached when the stored-date branch found no match, and for the Case Else branch.
        Return False
    End Function
#End Region
    <Serializable()>
    Public Enum HSDAY As Integer
        Monday = 1
        Tuesday = 2
        Wednesday = 4
        Thursday = 8
        Friday = 16
        Saturday = 32
        Sunday = 64
        All_Days = 127
        Weekends = 96
        Weekdays = 31
    End Enum

    <Serializable()>
    Public Enum enumDATE_Compare As Integer
        AT = 0
        AFTER = 1
        BEFORE = 2
    End Enum

    <Serializable()>
    Public Enum enumDATE_Subtrigger As Integer
        DATE_IS = 1
        DATE_BEFORE
        DATE_AFTER
        DOW
        SPECIFIC_DAY
        MONTH_EVEN
        MONTH_ODD
        YEAR_EVEN
        YEAR_ODD
        AMOUNT_LEFT
        DAY_WEEK_NUMBER
        DAYS_BETWEEN
    End Enum

    <Serializable()>
    Public Enum enumDAYS_BETWEEN As Integer
        WEEKDAYS_BETWEEN = 1
        WEEKEND_DAYS_BETWEEN
    End Enum

    <Serializable()>
    Public Enum enumDAY_EVENODD_TYPE As Integer
        MONTH_EVEN = 1
        MONTH_ODD
        YEAR_EVEN
        YEAR_ODD
    End Enum

    <Serializable()>
    Public Enum enumD_W_LEFT_M_Y As Integer
        DAYS_LEFT_YEAR = 1
        DAYS_LEFT_MONTH
        WEEKS_LEFT
    End Enum

    <Serializable()>
    Public Enum enumHSMonth As Integer
        January = 0
        February = 1
        March = 2
        April = 3
        May = 4
        June = 5
        July = 6
        August = 7
        September = 8
        October = 9
        November = 10
        December = 11
        Any_Month = 12
    End Enum

    <Serializable()>
    Public Enum enumNUMBER_of_M_Y As Integer
        DAY_OF_YEAR_IS = 4
        DAY_OF_MONTH_IS = 5
        WEEK_OF_YEAR_IS = 6
    End Enum

End Class

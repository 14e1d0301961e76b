' Lets plugins read and change devices through the IHSApplication interface: setting typed device
' properties, managing script buttons, reading values, strings and change times, and editing
' value/status pairs. Every method first finds the DeviceClass object in
' Global_Lists.DeviceListSync under the key "K" plus the device reference, and treats any
' exception from that lookup as a missing device. Property setters change the in-memory device
' object only. The script-button methods also write the device back through
' Database_Utils.DoDBConfigItem. Failures come back as sentinel values (-1, 0, empty string,
' DateTime.MinValue, Nothing or False) rather than as exceptions.
Imports System.Data.SQLite
Imports System.Diagnostics.CodeAnalysis
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Jui.Views
Imports Scheduler.Classes
Imports HSCF.Logging
Imports SyvoNia
Imports SyvoNia.AlvoTra


Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeer.PluginSdk.IHsController, HomeSeerAPI.IHSApplication


#Region "IHSApplication Implementations"

#Region "IHSApplication Methods - Calling plugins"

#End Region


#Region "IHSApplication Methods - Device Property Get/Set"

    ''' <summary>
    ''' Allows a plugin to set properties of a device in the database
    ''' </summary>
    ''' <param name="dvRef">Device reference</param>
    ''' <param name="Prop">Property to set</param>
    ''' <param name="Value">New string value</param>
    ''' <remarks></remarks>
    Public Sub DeviceProperty_String(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As String) Implements IHSApplication.DeviceProperty_String
        ' References below 1, such as 0 or negative numbers, are never looked up, so the call
        ' simply does nothing.
        If dvRef < 1 Then Exit Sub
        ' A plugin can pass any integer cast to eDeviceProperty, and IsDefined rejects numbers
        ' that have no named member before the Select runs.
        If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            ' Device keys are the letter K followed by the decimal reference, so reference 42 is
            ' looked up as "K42"; the same key form is used by every method below.
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        ' Each string property writes exactly one HS field on the device object; a property that
        ' has no branch here falls through to Case Else.
        Select Case Prop
            Case Enums.eDeviceProperty.Address
                tdv.HSAddress = Value
            Case Enums.eDeviceProperty.Alert
                tdv.HSAttention = Value
            Case Enums.eDeviceProperty.ConfPage
                tdv.HSCode = Value
            ' ConfPageLabel writes the same HSCode field as ConfPage, so whichever of the two is
            ' set last is what the device holds.
            Case Enums.eDeviceProperty.ConfPageLabel
                tdv.HSCode = Value
            Case Enums.eDeviceProperty.DBButtons
                tdv.HSButtons = Value
            Case Enums.eDeviceProperty.DeviceType_String
                tdv.HSDevice_Type_String = Value
            Case Enums.eDeviceProperty.Image
                tdv.HSImage = Value
            Case Enums.eDeviceProperty.Image_Large
                tdv.HSImageLarge = Value
            Case Enums.eDeviceProperty.Interface
                tdv.HSInterface = Value
            Case Enums.eDeviceProperty.InterfaceInstance
                tdv.HSInterfaceInstance = Value
            Case Enums.eDeviceProperty.Location
                tdv.HSLocation = Value
            Case Enums.eDeviceProperty.Location2
                tdv.HSLocation2 = Value
            Case Enums.eDeviceProperty.Name
                tdv.HSName = Value
            Case Enums.eDeviceProperty.OLD_values
                tdv.HSOLD_values = Value
            Case Enums.eDeviceProperty.ScaleText
                tdv.HSScaleText = Value
            Case Enums.eDeviceProperty.ScriptName
                tdv.HSScriptName = Value
            Case Enums.eDeviceProperty.ScriptFunc
                tdv.HSScriptFunc = Value
            Case Enums.eDeviceProperty.UserNote
                tdv.HSUserNote = Value
            Case Enums.eDeviceProperty.UserAccess
                tdv.HSUserAccess = Value
            Case Enums.eDeviceProperty.VoiceCommand
                tdv.HSVoiceCommand = Value
            Case Else
                ' A defined enum member that is not a string property, such as CanDim, only
                ' produces a monitor warning, and the device is left unchanged.
                Call WriteMon("Warning", "In DeviceProperty_String property """ & Prop.ToString & """ not found.")
        End Select
        ' This line runs after every branch, including Case Else, so the change is reported by
        ' property name even when nothing was assigned.
        DeviceSettingChanged(tdv, Prop.ToString)

    End Sub

    ''' <summary>
    ''' Sets array-valued properties: AdditionalDisplayData and Status_Graphics, with the latter
    ''' stored in HSStringSelected. Every other property is silently ignored, and the method does
    ''' not call DeviceSettingChanged.
    ''' </summary>
    Public Sub DeviceProperty_StrArray(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value() As String) Implements IHSApplication.DeviceProperty_StrArray
        If dvRef < 1 Then Exit Sub
        If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        Select Case Prop
            Case Enums.eDeviceProperty.AdditionalDisplayData
                tdv.HSAdditionalDisplayData = Value
            Case Enums.eDeviceProperty.Status_Graphics
                tdv.HSStringSelected = Value
        End Select

    End Sub

    ''' <summary>
    ''' Allows a plugin to set properties of a device in the database
    ''' </summary>
    ''' <param name="dvRef">Device reference</param>
    ''' <param name="Prop">Property to set</param>
    ''' <param name="Value">New boolean value</param>
    ''' <remarks></remarks>
    Public Sub DeviceProperty_Boolean(ByVal dvRef As Integer, ByVal Prop As Enums.eDeviceProperty, ByVal Value As Boolean) Implements IHSApplication.DeviceProperty_Boolean
        If dvRef < 1 Then Exit Sub
        If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        Select Case Prop
            Case Enums.eDeviceProperty.CanDim
                tdv.HSCan_Dim = Value
            Case Enums.eDeviceProperty.Status_Support
                tdv.HSStatus_Support = Value
        End Select

    End Sub

    ''' <summary>
    ''' This function help the plugin to save anything that is a devicetypeinfo_m.deviceTypeinfo to the Homeseer database.
    ''' </summary>
    ''' <param name="dvRef"></param>
    ''' <param name="Prop"></param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub DeviceProperty_DevType(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo) Implements HomeSeerAPI.IHSApplication.DeviceProperty_DevType
        If dvRef < 1 Then Exit Sub
        If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        Select Case Prop
            Case Enums.eDeviceProperty.DeviceType
                tdv.HSDeviceType = Value
        End Select
    End Sub

    ''' <summary>
    ''' Only Last_Change is handled; the date set here is what DeviceDateTime returns and what
    ''' DeviceTime measures from.
    ''' </summary>
    Public Sub DeviceProperty_Date(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Date) Implements HomeSeerAPI.IHSApplication.DeviceProperty_Date
        If dvRef < 1 Then Exit Sub
        If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        Select Case Prop
            Case Enums.eDeviceProperty.Last_Change
                ' No check is made that the date is in the past, so a future date is stored
                ' unchanged.
                tdv.HSLast_Change = Value
        End Select
    End Sub

    ''' <summary>
    ''' Misc and Misc_Set share the dvMISC value type but go to different device methods, so the
    ''' enum member chosen decides the operation.
    ''' </summary>
    Public Sub DeviceProperty_dvMISC(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As Enums.dvMISC) Implements HomeSeerAPI.IHSApplication.DeviceProperty_dvMISC
        If dvRef < 1 Then Exit Sub
        If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        Select Case Prop
            Case Enums.eDeviceProperty.Misc
                ' Misc routes the value to dvMISC_Clear, and Misc_Set below routes it to
                ' dvMISC_Set.
                tdv.dvMISC_Clear(Value)
            Case Enums.eDeviceProperty.Misc_Set
                tdv.dvMISC_Set(Value)
        End Select

    End Sub

    ''' <summary>
    ''' Only PlugExtraData is handled; the clsPlugExtraData object is assigned to the device as
    ''' passed.
    ''' </summary>
    Public Sub DeviceProperty_PlugData(dvRef As Integer, Prop As Enums.eDeviceProperty, Value As HomeSeerAPI.PlugExtraData.clsPlugExtraData) Implements HomeSeerAPI.IHSApplication.DeviceProperty_PlugData
        If dvRef < 1 Then Exit Sub
        If Not [Enum].IsDefined(GetType(Enums.eDeviceProperty), Prop) Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        Select Case Prop
            Case Enums.eDeviceProperty.PlugExtraData
                tdv.HSPlugExtraData = Value
        End Select
    End Sub
#End Region


#Region "IHSApplication Methods - Device scripting buttons"

    ''' <summary>
    ''' Adds a javaScript button to the device for ui2
    ''' </summary>
    ''' <param name="dvRef"></param>
    ''' <param name="Label"></param>
    ''' <param name="ScriptFile"></param>
    ''' <param name="ScriptFunc"></param>
    ''' <param name="ScriptParm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeviceScriptButton_Add(dvRef As Integer, Label As String, ScriptFile As String, ScriptFunc As String, ScriptParm As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_Add
        ' Depreciated function
        Return False
    End Function

    ''' <summary>
    ''' Adds one button to the device's ButtonScripts table and saves the device. Returns True on
    ''' success and False on bad input, a missing device or any exception.
    ''' </summary>
    Public Function DeviceScriptButton_AddButton(dvRef As Integer, Label As String, Value As Double, ScriptFile As String, ScriptFunc As String, ScriptParm As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_AddButton

        If dvRef < 1 Then Return False

        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try

        If tdv Is Nothing Then Return False
        ' The label and script file must be non-null and not blank after trimming, while a missing
        ' function or parameter is turned into an empty string.
        If Label Is Nothing Then Return False
        If String.IsNullOrEmpty(Label.Trim) Then Return False
        If ScriptFile Is Nothing Then Return False
        If String.IsNullOrEmpty(ScriptFile.Trim) Then Return False
        If ScriptFunc Is Nothing Then ScriptFunc = ""
        If ScriptParm Is Nothing Then ScriptParm = ""

        Dim H As Hashtable = Nothing
        Dim tDVS As New DeviceButtonScript

        Try
            H = tdv.ButtonScripts
            ' A device without a table gets a new one here, which is assigned back to the device
            ' below.
            If H Is Nothing Then H = New Hashtable

            If H.ContainsKey(Label.ToLower) Then Return False

            tDVS.ButtonColumn = Column
            tDVS.ButtonColumnSpan = ColumnSpan
            tDVS.ButtonRow = Row
            tDVS.Label = Label
            tDVS.Value = Value

            tDVS.ScriptFile = ScriptFile
            tDVS.ScriptFunc = ScriptFunc
            tDVS.ScriptParam = ScriptParm

            ' Buttons are keyed by the value's string form, for example 1.5 becomes "1.5" under
            ' the current culture; adding a second button with the same value makes Hashtable.Add
            ' throw, and the Catch returns False.
            H.Add(Value.ToString, tDVS)

            tdv.ButtonScripts = H
            ' The table is assigned back to the device before the database update, so the saved
            ' device already holds the new button.
            Call Database_Utils.DoDBConfigItem(DBDoWhat.UPDATE_, tdv, tdv.HSRef)

            Return True
        Catch ex As Exception
            ' Any exception is logged against the device name and reported to the caller only as
            ' False.
            Call fDEBUG_SCRIPTS("Exception in DeviceScriptButton_Add for " & DeviceName(dvRef) & ": " & ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Deletes a javaScript button from the specified device for ui2
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DeviceScriptButton_Delete(dvRef As Integer, Label As String) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_Delete
        ' Always returns False without looking at its arguments; buttons are removed by value
        ' through DeviceScriptButton_DeleteButton instead.
        Return False
    End Function

    ''' <summary>
    ''' Removes the button stored under the value's string form and saves the device.
    ''' </summary>
    Public Function DeviceScriptButton_DeleteButton(dvRef As Integer, Value As Double) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_DeleteButton
        If dvRef < 1 Then Return False

        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try

        If tdv Is Nothing Then Return False

        Dim H As Hashtable = Nothing
        Dim tDVS As New DeviceButtonScript

        Try
            H = tdv.ButtonScripts
            If H Is Nothing Then H = New Hashtable

            ' A value with no button counts as already deleted, so the call returns True and the
            ' device is not saved again.
            If Not H.ContainsKey(Value.ToString) Then Return True

            H.Remove(Value.ToString)
            tdv.ButtonScripts = H
            Call Database_Utils.DoDBConfigItem(DBDoWhat.UPDATE_, tdv, tdv.HSRef)

            Return True
        Catch ex As Exception
            Call fDEBUG_SCRIPTS("Exception in DeviceScriptButton_Delete for " & DeviceName(dvRef) & ": " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all javaScript buttons from the specified device for ui2
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeviceScriptButton_DeleteAll(dvRef As Integer) Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_DeleteAll

        ' Replaces the device's button table with an empty one and saves the device. Failures are
        ' only logged, because this is a Sub with no result.
        If dvRef < 1 Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try

        If tdv Is Nothing Then Exit Sub

        Dim H As Hashtable = Nothing

        Try
            ' A fresh table is assigned instead of clearing the existing one, and it is persisted
            ' right away.
            H = New Hashtable
            tdv.ButtonScripts = H
            Call Database_Utils.DoDBConfigItem(DBDoWhat.UPDATE_, tdv, tdv.HSRef)
        Catch ex As Exception
            Call fDEBUG_SCRIPTS("Exception in DeviceScriptButton_DeleteALL for " & DeviceName(dvRef) & ": " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a string list (CSV format) of all javascriptButtons on this device for ui2
    ''' </summary>
    ''' <param name="dvRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeviceScriptButton_List(dvRef As Integer) As String() Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_List
        ' Returns Nothing for a bad reference, a missing device or an exception, but an empty
        ' array when the device simply has no button table.
        If dvRef < 1 Then Return Nothing
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try

        If tdv Is Nothing Then Return Nothing

        Dim H As Hashtable = Nothing
        Dim s As String = ""
        Dim L As New List(Of String)

        Try
            H = tdv.ButtonScripts
            If H Is Nothing Then Return L.ToArray

            ' Hashtable enumeration order is unspecified, so the output order need not match the
            ' order in which buttons were added.
            For Each de As DictionaryEntry In H
                ' Entries whose stored value is Nothing are skipped rather than output as empty
                ' lines.
                If de.Value Is Nothing Then Continue For

                ' An entry that is not a DeviceButtonScript throws an InvalidCastException here,
                ' and the Catch then returns Nothing for the whole list.
                Dim tDVS As DeviceButtonScript = de.Value
                ' Each line holds eight comma-joined fields: label, value, file, function,
                ' parameter, row, column and column span, for example "On,1,a.js,f,,0,1,1". Commas
                ' inside a field are not escaped, so they add extra fields.
                s = tDVS.Label
                s &= "," & tDVS.Value.ToString
                s &= "," & tDVS.ScriptFile
                s &= "," & tDVS.ScriptFunc
                s &= "," & tDVS.ScriptParam
                s &= "," & tDVS.ButtonRow.ToString
                s &= "," & tDVS.ButtonColumn.ToString
                s &= "," & tDVS.ButtonColumnSpan.ToString
                L.Add(s)
            Next
            Return L.ToArray

        Catch ex As Exception
            Call fDEBUG_SCRIPTS("Exception in DeviceScriptButton_List for " & DeviceName(dvRef) & ": " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Always returns False; buttons are positioned by value through DeviceScriptButton_Locate
    ''' instead.
    ''' </summary>
    Public Function DeviceScriptButton_Location(dvRef As Integer, Label As String, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_Location
        ' Depreciated function
        Return False
    End Function

    ''' <summary>
    ''' Moves an existing button, found by its value, to a new row, column and span, then saves the
    ''' device. Returns False if no button has that value.
    ''' </summary>
    Public Function DeviceScriptButton_Locate(dvRef As Integer, Value As Double, Row As UShort, Column As UShort, ColumnSpan As UShort) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceScriptButton_Locate
        If dvRef < 1 Then Return False

        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try

        If tdv Is Nothing Then Return False

        Dim H As Hashtable = Nothing
        Dim tDVS As DeviceButtonScript

        Try
            H = tdv.ButtonScripts
            If H Is Nothing Then Return False
            If Not H.ContainsKey(Value.ToString) Then Return False

            ' The found object is changed in place, so its label, value and script fields keep
            ' their current settings.
            tDVS = H(Value.ToString)
            If tDVS Is Nothing Then Return False

            tDVS.ButtonColumn = Column
            tDVS.ButtonColumnSpan = ColumnSpan
            tDVS.ButtonRow = Row

            ' The entry is removed and added back under the same key, so the table ends up with
            ' one entry for this value.
            H.Remove(Value.ToString)
            H.Add(Value.ToString, tDVS)

            tdv.ButtonScripts = H
            Call Database_Utils.DoDBConfigItem(DBDoWhat.UPDATE_, tdv, tdv.HSRef)

            Return True
        Catch ex As Exception
            Call fDEBUG_SCRIPTS("Exception in DeviceScriptButton_Location for " & DeviceName(dvRef) & ": " & ex.Message)
            Return False
        End Try

    End Function

#End Region


#Region "IHSApplication Methods - Device Value/String Get"

    ''' <summary>
    '''   Returns the current value String of the specified device.
    ''' </summary>
    ''' <param name="dvRef">Device reference</param>
    ''' <returns>String representation of device's value.</returns>
    ''' <remarks></remarks>
    Public Function DeviceString(ByVal dvRef As Integer) As String Implements IHSApplication.DeviceString
        ' No reference check is made here, so a reference of 0 or below just fails the lookup and
        ' returns an empty string.
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try

        If tdv Is Nothing Then Return ""
        ' A Nothing string is replaced on the device object itself, so later reads also see an
        ' empty string instead of Nothing.
        If tdv.HSdevString Is Nothing Then tdv.HSdevString = ""
        Return tdv.HSdevString
    End Function

    ''' <summary>
    ''' Finds the device by name through GetDeviceRefUsingName, which returns the device object
    ''' itself. An unknown name or any exception gives an empty string.
    ''' </summary>
    Public Function DeviceStringByName(ByVal Name As String) As String Implements IHSApplication.DeviceStringByName
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = SyvoNia.Global_Utils.GetDeviceRefUsingName(Name)
            If tdv Is Nothing Then Return ""
            If tdv.HSdevString Is Nothing Then tdv.HSdevString = ""
            Return tdv.HSdevString
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    '''   Returns the time since the specified device's last change.
    ''' </summary>
    ''' <param name="dvRef">Device reference</param>
    ''' <returns>Time since the specified device's last change.</returns>
    ''' <remarks></remarks>
    Public Function DeviceTime(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceTime
        ' The outer Try also covers GetDeviceTimeSinceChange, so an exception there returns 0, the
        ' same as a missing device.
        Try
            Dim tdv As DeviceClass = Nothing
            Try
                tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                tdv = Nothing 'Not there
            End Try

            If tdv Is Nothing Then Return 0
            ' The elapsed time is measured against the local clock read at the moment of the call.
            Return GetDeviceTimeSinceChange(tdv, Now)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored Last_Change value directly, or DateTime.MinValue when the device is
    ''' missing or reading it fails.
    ''' </summary>
    Public Function DeviceDateTime(ByVal dvRef As Integer) As Date Implements IHSApplication.DeviceDateTime
        Try
            Dim tdv As DeviceClass = Nothing
            Try
                tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                tdv = Nothing 'Not there
            End Try

            If tdv Is Nothing Then Return DateTime.MinValue
            Return tdv.HSLast_Change
        Catch
            Return DateTime.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Works like DeviceTime but resolves the device by name, and returns 0 when the name matches
    ''' no device.
    ''' </summary>
    Public Function DeviceTimeByName(ByVal dev_name As String) As Integer Implements IHSApplication.DeviceTimeByName
        Dim tdv As DeviceClass
        Try
            tdv = SyvoNia.Global_Utils.GetDeviceRefUsingName(dev_name)
            If tdv Is Nothing Then Return 0
            Return GetDeviceTimeSinceChange(tdv, Now)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    '''   Return the current device value of the specified device.
    ''' </summary>
    ''' <param name="dvRef">Device reference</param>
    ''' <returns>Current value of device</returns>
    ''' <remarks></remarks>
    Public Function DeviceValue(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceValue
        ' A missing device gives -1, which is also the result for a device whose value is -1, so
        ' callers cannot tell the two apart from the return value alone.
        If dvRef < 1 Then Return -1
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try

        If tdv Is Nothing Then Return -1
        ' If the stored value is a Double, Convert.ToInt32 rounds to the nearest integer with ties
        ' going to the even number, so 2.5 gives 2 and 3.5 gives 4.
        Return Convert.ToInt32(tdv.HSdevValue)
    End Function

    ''' <summary>
    ''' Returns the value as a Double after passing it, with the device reference, through
    ''' SetDecPlacesForDouble; the result of that helper is returned unchanged.
    ''' </summary>
    Public Function DeviceValueEx(ByVal dvRef As Integer) As Double Implements IHSApplication.DeviceValueEx
        If dvRef < 1 Then Return -1
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Return -1
        Return SyvoNia.Global_Utils.SetDecPlacesForDouble(dvRef, tdv.HSdevValue)
    End Function

    ''' <summary>
    ''' Works like DeviceValue but resolves the device by name; an unknown name or any exception
    ''' gives -1.
    ''' </summary>
    Public Function DeviceValueByName(ByVal devname As String) As Integer Implements IHSApplication.DeviceValueByName
        Dim tdv As DeviceClass
        Try
            tdv = SyvoNia.Global_Utils.GetDeviceRefUsingName(devname)
            If tdv Is Nothing Then Return -1
            Return Convert.ToInt32(tdv.HSdevValue)
        Catch
            Return -1
        End Try
    End Function

    Public Function DeviceValueByNameEx(ByVal devname As String) As Double Implements IHSApplication.DeviceValueByNameEx
        Dim tdv As DeviceClass
        Try
            tdv = SyvoNia.Global_Utils.GetDeviceRefUsingName(devname)
            If tdv Is Nothing Then Return -1
            ' Only the name is known here, so the device's own HSRef is passed to
            ' SetDecPlacesForDouble in place of a reference argument.
            Return SyvoNia.Global_Utils.SetDecPlacesForDouble(tdv.HSRef, tdv.HSdevValue)
        Catch
            Return -1
        End Try
    End Function

#End Region


#Region "IHSApplication Methods - Device VSP Functions"

    ''' <summary>
    ''' Returns False for a bad reference or a missing device; otherwise it returns whatever
    ''' ChangePairStatusControl reports for the pair passed in.
    ''' </summary>
    Public Function DeviceVSP_ChangePair(dvRef As Integer, Existing As VSVGPairs.VSPair, NewType As HomeSeerAPI.ePairStatusControl) As Boolean Implements IHSApplication.DeviceVSP_ChangePair
        ' Change a specific VSPair's type from Status to Control or vice versa.
        ' Call With last returned value of the VSP to change.

        If dvRef < 1 Then Return False
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Return False
        Return tdv.VSPairs.ChangePairStatusControl(Existing, NewType)
    End Function

    ''' <summary>
    ''' Hands the pair to the device's VSPairs collection through SetValue and returns that call's
    ''' result, or False when the device is not found.
    ''' </summary>
    Public Function DeviceVSP_AddPair(dvRef As Integer, Pair As VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair
        If dvRef < 1 Then Return False
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Return False
        Return tdv.VSPairs.SetValue(Pair)
    End Function

    ''' <summary>
    ''' The count methods return -1 for a bad reference or a missing device, so a real count of 0
    ''' stays distinct from failure.
    ''' </summary>
    Public Function DeviceVSP_CountStatus(dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountStatus
        If dvRef < 1 Then Return -1
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Return -1
        Return tdv.VSPairs.CountStatus
    End Function


    Public Function DeviceVSP_CountControl(dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountControl
        If dvRef < 1 Then Return -1
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Return -1
        Return tdv.VSPairs.CountControl
    End Function

    ''' <summary>
    ''' Returns the total number of pairs in the collection, whether they are status or control
    ''' pairs.
    ''' </summary>
    Public Function DeviceVSP_CountAll(dvRef As Integer) As Integer Implements IHSApplication.DeviceVSP_CountAll
        If dvRef < 1 Then Return -1
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Return -1
        Return tdv.VSPairs.Count
    End Function

    ''' <summary>
    ''' Nothing is cleared unless TrueConfirm is True, which keeps an accidental call with False
    ''' from wiping the device's pairs.
    ''' </summary>
    Public Sub DeviceVSP_ClearAll(dvRef As Integer, TrueConfirm As Boolean) Implements IHSApplication.DeviceVSP_ClearAll
        If dvRef < 1 Then Exit Sub
        If Not TrueConfirm Then Exit Sub
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            tdv = Nothing 'Not there
        End Try
        If tdv Is Nothing Then Exit Sub
        ' Only the in-memory collection is cleared here; unlike the script-button methods, there
        ' is no DoDBConfigItem call.
        tdv.VSPairs.ClearAll()
    End Sub

#End Region

#End Region

End Class
End Namespace

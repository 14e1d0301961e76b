' Builds HTML fragments for a device utility web page. AddCell emits an optional title cell and
' then a cell holding a small post form. That form carries hidden ref, action and index fields and
' a jQuery text box, plus a control-use drop list when a status pair is passed. The small classes
' hold sort keys, positioned control markup, and an index tied to a status or graphic pair.
' NumericComparer orders string keys by their leading number. AddCell reads and advances the
' shared idindex counter, so each call gets fresh form and text box names.
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports System.Text
Imports Scheduler

Namespace SyvoNia
Partial Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Returns one or two td cells as a string, so the caller places them inside a table row it
    ''' opens and closes itself.
    ''' </summary>
    Private Function AddCell(title As String, action As String, value As String, index As Integer, dv As Scheduler.Classes.DeviceClass _
                             , width As Integer, Optional ByRef vsp As VSPair = Nothing) As String
        Dim stb As New StringBuilder
        ' An empty title skips the label cell, leaving a single cell, which shifts the column
        ' count the caller must expect.
        If title <> "" Then
            ' add this item
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            stb.Append(title)
            stb.Append("</td>")
        End If

        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))

        ' The form name uses idindex before it is incremented, so it shares its suffix with the
        ' text box built below.
        stb.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.FormStart("deviceutility_form" & idindex.ToString, "controlform", "post"))
        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
        stb.Append("<input name='action' value='" & action & "' type='hidden'>")
        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")


        ' build a jquery textbox based on var type

        Dim ctl As clsJQuery.jqTextBox
        ' The text box id is action plus idindex, e.g. action "value" with idindex 3 gives
        ' "value_3". The counter then moves to 4, so the next AddCell call never reuses these
        ' names.
        ctl = New clsJQuery.jqTextBox(action & "_" & idindex.ToString, "text", value, PAGE_NAME, width, True)
        idindex += 1
        stb.Append(ctl.Build)

        ' The drop list is named from index rather than idindex, so its posted value is tied to
        ' the pair's position, matching the hidden index field.
        If vsp IsNot Nothing Then
            stb.Append("<br>")
            stb.Append("Control Use:")
            stb.Append(BuildControlUseDropList(vsp, index).Build)
        End If
        stb.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd)

        stb.Append("</td>")

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Holds two string keys, both starting empty rather than Nothing.
    ''' </summary>
    <Serializable()>
    Private Class SortItems
        Public sSortN As String = ""
        Public sSortV As String = ""
    End Class


    ''' <summary>
    ''' Carries already-rendered control markup with its grid position (row, column, span) and
    ''' whether it should take focus; the constructor sets all five fields.
    ''' </summary>
    Public Class ControlSort
        Public html As String
        Public row As Integer
        Public col As Integer
        Public colspan As Integer
        Public has_focus As Boolean = False

        Public Sub New(p_html As String, p_row As Integer, p_col As Integer, p_colspan As Integer, p_has_focus As Boolean)
            html = p_html
            row = p_row
            col = p_col
            colspan = p_colspan
            has_focus = p_has_focus
        End Sub
    End Class

    ''' <summary>
    ''' Links an index to a status pair and a graphic pair so they can be ordered together.
    ''' </summary>
    Private Class clsSort
        Public index As Integer
        Public vsp As VSPair
        Public vgp As VGPair
    End Class

    Public Class NumericComparer
        Implements IComparer(Of String)

        ''' <summary>
        ''' Drops everything from the first underscore on, then compares what remains as Double. For
        ''' example, "10_a" against "9_b" compares 10 with 9 and returns 1, whereas plain string
        ''' order would put "10" first. The part before the underscore must convert with CDbl.
        ''' </summary>
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare

            If x.Contains("_") Then
                x = x.Substring(0, x.IndexOf("_"))
            End If

            If y.Contains("_") Then
                y = y.Substring(0, y.IndexOf("_"))
            End If

            Dim x_val As Double = CDbl(x)
            Dim y_val As Double = CDbl(y)
            Select Case True
                Case x_val < y_val : Return -1
                Case x_val = y_val : Return 0
                Case x_val > y_val : Return 1
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Lists the control-use values in fixed order and marks as selected the entry equal to
    ''' vsp.ControlUse. If that value is not among those listed, no entry is selected.
    ''' </summary>
    Private Function BuildControlUseDropList(ByRef vsp As VSPair, index As Integer) As clsJQuery.jqDropList
        Dim DropList As New clsJQuery.jqDropList("controluse_" & index.ToString, PAGE_NAME, True)

        DropList.AddItem("Not Specified", ePairControlUse.Not_Specified, If(vsp.ControlUse = ePairControlUse.Not_Specified, True, False))
        DropList.AddItem("On", ePairControlUse._On, If(vsp.ControlUse = ePairControlUse._On, True, False))
        DropList.AddItem("On Alternate", ePairControlUse._On_Alternate, If(vsp.ControlUse = ePairControlUse._On_Alternate, True, False))
        DropList.AddItem("Off", ePairControlUse._Off, If(vsp.ControlUse = ePairControlUse._Off, True, False))
        DropList.AddItem("Dim", ePairControlUse._Dim, If(vsp.ControlUse = ePairControlUse._Dim, True, False))
        DropList.AddItem("Door Lock", ePairControlUse._DoorLock, If(vsp.ControlUse = ePairControlUse._DoorLock, True, False))
        DropList.AddItem("Door Unlock", ePairControlUse._DoorUnLock, If(vsp.ControlUse = ePairControlUse._DoorUnLock, True, False))
        DropList.AddItem("Heat Setpoint", ePairControlUse._HeatSetPoint, If(vsp.ControlUse = ePairControlUse._HeatSetPoint, True, False))
        DropList.AddItem("Cool Setpoint", ePairControlUse._CoolSetPoint, If(vsp.ControlUse = ePairControlUse._CoolSetPoint, True, False))
        DropList.AddItem("Thermostat Auto", ePairControlUse._ThermModeAuto, If(vsp.ControlUse = ePairControlUse._ThermModeAuto, True, False))
        DropList.AddItem("Thermostat Heat", ePairControlUse._ThermModeHeat, If(vsp.ControlUse = ePairControlUse._ThermModeHeat, True, False))
        DropList.AddItem("Thermostat Cool", ePairControlUse._ThermModeCool, If(vsp.ControlUse = ePairControlUse._ThermModeCool, True, False))
        DropList.AddItem("Thermostat Off", ePairControlUse._ThermModeOff, If(vsp.ControlUse = ePairControlUse._ThermModeOff, True, False))
        DropList.AddItem("Thermostat Fan Auto", ePairControlUse._ThermFanAuto, If(vsp.ControlUse = ePairControlUse._ThermFanAuto, True, False))
        DropList.AddItem("Thermostat Fan On", ePairControlUse._ThermFanOn, If(vsp.ControlUse = ePairControlUse._ThermFanOn, True, False))
        DropList.AddItem("Color Control", ePairControlUse._ColorControl, If(vsp.ControlUse = ePairControlUse._ColorControl, True, False))
        DropList.AddItem("Fan", ePairControlUse._DimFan, If(vsp.ControlUse = ePairControlUse._DimFan, True, False))
        DropList.AddItem("Motion Active", ePairControlUse._MotionActive, If(vsp.ControlUse = ePairControlUse._MotionActive, True, False))
        DropList.AddItem("Motion Inactive", ePairControlUse._MotionInActive, If(vsp.ControlUse = ePairControlUse._MotionInActive, True, False))
        DropList.AddItem("Contact Active", ePairControlUse._ContactActive, If(vsp.ControlUse = ePairControlUse._ContactActive, True, False))
        DropList.AddItem("Contact Inactive", ePairControlUse._ContactInActive, If(vsp.ControlUse = ePairControlUse._ContactInActive, True, False))
        Return DropList
    End Function

End Class
End Namespace

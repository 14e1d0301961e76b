' Fills a device's value-status and value-graphic lists with a standard off/dim/on layout, but
' only for devices whose HSInterface is blank. Default_VSVG_Pairs builds each pair and hands it to
' one of the two AddUpdate helpers. Each helper looks for an existing pair at the same value,
' narrows, clears or keeps it, and then stores the new one. The helpers report problems by
' returning False instead of throwing.
Namespace SyvoNia
Module Device_Code

    'adds default s_vs/vg
    Friend Sub Default_VSVG_Pairs(ByRef dv As Scheduler.Classes.DeviceClass)
        ' Null devices are skipped. A Nothing HSInterface is set to an empty string so the Trim on
        ' the next line cannot throw. Any device that names an interface keeps its own pairs
        ' untouched.
        If dv Is Nothing Then Exit Sub
        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If Not String.IsNullOrEmpty(dv.HSInterface.Trim) Then Exit Sub

        Dim p As HomeSeerAPI.VSVGPairs.VSPair = Nothing
        Dim v As HomeSeerAPI.VSVGPairs.VGPair = Nothing

        ' Bit 16 of Misc makes the pairs status-only; without it, each status pair is also offered
        ' as a control. The same test is repeated before every VS pair below.
        If (dv.Misc And 16UI) > 0 Then
            p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)

        Else
            p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)

        End If
        p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        ' Off at 0 and On at 100 bracket the 1–99 dim range added below, so on a dimmable device
        ' every integer from 0 to 100 maps to exactly one status pair.
        p.Value = 0
        p.Status = "Off"
        p.ControlUse = HomeSeerAPI.ePairControlUse._Off
        p.Render = HomeSeerAPI.Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, p)

        If dv.HSCan_Dim Then
            If (dv.Misc And 16UI) > 0 Then
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)

            Else
                p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)

            End If
            p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            ' Any value from 1 to 99 is labelled as prefix + value + suffix, e.g. 42 reads 'Dim
            ' 42%'.
            p.RangeStart = 1
            p.RangeEnd = 99
            p.RangeStatusPrefix = "Dim "
            p.RangeStatusSuffix = "%"
            p.Render = HomeSeerAPI.Enums.CAPIControlType.ValuesRange
            p.ControlUse = HomeSeerAPI.ePairControlUse._Dim
            Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, p)

        End If

        If (dv.Misc And 16UI) > 0 Then
            p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)

        Else
            p = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)

        End If
        p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        p.Value = 100
        p.Status = "On"
        p.ControlUse = HomeSeerAPI.ePairControlUse._On
        p.Render = HomeSeerAPI.Enums.CAPIControlType.Button

        Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, p)

        ' Graphics are keyed separately from statuses: 100 and 0 get the on and off images whether
        ' or not the device can dim.
        v = New HomeSeerAPI.VSVGPairs.VGPair
        v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        v.Set_Value = 100
        v.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

        v = New HomeSeerAPI.VSVGPairs.VGPair
        v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
        v.Set_Value = 0
        v.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

        If dv.HSCan_Dim Then

            ' Ten-wide bands pick the nearest dim image. Their ends at .99999999 let fractional
            ' values between bands still fall into exactly one band, e.g. 42 or 45.5 lands in
            ' 36–45.99999999 and shows dim-40.gif. The short band 1–5.99999999 uses dim-00.
            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 1
            v.RangeEnd = 5.99999999
            v.Graphic = "/images/HomeSeer/status/dim-00.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 6
            v.RangeEnd = 15.99999999
            v.Graphic = "/images/HomeSeer/status/dim-10.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 16
            v.RangeEnd = 25.99999999
            v.Graphic = "/images/HomeSeer/status/dim-20.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 26
            v.RangeEnd = 35.99999999
            v.Graphic = "/images/HomeSeer/status/dim-30.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 36
            v.RangeEnd = 45.99999999
            v.Graphic = "/images/HomeSeer/status/dim-40.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 46
            v.RangeEnd = 55.99999999
            v.Graphic = "/images/HomeSeer/status/dim-50.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 56
            v.RangeEnd = 65.99999999
            v.Graphic = "/images/HomeSeer/status/dim-60.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 66
            v.RangeEnd = 75.99999999
            v.Graphic = "/images/HomeSeer/status/dim-70.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 76
            v.RangeEnd = 85.99999999
            v.Graphic = "/images/HomeSeer/status/dim-80.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            v.RangeStart = 86
            v.RangeEnd = 95.99999999
            v.Graphic = "/images/HomeSeer/status/dim-90.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

            v = New HomeSeerAPI.VSVGPairs.VGPair
            v.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
            ' The top band 96–99.99999999 reuses the on image, so a level of 97 looks fully on
            ' while its status still reads 'Dim 97%'.
            v.RangeStart = 96
            v.RangeEnd = 99.99999999
            v.Graphic = "/images/HomeSeer/status/on.gif"
            Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, v)

        End If

    End Sub

    Friend Function Default_VS_Pairs_AddUpdateUtil(ByRef VSPairs As Scheduler.Classes.clsVSPairs, ByRef Pair As HomeSeerAPI.VSVGPairs.VSPair) As Boolean
        ' Null input returns False without touching the collection.
        If Pair Is Nothing Then Return False
        If VSPairs Is Nothing Then Return False 'Please instance VSPair before calling this function

        Dim OldPair As HomeSeerAPI.VSVGPairs.VSPair = Nothing

        Try 'Get/Update/Reset  V-S Pair
            ' The lookup passes the new pair's ControlStatus as well as its value. Whatever pair
            ' comes back decides whether the old pair is narrowed, cleared or kept before SetValue
            ' stores the new one.
            OldPair = VSPairs.GetPairByValue(Pair.Value, Pair.ControlStatus)
            If Not OldPair Is Nothing Then
                ' An old Both pair is narrowed to the role the new pair does not fill, so both
                ' survive without duplicating a role. For example, a new Status pair at 0 turns
                ' the old pair into Control-only.
                If OldPair.ControlStatus = HomeSeerAPI.ePairStatusControl.Both And Not Pair.ControlStatus = HomeSeerAPI.ePairStatusControl.Both Then
                    If Pair.ControlStatus = HomeSeerAPI.ePairStatusControl.Status Then
                        If Not VSPairs.ChangePairStatusControl(OldPair, HomeSeerAPI.ePairStatusControl.Control) Then Return False
                        Return VSPairs.SetValue(Pair)
                    Else
                        If Not VSPairs.ChangePairStatusControl(OldPair, HomeSeerAPI.ePairStatusControl.Status) Then Return False
                        Return VSPairs.SetValue(Pair)
                    End If
                ElseIf OldPair.ControlStatus = HomeSeerAPI.ePairStatusControl.Control Then
                    ' An old single-role pair at this value is cleared first, so SetValue does not
                    ' leave two pairs with the same role and value.
                    VSPairs.ClearControlOnlyValue(Pair.Value)
                    Return VSPairs.SetValue(Pair)
                ElseIf OldPair.ControlStatus = HomeSeerAPI.ePairStatusControl.Status Then
                    VSPairs.ClearStatusOnlyValue(Pair.Value)
                    Return VSPairs.SetValue(Pair)
                Else
                    ' Remaining case, old Both and new Both: the old pair is narrowed to Status,
                    ' and that status-only entry is then cleared, so the new Both pair replaces it
                    ' outright.
                    If Not VSPairs.ChangePairStatusControl(OldPair, HomeSeerAPI.ePairStatusControl.Status) Then Return False
                    VSPairs.ClearStatusOnlyValue(Pair.Value)
                    Return VSPairs.SetValue(Pair)
                End If
            Else
                Return VSPairs.SetValue(Pair)
            End If
        Catch
            ' Any exception from the pair collection becomes False instead of propagating to the
            ' caller.
            Return False
        End Try
    End Function

    Friend Function Default_VG_Pairs_AddUpdateUtil(ByRef VGPairs As Scheduler.Classes.clsVGPairs, ByRef Pair As HomeSeerAPI.VSVGPairs.VGPair) As Boolean
        If Pair Is Nothing Then Return False
        If VGPairs Is Nothing Then Return False 'Please instance VGPairs before calling this function

        Dim OldPair As HomeSeerAPI.VSVGPairs.VGPair = Nothing

        Try 'Get/Update/Reset  V-G Pair
            ' An existing VG pair at this value is cleared before the new one is stored, so
            ' re-running the defaults replaces graphics rather than stacking them.
            OldPair = VGPairs.GetPairByValue(Pair.Value)
            If Not OldPair Is Nothing Then
                VGPairs.ClearValue(Pair.Value)
                Return VGPairs.SetValue(Pair)
            Else
                Return VGPairs.SetValue(Pair)
            End If
        Catch
            Return False
        End Try

    End Function

End Module
End Namespace

' Builds dimension-chain geometry for four groups of axis lines (XAxis, YAxis, WAxis, VAxis) and
' writes it into the matching shared records stSunpoX, stSunpoY, stSunpoW and stSunpoV on
' Hairetsu. Each group runs the same steps. It picks the axis end nearest a probe line drawn from
' a far reference point, then lays a main line from the first axis across to the last. It then
' walks the axes in array order and places a tick wherever an axis touches the polyline in
' stWholeSum, and at the last axis. Step lengths go into Dstns and tick segments into EachPnt,
' followed by an offset line Main2, two end connectors and the overall length. All geometry goes
' through Hairetsu.MyCal, and the groups share only the scale-derived lengths and the reference
' point.
Option Strict Off
Option Explicit On

Public Class SunpoWork
    ''' <summary>
    ''' A group whose axis array is Nothing or holds a single axis is skipped, and its stSunpo
    ''' record keeps whatever it held before this call.
    ''' </summary>
    Public Sub SunpoMake()
        Dim I, No, UBnd, NoNow As Integer
        ' Suffix 0 marks the axis being read, suffix 1 the main line start/end or the nearest axis
        ' end, and suffix 2 the last axis or the far end. ptX1/ptY1 are also reused as scratch
        ' inside each polyline loop.
        Dim ptXSt0, ptYSt0, ptXEn0, ptYEn0, ptXSt1, ptYSt1, ptXEn1, ptYEn1, ptXSt2, ptYSt2, ptXEn2, ptYEn2, ptX0, ptY0, ptX1, ptY1, ptX2, ptY2 As Double
        Dim ptXUi, ptYUi As Single
        Dim EdgeStX, EdgeStY As Single
        Dim UnitX, UnitY As Double
        Dim KeepDir As Single
        ' Lng(No) holds the distance from the main line's start to axis No; each group
        ' re-dimensions and reuses it.
        Dim Lng() As Double
        Dim UnitSap As Single
        Dim SunpoKr As Single
        ' NoNear is the index of the last axis that received a tick; AddBoo is 1 when the current
        ' axis touches the polyline.
        Dim NoNear, AddBoo As Integer
        ' All three lengths are divided by iScale, so they shrink as the scale grows; for example
        ' iScale 50 gives KeepDir 0.6, UnitSap 0.2 and SunpoKr 0.01.
        KeepDir = 30 / Hairetsu.iScale
        ' 角の端末長さ
        UnitSap = 10 / Hairetsu.iScale
        ' 寸法間隔
        If Not Hairetsu.XAxis Is Nothing Then EdgeStX = Hairetsu.XAxis(0).StPoint.ptX - 1000000
        If Not Hairetsu.YAxis Is Nothing Then EdgeStY = Hairetsu.YAxis(0).StPoint.ptY - 1000000
        ' …左上スタート
        SunpoKr = 0.5 / Hairetsu.iScale
        ' Ｘ軸寸法の順番を決める
        If Not Hairetsu.XAxis Is Nothing Then
            UBnd = UBound(Hairetsu.XAxis)
            If UBnd > 0 Then
                ' ReDim without Preserve zeroes Lng, Dstns and EachPnt, so any slot the tick loop
                ' never writes stays 0.
                ReDim Lng(UBnd)
                ReDim Hairetsu.stSunpoX.Dstns(UBnd)
                ReDim Hairetsu.stSunpoX.EachPnt(UBnd)
                Hairetsu.stSunpoX.EdgeCR = SunpoKr
                ' The last axis (index UBnd) fixes where the main line ends and where the probe
                ' line ends.
                ptXSt2 = Hairetsu.XAxis(UBnd).StPoint.ptX
                ptYSt2 = Hairetsu.XAxis(UBnd).StPoint.ptY
                ptXEn2 = Hairetsu.XAxis(UBnd).EnPoint.ptX
                ptYEn2 = Hairetsu.XAxis(UBnd).EnPoint.ptY
                ' ptXUi/ptYUi is the point NormalPntToSegLineC returns for the reference point
                ' against the last axis. The segment from the reference point to it is the probe
                ' line used to rank axis ends. Each coordinate comes from a separate call with
                ' identical arguments.
                ptXUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                ' This is a linear search over both ends of every axis for the end closest to the
                ' probe line. Comparisons are strict, so on a tie the earlier axis wins, and
                ' within one axis its start point beats its end point.
                Dim DstMin As Double = 100000000
                Dim DansaHypoNow As Double
                Dim StartNo2 As Integer
                For No = 0 To UBnd
                    ptXSt0 = Hairetsu.XAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.XAxis(No).StPoint.ptY
                    ' When the start point is nearer, it becomes the near end (ptX1) and the end
                    ' point becomes the far end (ptX2).
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXSt0, ptYSt0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.XAxis(No).StPoint.ptX
                        ptY1 = Hairetsu.XAxis(No).StPoint.ptY
                        ptX2 = Hairetsu.XAxis(No).EnPoint.ptX
                        ptY2 = Hairetsu.XAxis(No).EnPoint.ptY
                        StartNo2 = No
                    End If
                    ptXEn0 = Hairetsu.XAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.XAxis(No).EnPoint.ptY
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXEn0, ptYEn0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    ' Here the roles swap: the end point is the near end and the start point the
                    ' far end. As a result, ptX1 to ptX2 always runs from the near end toward the
                    ' far end of the chosen axis.
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.XAxis(No).EnPoint.ptX
                        ptY1 = Hairetsu.XAxis(No).EnPoint.ptY
                        ptX2 = Hairetsu.XAxis(No).StPoint.ptX
                        ptY2 = Hairetsu.XAxis(No).StPoint.ptY
                        StartNo2 = No
                    End If
                Next
                ' Axis 0 is loaded because the main line must start on it.
                ptXSt0 = Hairetsu.XAxis(0).StPoint.ptX
                ptYSt0 = Hairetsu.XAxis(0).StPoint.ptY
                ptXEn0 = Hairetsu.XAxis(0).EnPoint.ptX
                ptYEn0 = Hairetsu.XAxis(0).EnPoint.ptY
                ' ptX0/ptY0 is what AdjustLineSegEdg2C returns for the chosen axis, with the far
                ' end passed first, then the near end, and KeepDir as the length.
                ptX0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptX
                ptY0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptY
                ' If the nearest end belongs to axis 0, the adjusted point is taken as is.
                ' Otherwise it is brought onto axis 0 with NormalPntToSegLineC, so the main line
                ' always starts from the first axis.
                If StartNo2 = 0 Then
                    ptXSt1 = ptX0
                    ptYSt1 = ptY0
                Else
                    ptXSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptX
                    ptYSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptY
                End If
                ' The main line's end is the normal point from its start onto the last axis, so
                ' Main spans from axis 0 to axis UBnd.
                ptXEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                Hairetsu.stSunpoX.Main.StPoint.ptX = ptXSt1
                Hairetsu.stSunpoX.Main.StPoint.ptY = ptYSt1
                Hairetsu.stSunpoX.Main.EnPoint.ptX = ptXEn1
                Hairetsu.stSunpoX.Main.EnPoint.ptY = ptYEn1
                ' UnitX/UnitY is the unit direction along the chosen axis from near end to far
                ' end, and it sets the direction of every tick. It must be taken here, before the
                ' polyline loop below overwrites ptX1/ptY1.
                UnitX = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtX
                UnitY = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtY
                No = 0
                ' Slot 0 is the tick at the main line's start with step 0; every tick runs UnitSap
                ' along UnitX/UnitY from its start point.
                Lng(0) = 0
                Hairetsu.stSunpoX.Dstns(0) = 0
                Hairetsu.stSunpoX.EachPnt(0).StPoint.ptX = ptXSt1
                Hairetsu.stSunpoX.EachPnt(0).StPoint.ptY = ptYSt1
                Hairetsu.stSunpoX.EachPnt(0).EnPoint.ptX = Hairetsu.stSunpoX.EachPnt(0).StPoint.ptX + UnitX * UnitSap
                Hairetsu.stSunpoX.EachPnt(0).EnPoint.ptY = Hairetsu.stSunpoX.EachPnt(0).StPoint.ptY + UnitY * UnitSap
                ' NoNow is the next free tick slot; it starts at 1 because slot 0 is already
                ' filled.
                NoNow = 1
                NoNear = 0
                For No = 1 To UBnd
                    ptXSt0 = Hairetsu.XAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.XAxis(No).StPoint.ptY
                    ptXEn0 = Hairetsu.XAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.XAxis(No).EnPoint.ptY
                    ' This is the distance from the main line's start to axis No. Ticks are placed
                    ' from differences of these values rather than from each axis's own geometry.
                    Lng(No) = Hairetsu.MyCal.LineSegDst(ptXSt1, ptYSt1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)
                    AddBoo = 0
                    ' AddBoo becomes 1 when any vertex of stWholeSum.PolyLine lies within 1 unit
                    ' of axis No's segment. The loop does not exit early, so every vertex is
                    ' tested.
                    For I = 0 To UBound(Hairetsu.stWholeSum.PolyLine)
                        ptX1 = Hairetsu.stWholeSum.PolyLine(I).ptX
                        ptY1 = Hairetsu.stWholeSum.PolyLine(I).ptY
                        If System.Math.Abs(Hairetsu.MyCal.LineSegDst(ptX1, ptY1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)) < 1 Then
                            AddBoo = 1
                        End If
                    Next I
                    ' An axis gets a tick only if it is at least 0.1 from the previously ticked
                    ' axis and either touches the polyline or is the last axis. Example: Lng = 0,
                    ' 3000, 3000.05, 7000 with axis 1 touching and UBnd = 3 gives Dstns(1) = 3000,
                    ' skips axis 2, and gives Dstns(2) = 4000, ending with NoNow = 3.
                    If System.Math.Abs(Lng(No) - Lng(NoNear)) >= 0.1 AndAlso (AddBoo = 1 Or No = UBnd) Then
                        ' The step is signed, so an axis nearer than the previous ticked one moves
                        ' the tick back along Main. Each tick is offset from the previous tick
                        ' along the main line's direction (St1 to En1), not along UnitX/UnitY.
                        Hairetsu.stSunpoX.Dstns(NoNow) = Lng(No) - Lng(NoNear)
                        Hairetsu.stSunpoX.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoX.EachPnt(NoNow - 1).StPoint.ptX + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtX * Hairetsu.stSunpoX.Dstns(NoNow)
                        Hairetsu.stSunpoX.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoX.EachPnt(NoNow - 1).StPoint.ptY + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtY * Hairetsu.stSunpoX.Dstns(NoNow)
                        Hairetsu.stSunpoX.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoX.EachPnt(NoNow).StPoint.ptX + UnitX * UnitSap
                        Hairetsu.stSunpoX.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoX.EachPnt(NoNow).StPoint.ptY + UnitY * UnitSap
                        NoNow = NoNow + 1
                        NoNear = No
                    End If
                Next No
                ' After ReDim Preserve, slots 0 to NoNow-1 are ticks, and NoNow and NoNow+1 take
                ' the two end connectors. Dstns(NoNow) stays 0. With NoNow = 3 from the example,
                ' both arrays run from 0 to 4.
                ReDim Preserve Hairetsu.stSunpoX.Dstns(NoNow + 1)
                ReDim Preserve Hairetsu.stSunpoX.EachPnt(NoNow + 1)
                ' Main2 runs from the first tick to the last placed tick, shifted 0.8 × UnitSap
                ' against the tick direction; for example iScale 100 gives UnitSap 0.1 and a shift
                ' of 0.08.
                Hairetsu.stSunpoX.Main2.StPoint.ptX = Hairetsu.stSunpoX.EachPnt(0).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoX.Main2.StPoint.ptY = Hairetsu.stSunpoX.EachPnt(0).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                Hairetsu.stSunpoX.Main2.EnPoint.ptX = Hairetsu.stSunpoX.EachPnt(NoNow - 1).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoX.Main2.EnPoint.ptY = Hairetsu.stSunpoX.EachPnt(NoNow - 1).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                ' The last Dstns slot holds the length of Main, measured directly from its end
                ' points rather than summed from the steps.
                Hairetsu.stSunpoX.Dstns(NoNow + 1) = Math.Sqrt((ptXSt1 - ptXEn1) ^ 2 + (ptYSt1 - ptYEn1) ^ 2)
                ' Connector NoNow joins Main2's start to Main's start, and connector NoNow+1 joins
                ' Main2's end to Main's end.
                Hairetsu.stSunpoX.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoX.Main2.StPoint.ptX
                Hairetsu.stSunpoX.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoX.Main2.StPoint.ptY
                Hairetsu.stSunpoX.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoX.Main.StPoint.ptX
                Hairetsu.stSunpoX.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoX.Main.StPoint.ptY
                Hairetsu.stSunpoX.EachPnt(NoNow + 1).StPoint.ptX = Hairetsu.stSunpoX.Main2.EnPoint.ptX
                Hairetsu.stSunpoX.EachPnt(NoNow + 1).StPoint.ptY = Hairetsu.stSunpoX.Main2.EnPoint.ptY
                Hairetsu.stSunpoX.EachPnt(NoNow + 1).EnPoint.ptX = Hairetsu.stSunpoX.Main.EnPoint.ptX
                Hairetsu.stSunpoX.EachPnt(NoNow + 1).EnPoint.ptY = Hairetsu.stSunpoX.Main.EnPoint.ptY
            End If
        End If
        ' Ｙ軸寸法の順番を決める
        If Not Hairetsu.YAxis Is Nothing Then
            UBnd = UBound(Hairetsu.YAxis)
            If UBnd > 0 Then
                ' Re-dimensioning clears Lng, so no X distances carry over into this group.
                ReDim Lng(UBnd)
                ReDim Hairetsu.stSunpoY.Dstns(UBnd)
                ReDim Hairetsu.stSunpoY.EachPnt(UBnd)
                Hairetsu.stSunpoY.EdgeCR = SunpoKr
                ptXSt2 = Hairetsu.YAxis(UBnd).StPoint.ptX
                ptYSt2 = Hairetsu.YAxis(UBnd).StPoint.ptY
                ptXEn2 = Hairetsu.YAxis(UBnd).EnPoint.ptX
                ptYEn2 = Hairetsu.YAxis(UBnd).EnPoint.ptY
                ' The probe line runs from the shared reference point to its normal point on the
                ' last Y axis.
                ptXUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                ' DstMin starts at 1e7 here, against 1e8 in the X group; an end farther than that
                ' from the probe line is never chosen.
                Dim DstMin As Double = 10000000
                Dim DansaHypoNow As Double
                Dim StartNo2 As Integer
                For No = 0 To UBnd
                    ptXSt0 = Hairetsu.YAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.YAxis(No).StPoint.ptY
                    ' As in the X group, a start point wins over the end point of the same axis on
                    ' a tie, because both tests use strict less-than.
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXSt0, ptYSt0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.YAxis(No).StPoint.ptX
                        ptY1 = Hairetsu.YAxis(No).StPoint.ptY
                        ptX2 = Hairetsu.YAxis(No).EnPoint.ptX
                        ptY2 = Hairetsu.YAxis(No).EnPoint.ptY
                        StartNo2 = No
                    End If
                    ptXEn0 = Hairetsu.YAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.YAxis(No).EnPoint.ptY
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXEn0, ptYEn0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.YAxis(No).EnPoint.ptX
                        ptY1 = Hairetsu.YAxis(No).EnPoint.ptY
                        ptX2 = Hairetsu.YAxis(No).StPoint.ptX
                        ptY2 = Hairetsu.YAxis(No).StPoint.ptY
                        StartNo2 = No
                    End If
                Next
                ptXSt0 = Hairetsu.YAxis(0).StPoint.ptX
                ptYSt0 = Hairetsu.YAxis(0).StPoint.ptY
                ptXEn0 = Hairetsu.YAxis(0).EnPoint.ptX
                ptYEn0 = Hairetsu.YAxis(0).EnPoint.ptY
                ' The chosen Y axis is passed far end first, with KeepDir as the length.
                ptX0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptX
                ptY0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptY
                ' Only when the nearest end is on axis 0 is the adjusted point kept unprojected.
                If StartNo2 = 0 Then
                    ptXSt1 = ptX0
                    ptYSt1 = ptY0
                Else
                    ptXSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptX
                    ptYSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptY
                End If
                ' The end of stSunpoY.Main lies on the last Y axis, found from the main line's
                ' start.
                ptXEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                Hairetsu.stSunpoY.Main.StPoint.ptX = ptXSt1
                Hairetsu.stSunpoY.Main.StPoint.ptY = ptYSt1
                Hairetsu.stSunpoY.Main.EnPoint.ptX = ptXEn1
                Hairetsu.stSunpoY.Main.EnPoint.ptY = ptYEn1
                ' The tick direction is taken from the chosen Y axis before ptX1/ptY1 are reused
                ' as scratch in the polyline loop.
                UnitX = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtX
                UnitY = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtY
                No = 0
                Lng(0) = 0
                Hairetsu.stSunpoY.Dstns(0) = 0
                Hairetsu.stSunpoY.EachPnt(0).StPoint.ptX = ptXSt1
                Hairetsu.stSunpoY.EachPnt(0).StPoint.ptY = ptYSt1
                Hairetsu.stSunpoY.EachPnt(0).EnPoint.ptX = Hairetsu.stSunpoY.EachPnt(0).StPoint.ptX + UnitX * UnitSap
                Hairetsu.stSunpoY.EachPnt(0).EnPoint.ptY = Hairetsu.stSunpoY.EachPnt(0).StPoint.ptY + UnitY * UnitSap
                NoNow = 1
                NoNear = 0
                For No = 1 To UBnd
                    ptXSt0 = Hairetsu.YAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.YAxis(No).StPoint.ptY
                    ptXEn0 = Hairetsu.YAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.YAxis(No).EnPoint.ptY
                    ' Lng(No) is measured from the start of stSunpoY.Main to Y axis No.
                    Lng(No) = Hairetsu.MyCal.LineSegDst(ptXSt1, ptYSt1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)
                    AddBoo = 0
                    ' The touch test uses the same polyline and the same 1-unit tolerance as the X
                    ' group.
                    For I = 0 To UBound(Hairetsu.stWholeSum.PolyLine)
                        ptX1 = Hairetsu.stWholeSum.PolyLine(I).ptX
                        ptY1 = Hairetsu.stWholeSum.PolyLine(I).ptY
                        If System.Math.Abs(Hairetsu.MyCal.LineSegDst(ptX1, ptY1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)) < 1 Then
                            AddBoo = 1
                        End If
                    Next I
                    ' The last Y axis is ticked even without touching the polyline, provided it is
                    ' at least 0.1 from the previous ticked axis.
                    If System.Math.Abs(Lng(No) - Lng(NoNear)) >= 0.1 AndAlso (AddBoo = 1 Or No = UBnd) Then
                        Hairetsu.stSunpoY.Dstns(NoNow) = Lng(No) - Lng(NoNear)
                        Hairetsu.stSunpoY.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoY.EachPnt(NoNow - 1).StPoint.ptX + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtX * Hairetsu.stSunpoY.Dstns(NoNow)
                        Hairetsu.stSunpoY.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoY.EachPnt(NoNow - 1).StPoint.ptY + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtY * Hairetsu.stSunpoY.Dstns(NoNow)
                        Hairetsu.stSunpoY.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoY.EachPnt(NoNow).StPoint.ptX + UnitX * UnitSap
                        Hairetsu.stSunpoY.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoY.EachPnt(NoNow).StPoint.ptY + UnitY * UnitSap
                        ' These two updates appear in the opposite order in the other groups; they
                        ' set different variables, so the result is the same.
                        NoNear = No
                        NoNow = NoNow + 1
                    End If
                Next No
                ' This grows or shrinks the arrays to NoNow+1, keeping the ticks and leaving
                ' Dstns(NoNow) at 0.
                ReDim Preserve Hairetsu.stSunpoY.Dstns(NoNow + 1)
                ReDim Preserve Hairetsu.stSunpoY.EachPnt(NoNow + 1)
                ' The offset is against the Y tick direction, 0.8 × UnitSap, ending at the last
                ' placed tick rather than at Main's end.
                Hairetsu.stSunpoY.Main2.StPoint.ptX = Hairetsu.stSunpoY.EachPnt(0).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoY.Main2.StPoint.ptY = Hairetsu.stSunpoY.EachPnt(0).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                Hairetsu.stSunpoY.Main2.EnPoint.ptX = Hairetsu.stSunpoY.EachPnt(NoNow - 1).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoY.Main2.EnPoint.ptY = Hairetsu.stSunpoY.EachPnt(NoNow - 1).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                ' This stores the total length of stSunpoY.Main in the slot after the start
                ' connector.
                Hairetsu.stSunpoY.Dstns(NoNow + 1) = Math.Sqrt((ptXSt1 - ptXEn1) ^ 2 + (ptYSt1 - ptYEn1) ^ 2)
                ' The two connectors tie each end of Main2 back to the matching end of Main.
                Hairetsu.stSunpoY.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoY.Main2.StPoint.ptX
                Hairetsu.stSunpoY.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoY.Main2.StPoint.ptY
                Hairetsu.stSunpoY.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoY.Main.StPoint.ptX
                Hairetsu.stSunpoY.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoY.Main.StPoint.ptY
                Hairetsu.stSunpoY.EachPnt(NoNow + 1).StPoint.ptX = Hairetsu.stSunpoY.Main2.EnPoint.ptX
                Hairetsu.stSunpoY.EachPnt(NoNow + 1).StPoint.ptY = Hairetsu.stSunpoY.Main2.EnPoint.ptY
                Hairetsu.stSunpoY.EachPnt(NoNow + 1).EnPoint.ptX = Hairetsu.stSunpoY.Main.EnPoint.ptX
                Hairetsu.stSunpoY.EachPnt(NoNow + 1).EnPoint.ptY = Hairetsu.stSunpoY.Main.EnPoint.ptY
            End If
        End If
        ' W通寸法の順番を決める
        If Not Hairetsu.WAxis Is Nothing Then
            UBnd = UBound(Hairetsu.WAxis)
            If UBnd > 0 Then
                ' Lng is cleared again, so only W axis distances are compared below.
                ReDim Lng(UBnd)
                ReDim Hairetsu.stSunpoW.Dstns(UBnd)
                ReDim Hairetsu.stSunpoW.EachPnt(UBnd)
                Hairetsu.stSunpoW.EdgeCR = SunpoKr
                ptXSt2 = Hairetsu.WAxis(UBnd).StPoint.ptX
                ptYSt2 = Hairetsu.WAxis(UBnd).StPoint.ptY
                ptXEn2 = Hairetsu.WAxis(UBnd).EnPoint.ptX
                ptYEn2 = Hairetsu.WAxis(UBnd).EnPoint.ptY
                ' The probe line for W axes ends at the normal point on the last W axis.
                ptXUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                Dim DstMin As Double = 10000000
                Dim DansaHypoNow As Double
                Dim StartNo2 As Integer
                ' This finds the W axis end nearest the probe line; the near end goes to ptX1 and
                ' the far end to ptX2.
                For No = 0 To UBnd
                    ptXSt0 = Hairetsu.WAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.WAxis(No).StPoint.ptY
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXSt0, ptYSt0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.WAxis(No).StPoint.ptX
                        ptY1 = Hairetsu.WAxis(No).StPoint.ptY
                        ptX2 = Hairetsu.WAxis(No).EnPoint.ptX
                        ptY2 = Hairetsu.WAxis(No).EnPoint.ptY
                        StartNo2 = No
                    End If
                    ptXEn0 = Hairetsu.WAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.WAxis(No).EnPoint.ptY
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXEn0, ptYEn0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.WAxis(No).EnPoint.ptX
                        ptY1 = Hairetsu.WAxis(No).EnPoint.ptY
                        ptX2 = Hairetsu.WAxis(No).StPoint.ptX
                        ptY2 = Hairetsu.WAxis(No).StPoint.ptY
                        StartNo2 = No
                    End If
                Next
                ptXSt0 = Hairetsu.WAxis(0).StPoint.ptX
                ptYSt0 = Hairetsu.WAxis(0).StPoint.ptY
                ptXEn0 = Hairetsu.WAxis(0).EnPoint.ptX
                ptYEn0 = Hairetsu.WAxis(0).EnPoint.ptY
                ' KeepDir is applied to the chosen W axis through AdjustLineSegEdg2C.
                ptX0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptX
                ptY0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptY
                ' A nearest end on W axis 0 is used directly; any other is projected onto W axis
                ' 0.
                If StartNo2 = 0 Then
                    ptXSt1 = ptX0
                    ptYSt1 = ptY0
                Else
                    ptXSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptX
                    ptYSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptY
                End If
                ' Main for the W group ends on the last W axis.
                ptXEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                Hairetsu.stSunpoW.Main.StPoint.ptX = ptXSt1
                Hairetsu.stSunpoW.Main.StPoint.ptY = ptYSt1
                Hairetsu.stSunpoW.Main.EnPoint.ptX = ptXEn1
                Hairetsu.stSunpoW.Main.EnPoint.ptY = ptYEn1
                ' This is the direction of the W ticks, read before the polyline loop overwrites
                ' ptX1/ptY1.
                UnitX = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtX
                UnitY = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtY
                No = 0
                Lng(0) = 0
                Hairetsu.stSunpoW.Dstns(0) = 0
                Hairetsu.stSunpoW.EachPnt(0).StPoint.ptX = ptXSt1
                Hairetsu.stSunpoW.EachPnt(0).StPoint.ptY = ptYSt1
                Hairetsu.stSunpoW.EachPnt(0).EnPoint.ptX = Hairetsu.stSunpoW.EachPnt(0).StPoint.ptX + UnitX * UnitSap
                Hairetsu.stSunpoW.EachPnt(0).EnPoint.ptY = Hairetsu.stSunpoW.EachPnt(0).StPoint.ptY + UnitY * UnitSap
                NoNow = 1
                NoNear = 0
                For No = 1 To UBnd
                    ptXSt0 = Hairetsu.WAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.WAxis(No).StPoint.ptY
                    ptXEn0 = Hairetsu.WAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.WAxis(No).EnPoint.ptY
                    ' This is the distance from the start of stSunpoW.Main to W axis No.
                    Lng(No) = Hairetsu.MyCal.LineSegDst(ptXSt1, ptYSt1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)
                    AddBoo = 0
                    ' A W axis counts as touching when any polyline vertex is within 1 unit of it.
                    For I = 0 To UBound(Hairetsu.stWholeSum.PolyLine)
                        ptX1 = Hairetsu.stWholeSum.PolyLine(I).ptX
                        ptY1 = Hairetsu.stWholeSum.PolyLine(I).ptY
                        If System.Math.Abs(Hairetsu.MyCal.LineSegDst(ptX1, ptY1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)) < 1 Then
                            AddBoo = 1
                        End If
                    Next I
                    ' This applies the same 0.1 merge threshold and the same last-axis rule as the
                    ' other groups.
                    If System.Math.Abs(Lng(No) - Lng(NoNear)) >= 0.1 AndAlso (AddBoo = 1 Or No = UBnd) Then
                        Hairetsu.stSunpoW.Dstns(NoNow) = Lng(No) - Lng(NoNear)
                        Hairetsu.stSunpoW.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoW.EachPnt(NoNow - 1).StPoint.ptX + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtX * Hairetsu.stSunpoW.Dstns(NoNow)
                        Hairetsu.stSunpoW.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoW.EachPnt(NoNow - 1).StPoint.ptY + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtY * Hairetsu.stSunpoW.Dstns(NoNow)
                        Hairetsu.stSunpoW.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoW.EachPnt(NoNow).StPoint.ptX + UnitX * UnitSap
                        Hairetsu.stSunpoW.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoW.EachPnt(NoNow).StPoint.ptY + UnitY * UnitSap
                        NoNow = NoNow + 1
                        NoNear = No
                    End If
                Next No
                ' Afterward, ticks occupy slots 0 to NoNow-1, and the connectors occupy NoNow and
                ' NoNow+1.
                ReDim Preserve Hairetsu.stSunpoW.Dstns(NoNow + 1)
                ReDim Preserve Hairetsu.stSunpoW.EachPnt(NoNow + 1)
                ' stSunpoW.Main2 is offset from the ticks by 0.8 × UnitSap opposite to
                ' UnitX/UnitY.
                Hairetsu.stSunpoW.Main2.StPoint.ptX = Hairetsu.stSunpoW.EachPnt(0).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoW.Main2.StPoint.ptY = Hairetsu.stSunpoW.EachPnt(0).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                Hairetsu.stSunpoW.Main2.EnPoint.ptX = Hairetsu.stSunpoW.EachPnt(NoNow - 1).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoW.Main2.EnPoint.ptY = Hairetsu.stSunpoW.EachPnt(NoNow - 1).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                ' This stores the straight length of stSunpoW.Main.
                Hairetsu.stSunpoW.Dstns(NoNow + 1) = Math.Sqrt((ptXSt1 - ptXEn1) ^ 2 + (ptYSt1 - ptYEn1) ^ 2)
                ' The connectors join Main2's ends to Main's ends, start to start and end to end.
                Hairetsu.stSunpoW.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoW.Main2.StPoint.ptX
                Hairetsu.stSunpoW.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoW.Main2.StPoint.ptY
                Hairetsu.stSunpoW.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoW.Main.StPoint.ptX
                Hairetsu.stSunpoW.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoW.Main.StPoint.ptY
                Hairetsu.stSunpoW.EachPnt(NoNow + 1).StPoint.ptX = Hairetsu.stSunpoW.Main2.EnPoint.ptX
                Hairetsu.stSunpoW.EachPnt(NoNow + 1).StPoint.ptY = Hairetsu.stSunpoW.Main2.EnPoint.ptY
                Hairetsu.stSunpoW.EachPnt(NoNow + 1).EnPoint.ptX = Hairetsu.stSunpoW.Main.EnPoint.ptX
                Hairetsu.stSunpoW.EachPnt(NoNow + 1).EnPoint.ptY = Hairetsu.stSunpoW.Main.EnPoint.ptY
            End If
        End If
        ' V通寸法の順番を決める
        If Not Hairetsu.VAxis Is Nothing Then
            UBnd = UBound(Hairetsu.VAxis)
            If UBnd > 0 Then
                ' Lng is cleared so that W distances from the previous group are not compared
                ' here.
                ReDim Lng(UBnd)
                ReDim Hairetsu.stSunpoV.Dstns(UBnd)
                ReDim Hairetsu.stSunpoV.EachPnt(UBnd)
                Hairetsu.stSunpoV.EdgeCR = SunpoKr
                ptXSt2 = Hairetsu.VAxis(UBnd).StPoint.ptX
                ptYSt2 = Hairetsu.VAxis(UBnd).StPoint.ptY
                ptXEn2 = Hairetsu.VAxis(UBnd).EnPoint.ptX
                ptYEn2 = Hairetsu.VAxis(UBnd).EnPoint.ptY
                ' The V probe line ends at the normal point on the last V axis.
                ptXUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYUi = Hairetsu.MyCal.NormalPntToSegLineC(EdgeStX, EdgeStY, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                Dim DstMin As Double = 10000000
                Dim DansaHypoNow As Double
                Dim StartNo2 As Integer
                ' This searches both ends of every V axis; a strict comparison keeps the first
                ' minimum found.
                For No = 0 To UBnd
                    ptXSt0 = Hairetsu.VAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.VAxis(No).StPoint.ptY
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXSt0, ptYSt0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.VAxis(No).StPoint.ptX
                        ptY1 = Hairetsu.VAxis(No).StPoint.ptY
                        ptX2 = Hairetsu.VAxis(No).EnPoint.ptX
                        ptY2 = Hairetsu.VAxis(No).EnPoint.ptY
                        StartNo2 = No
                    End If
                    ptXEn0 = Hairetsu.VAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.VAxis(No).EnPoint.ptY
                    DansaHypoNow = Hairetsu.MyCal.LineSegDst(ptXEn0, ptYEn0, EdgeStX, EdgeStY, ptXUi, ptYUi)
                    If DansaHypoNow < DstMin Then
                        DstMin = DansaHypoNow
                        ptX1 = Hairetsu.VAxis(No).EnPoint.ptX
                        ptY1 = Hairetsu.VAxis(No).EnPoint.ptY
                        ptX2 = Hairetsu.VAxis(No).StPoint.ptX
                        ptY2 = Hairetsu.VAxis(No).StPoint.ptY
                        StartNo2 = No
                    End If
                Next
                ptXSt0 = Hairetsu.VAxis(0).StPoint.ptX
                ptYSt0 = Hairetsu.VAxis(0).StPoint.ptY
                ptXEn0 = Hairetsu.VAxis(0).EnPoint.ptX
                ptYEn0 = Hairetsu.VAxis(0).EnPoint.ptY
                ' The adjusted point comes from the chosen V axis, far end first, with length
                ' KeepDir.
                ptX0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptX
                ptY0 = Hairetsu.MyCal.AdjustLineSegEdg2C(ptX2, ptY2, ptX1, ptY1, KeepDir).ptY
                ' The start of stSunpoV.Main is always on V axis 0, either directly or through
                ' projection.
                If StartNo2 = 0 Then
                    ptXSt1 = ptX0
                    ptYSt1 = ptY0
                Else
                    ptXSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptX
                    ptYSt1 = Hairetsu.MyCal.NormalPntToSegLineC(ptX0, ptY0, ptXSt0, ptYSt0, ptXEn0, ptYEn0).ptY
                End If
                ' The end of stSunpoV.Main is the normal point on the last V axis.
                ptXEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptX
                ptYEn1 = Hairetsu.MyCal.NormalPntToSegLineC(ptXSt1, ptYSt1, ptXSt2, ptYSt2, ptXEn2, ptYEn2).ptY
                Hairetsu.stSunpoV.Main.StPoint.ptX = ptXSt1
                Hairetsu.stSunpoV.Main.StPoint.ptY = ptYSt1
                Hairetsu.stSunpoV.Main.EnPoint.ptX = ptXEn1
                Hairetsu.stSunpoV.Main.EnPoint.ptY = ptYEn1
                ' The V tick direction must be read here, before the polyline loop reuses
                ' ptX1/ptY1.
                UnitX = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtX
                UnitY = Hairetsu.MyCal.AxisToUnitC(ptX1, ptY1, ptX2, ptY2).amtY
                No = 0
                Lng(0) = 0
                Hairetsu.stSunpoV.Dstns(0) = 0
                Hairetsu.stSunpoV.EachPnt(0).StPoint.ptX = ptXSt1
                Hairetsu.stSunpoV.EachPnt(0).StPoint.ptY = ptYSt1
                Hairetsu.stSunpoV.EachPnt(0).EnPoint.ptX = Hairetsu.stSunpoV.EachPnt(0).StPoint.ptX + UnitX * UnitSap
                Hairetsu.stSunpoV.EachPnt(0).EnPoint.ptY = Hairetsu.stSunpoV.EachPnt(0).StPoint.ptY + UnitY * UnitSap
                NoNow = 1
                NoNear = 0
                For No = 1 To UBnd
                    ptXSt0 = Hairetsu.VAxis(No).StPoint.ptX
                    ptYSt0 = Hairetsu.VAxis(No).StPoint.ptY
                    ptXEn0 = Hairetsu.VAxis(No).EnPoint.ptX
                    ptYEn0 = Hairetsu.VAxis(No).EnPoint.ptY
                    ' Lng(No) is measured from the start of stSunpoV.Main to V axis No.
                    Lng(No) = Hairetsu.MyCal.LineSegDst(ptXSt1, ptYSt1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)
                    AddBoo = 0
                    ' Every polyline vertex is tested against V axis No with a tolerance of 1
                    ' unit.
                    For I = 0 To UBound(Hairetsu.stWholeSum.PolyLine)
                        ptX1 = Hairetsu.stWholeSum.PolyLine(I).ptX
                        ptY1 = Hairetsu.stWholeSum.PolyLine(I).ptY
                        If System.Math.Abs(Hairetsu.MyCal.LineSegDst(ptX1, ptY1, ptXSt0, ptYSt0, ptXEn0, ptYEn0)) < 1 Then
                            AddBoo = 1
                        End If
                    Next I
                    ' A V axis is ticked when it is at least 0.1 from the previous ticked axis and
                    ' either touches the polyline or is the last V axis.
                    If System.Math.Abs(Lng(No) - Lng(NoNear)) >= 0.1 AndAlso (AddBoo = 1 Or No = UBnd) Then
                        Hairetsu.stSunpoV.Dstns(NoNow) = Lng(No) - Lng(NoNear)
                        Hairetsu.stSunpoV.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoV.EachPnt(NoNow - 1).StPoint.ptX + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtX * Hairetsu.stSunpoV.Dstns(NoNow)
                        Hairetsu.stSunpoV.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoV.EachPnt(NoNow - 1).StPoint.ptY + Hairetsu.MyCal.AxisToUnitC(ptXSt1, ptYSt1, ptXEn1, ptYEn1).amtY * Hairetsu.stSunpoV.Dstns(NoNow)
                        Hairetsu.stSunpoV.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoV.EachPnt(NoNow).StPoint.ptX + UnitX * UnitSap
                        Hairetsu.stSunpoV.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoV.EachPnt(NoNow).StPoint.ptY + UnitY * UnitSap
                        NoNow = NoNow + 1
                        NoNear = No
                    End If
                Next No
                ' This resizes to NoNow+1, so the two connector slots follow the last tick.
                ReDim Preserve Hairetsu.stSunpoV.Dstns(NoNow + 1)
                ReDim Preserve Hairetsu.stSunpoV.EachPnt(NoNow + 1)
                ' Main2 for V runs from the first to the last placed tick, shifted 0.8 × UnitSap
                ' back along the tick direction.
                Hairetsu.stSunpoV.Main2.StPoint.ptX = Hairetsu.stSunpoV.EachPnt(0).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoV.Main2.StPoint.ptY = Hairetsu.stSunpoV.EachPnt(0).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                Hairetsu.stSunpoV.Main2.EnPoint.ptX = Hairetsu.stSunpoV.EachPnt(NoNow - 1).StPoint.ptX + UnitX * UnitSap * -1 * 0.8
                Hairetsu.stSunpoV.Main2.EnPoint.ptY = Hairetsu.stSunpoV.EachPnt(NoNow - 1).StPoint.ptY + UnitY * UnitSap * -1 * 0.8
                ' The last slot of stSunpoV.Dstns holds the length of stSunpoV.Main.
                Hairetsu.stSunpoV.Dstns(NoNow + 1) = Math.Sqrt((ptXSt1 - ptXEn1) ^ 2 + (ptYSt1 - ptYEn1) ^ 2)
                ' Connector NoNow links the start of Main2 to the start of Main.
                Hairetsu.stSunpoV.EachPnt(NoNow).StPoint.ptX = Hairetsu.stSunpoV.Main2.StPoint.ptX
                Hairetsu.stSunpoV.EachPnt(NoNow).StPoint.ptY = Hairetsu.stSunpoV.Main2.StPoint.ptY
                Hairetsu.stSunpoV.EachPnt(NoNow).EnPoint.ptX = Hairetsu.stSunpoV.Main.StPoint.ptX
                Hairetsu.stSunpoV.EachPnt(NoNow).EnPoint.ptY = Hairetsu.stSunpoV.Main.StPoint.ptY
                Hairetsu.stSunpoV.EachPnt(NoNow + 1).StPoint.ptX = Hairetsu.stSunpoV.Main2.EnPoint.ptX
                Hairetsu.stSunpoV.EachPnt(NoNow + 1).StPoint.ptY = Hairetsu.stSunpoV.Main2.EnPoint.ptY
                ' Connector NoNow+1 ends at Main's end, closing the V chain.
                Hairetsu.stSunpoV.EachPnt(NoNow + 1).EnPoint.ptX = Hairetsu.stSunpoV.Main.EnPoint.ptX
                Hairetsu.stSunpoV.EachPnt(NoNow + 1).EnPoint.ptY = Hairetsu.stSunpoV.Main.EnPoint.ptY
            End If
        End If
    End Sub
End Class

''' <summary>
''' Turns the wall pieces held in the shared Hairetsu arrays into wall edge lines. WallMake1D moves
''' short pieces that cross a long piece into stKaiko, then offsets every remaining piece into a
''' left and a right edge in stWalls. LineMaxVector copies the non-zero pieces into EachLine, groups
''' them by direction and ranks each line by its distance from one fixed point. HoulakuInteglate
''' reads stWalls(i) together with EachLine(i), which match only when both come from the same
''' non-zero pieces in the same axis-then-wall order, as happens when LineMaxVector runs after
''' WallMake1D has zeroed its moved pieces and lowered LineSum. RowCangePnt and RowCangeLine are
''' selection sorts that order crossing points along an edge and distances within a direction group.
''' </summary>
Public Class WLineWork
    ''' <summary>
    ''' Scratch buffer for HoulakuInteglate. Each edge pass reallocates it to LineSum * 2 + 1 slots,
    ''' fills it with crossing points in the order the other walls are scanned, then trims it to the
    ''' number found. Being a field, it keeps the last edge's points between calls.
    ''' </summary>
    Dim LineIntSec() As Hairetsu.Point
    ''' <summary>
    ''' Receives the current edge's crossing points reordered by RowCangePnt, nearest to the edge's
    ''' start point first; the piece-building code indexes into it by that order.
    ''' </summary>
    Dim LineIntSec2() As Hairetsu.Point
    ''' <summary>
    ''' Shared loop variable for every For Each over values returned by MyCal in WallMake1D and
    ''' HoulakuInteglate; each value is converted to Double when assigned. Inside RowCangeLine the
    ''' parameter named Val hides this field.
    ''' </summary>
    Dim Val As Double

    ''' <summary>
    ''' Returns the points of ColumnPnt ordered by straight-line distance from (X0, Y0), nearest
    ''' first, as a new array of the same length. Each pass scans every index not yet taken, keeps
    ''' the closest and marks that index in ComList, so the work grows with the cube of the count.
    ''' Example: points (5,0), (1,0), (3,0) with X0 = 0 and Y0 = 0 give distances 5, 1, 3 and the
    ''' result (1,0), (3,0), (5,0). HoulakuInteglate uses it to line up an edge's crossing points
    ''' from the edge's start point.
    ''' </summary>
    Public Function RowCangePnt(ColumnPnt() As Hairetsu.Point, X0 As Double, Y0 As Double) As Hairetsu.Point()
        Dim i, j, lIndex, MinIdx As Integer
        Dim XX, YY, XX0, YY0, dsd, DsdMn As Double
        Dim ComList As New List(Of Integer)
        Dim ReValuePnt() As Hairetsu.Point

        ' An empty input array has UBound -1, so ReValuePnt is sized to no elements, both loops
        ' are skipped and an empty array is returned.
        lIndex = UBound(ColumnPnt)
        ReDim ReValuePnt(lIndex)

        For j = 0 To lIndex '配列の個数でループ
            ' The running minimum starts at 10,000,000, so a point whose distance is not below
            ' that can never be picked in a pass.
            DsdMn = 10000000 'リセット
            For i = 0 To lIndex
                If Not ComList.Contains(i) Then
                    XX = ColumnPnt(i).ptX
                    YY = ColumnPnt(i).ptY
                    ' A point at exactly (0,0) counts as an empty slot. If no candidate remains in
                    ' a pass, MinIdx, XX0 and YY0 keep the previous pass's values, so that slot
                    ' repeats the previous point.
                    If Not (XX = 0 And YY = 0) Then
                        dsd = Math.Sqrt((XX - X0) ^ 2 + (YY - Y0) ^ 2)
                        ' Strict less-than means that, of two points at the same distance, the one
                        ' with the lower index is taken first and the other follows in a later
                        ' pass.
                        If dsd < DsdMn Then
                            DsdMn = dsd
                            XX0 = XX : YY0 = YY
                            MinIdx = i
                        End If
                    End If
                End If
            Next
            ' Marking the index rather than the coordinates lets two identical points both appear
            ' in the output.
            ComList.Add(MinIdx)
            ReValuePnt(j).ptX = XX0
            ReValuePnt(j).ptY = YY0
        Next
        ComList.Clear()
        Return ReValuePnt
    End Function

    ''' <summary>
    ''' Returns a copy of Val sorted ascending by repeated minimum selection over indexes not yet
    ''' used. Example: {3, 1, 2} gives {1, 2, 3}, and {2, 2, 1} gives {1, 2, 2}. An empty array
    ''' comes back empty. LineMaxVector sorts each direction group's distances with it, so a line's
    ''' rank within its group is the position of its distance in the result.
    ''' </summary>
    Public Function RowCangeLine(Val() As Double) As Double()
        Dim i, j, lIndex, MinIdx As Integer
        Dim Val0, MinVal As Double
        Dim ComList As New List(Of Integer)
        Dim ReValueLine() As Double

        lIndex = UBound(Val)
        ReDim ReValueLine(lIndex)

        For j = 0 To lIndex '配列の個数でループ
            ' A value of 10,000,000 or more never beats this start value. If every remaining value
            ' is that large, Val0 and MinIdx keep the previous pass's result (0 on the first
            ' pass), and that value is written again.
            MinVal = 10000000 'リセット
            For i = 0 To lIndex
                If Not ComList.Contains(i) Then
                    ' Strict less-than takes equal values in index order, and because used indexes
                    ' rather than values are tracked, each duplicate appears once.
                    If Val(i) < MinVal Then
                        MinVal = Val(i)
                        MinIdx = i
                        Val0 = Val(i)
                    End If
                End If
            Next
            ComList.Add(MinIdx)
            ReValueLine(j) = Val0
        Next
        ComList.Clear()
        Return ReValueLine
    End Function

    ''' <summary>
    ''' Fills EachLine from the non-zero wall pieces of every axis. It then puts each line into one
    ''' of five direction groups: Cood 0 to 3 for the four most common directions and 4 for the
    ''' rest. It numbers each line within its group by distance rank. Directions are compared with a
    ''' tolerance of 0.01 radians, and opposite directions count as one. The group sizes go to
    ''' XAxisNum, YAxisNum, WAxisNum, VAxisNum and NAxisNum, and XAxis, YAxis, WAxis and VAxis are
    ''' resized to match. Their endpoints are filled only when SunpoFlag or HashiraFlag is set.
    ''' </summary>
    Public Sub LineMaxVector()
        Dim i, j, k, m, lIndex, XNum, YNum, cnt As Integer
        Dim StpX, StpY, EnpX, EnpY As Double
        Dim ComList As New List(Of Integer) '一応LIST
        Dim ComList2 As New List(Of Integer) '一応LIST
        Dim ComList3 As New List(Of Integer) '一応LIST
        Dim ComList4 As New List(Of Integer) '一応LIST
        Dim ComList5 As New List(Of Integer) '一応LIST
        Dim Pi As Double

        ' +Pi and -Pi below mean opposite directions, and Pi * 2 is a full turn.
        Pi = Math.Atan(1) * 4
        ' EachLine gets LineSum + 1 slots and the loop below fills slots 0 to m - 1, so the
        ' non-zero pieces across all axes must fit in that count. Slots past m are left as the
        ' ReDim made them and still take part in the grouping below.
        ReDim Hairetsu.EachLine(Hairetsu.LineSum)

        Dim DsdBS0, DsdBS1, DsdBS2, DsdBS3, DsdBS4 As Double
        Dim CommonLine(Hairetsu.LineSum) As Integer
        Dim WallAng(Hairetsu.LineSum), WallLG0(Hairetsu.LineSum), WallLG1(Hairetsu.LineSum), WallLG2(Hairetsu.LineSum), WallLG3(Hairetsu.LineSum) As Double

        lIndex = UBound(Hairetsu.stAxis) '配列の個数でループ
        m = 0
        ' The reference point lies 1,000,000 less in both X and Y than the start of the first
        ' axis's first piece, so every DsdFrmBS is taken from this one fixed point. It is held as
        ' Single, which keeps only about seven significant digits.
        Dim OrgX As Single = Hairetsu.stAxis(0).ItWall(0).StPoint.ptX - 1000000
        Dim OrgY As Single = Hairetsu.stAxis(0).ItWall(0).StPoint.ptY - 1000000
        ' MaxWallWidth ends as the largest WallWide of any copied line, but never below 10.
        Hairetsu.MaxWallWidth = 10
        For i = 0 To lIndex '配列の初め
            ' An axis without a wall list ends the whole method here. EachLine is then sized but
            ' only partly filled, and the grouping, counts and numbering below are not done.
            If Hairetsu.stAxis(i).ItWall Is Nothing Then Exit Sub
            For j = 0 To UBound(Hairetsu.stAxis(i).ItWall) '配列の個数でループ
                StpX = Hairetsu.stAxis(i).ItWall(j).StPoint.ptX
                StpY = Hairetsu.stAxis(i).ItWall(j).StPoint.ptY
                EnpX = Hairetsu.stAxis(i).ItWall(j).EnPoint.ptX
                EnpY = Hairetsu.stAxis(i).ItWall(j).EnPoint.ptY
                ' A piece whose four coordinates are all 0 is skipped, so it gets no EachLine slot
                ' and m does not advance.
                If (StpX = 0 And StpY = 0 And EnpX = 0 And EnpY = 0) Then GoTo Skip1

                Hairetsu.EachLine(m).ItWall.StPoint.ptX = StpX
                Hairetsu.EachLine(m).ItWall.StPoint.ptY = StpY
                Hairetsu.EachLine(m).ItWall.EnPoint.ptX = EnpX
                Hairetsu.EachLine(m).ItWall.EnPoint.ptY = EnpY

                ' An angle within 0.0001 of a full turn is stored as 0, so a direction that
                ' SegAngfrmOrgn returns as 2 * Pi groups with one returned as 0.
                If Math.Abs(Hairetsu.MyCal.SegAngfrmOrgn(StpX, StpY, EnpX, EnpY) - Pi * 2) < 0.0001 Then
                    Hairetsu.EachLine(m).LineAng = 0
                Else
                    Hairetsu.EachLine(m).LineAng = Hairetsu.MyCal.SegAngfrmOrgn(StpX, StpY, EnpX, EnpY)
                End If

                ' DsdFrmBS is the LineSegDst result taken from the fixed reference point. The
                ' ranking pass at the end orders the lines of a group by this value.
                Hairetsu.EachLine(m).DsdFrmBS = Hairetsu.MyCal.LineSegDst(OrgX, OrgY, StpX, StpY, EnpX, EnpY)
                Hairetsu.EachLine(m).WallWide = Hairetsu.stAxis(i).WallWide
                If Hairetsu.MaxWallWidth < Hairetsu.EachLine(m).WallWide Then
                    Hairetsu.MaxWallWidth = Hairetsu.EachLine(m).WallWide
                End If
                m = m + 1
Skip1:
            Next
        Next

        ComList.Clear()
        lIndex = UBound(Hairetsu.EachLine)
        m = 0
        ' Groups lines by direction. Each line not yet claimed becomes a group's representative.
        ' Every other line whose angle is within 0.01 of it, or of it plus or minus Pi, is counted
        ' and added to ComList, so it cannot start a group of its own. Example: angles 0, Pi,
        ' 0.005 and Pi/2 give WallAng {0, Pi/2} and CommonLine {2, 0}; the counts leave out the
        ' representative itself.
        For i = 0 To lIndex
            If i = 0 Or Not ComList.Contains(i) Then
                cnt = 0
                For j = 0 To lIndex
                    ' And binds tighter than Or here, so the test reads as i <> j and (same angle,
                    ' or angle differing by Pi either way). A j already in ComList is still
                    ' counted and may be added again, because Contains only asks whether it is
                    ' present.
                    If i <> j And (Math.Abs(Hairetsu.EachLine(i).LineAng - Hairetsu.EachLine(j).LineAng) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (Hairetsu.EachLine(j).LineAng + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (Hairetsu.EachLine(j).LineAng - Pi)) < 0.01) Then
                        cnt = cnt + 1
                        ComList.Add(j)
                    End If
                Next
                WallAng(m) = Hairetsu.EachLine(i).LineAng
                CommonLine(m) = cnt '本数
                m = m + 1
            End If
        Next

        ' m is at least 1 whenever EachLine has any slot, because i = 0 always starts a group, so
        ' these trims keep at least one element.
        ReDim Preserve WallAng(m - 1)
        ReDim Preserve CommonLine(m - 1)
        ' DsdBS0 becomes the angle of the group with the most parallel lines. Strict greater-than
        ' keeps the earliest group on a tie, and -10 stays only if there is no group at all.
        DsdBS0 = -10
        lIndex = UBound(WallAng)
        k = -1
        For i = 0 To lIndex
            If CommonLine(i) > k Then
                k = CommonLine(i)
                DsdBS0 = WallAng(i)
            End If
        Next

        ' DsdBS1 is the largest remaining group whose representative angle differs from DsdBS0 by
        ' more than 0.01. If no such group exists it keeps -10, and a -10 direction later matches
        ' only lines whose angle is within 0.01 of -10 or of -10 plus or minus Pi.
        DsdBS1 = -10
        lIndex = UBound(WallAng)
        k = -1
        For i = 0 To lIndex
            If Math.Abs(WallAng(i) - DsdBS0) > 0.01 And CommonLine(i) > k Then
                k = CommonLine(i)
                DsdBS1 = WallAng(i)
            End If
        Next
        ' DsdBS2 and then DsdBS3 repeat the choice, each excluding every direction already picked,
        ' so the picks differ from each other unless fewer groups exist.
        DsdBS2 = -10
        lIndex = UBound(WallAng)
        k = -1
        For i = 0 To lIndex
            If Math.Abs(WallAng(i) - DsdBS0) > 0.01 And Math.Abs(WallAng(i) - DsdBS1) > 0.01 And CommonLine(i) > k Then
                k = CommonLine(i)
                DsdBS2 = WallAng(i)
            End If
        Next
        DsdBS3 = -10
        lIndex = UBound(WallAng)
        k = -1
        For i = 0 To lIndex
            If Math.Abs(WallAng(i) - DsdBS0) > 0.01 And Math.Abs(WallAng(i) - DsdBS1) > 0.01 And Math.Abs(WallAng(i) - DsdBS2) > 0.01 And CommonLine(i) > k Then
                k = CommonLine(i)
                DsdBS3 = WallAng(i)
            End If
        Next

        ' k and m are reused here as the counts for groups 2 and 3, alongside XNum for group 0 and
        ' YNum for group 1. Each count also indexes the next free slot of its WallLG array.
        lIndex = UBound(Hairetsu.EachLine)
        XNum = 0
        YNum = 0
        k = 0
        m = 0
        ' Decides which direction becomes group 0: the first of DsdBS0, DsdBS1 and DsdBS2 whose
        ' angle in degrees lies in 60..120, 240..300, -120..-60 or -300..-240. And binds tighter
        ' than Or, so each pair of bounds forms one band. In this branch DsdBS0 qualifies, so
        ' DsdBS0 goes to group 0 and DsdBS1 to group 1. Example: DsdBS0 = Pi/2 gives 90 degrees,
        ' inside the first band.
        If Hairetsu.MyCal.RadToDeg(DsdBS0) >= 60 And Hairetsu.MyCal.RadToDeg(DsdBS0) <= 120 Or Hairetsu.MyCal.RadToDeg(DsdBS0) >= 240 And Hairetsu.MyCal.RadToDeg(DsdBS0) <= 300 Or Hairetsu.MyCal.RadToDeg(DsdBS0) >= -120 And Hairetsu.MyCal.RadToDeg(DsdBS0) <= -60 Or Hairetsu.MyCal.RadToDeg(DsdBS0) >= -300 And Hairetsu.MyCal.RadToDeg(DsdBS0) <= -240 Then
            For i = 0 To lIndex
                ' The tests run in pick order, so a line that matches two picks within the
                ' tolerance goes to the earlier one. Each matched line also appends its DsdFrmBS
                ' to that group's WallLG array.
                If Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS0) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 0
                    WallLG0(XNum) = Hairetsu.EachLine(i).DsdFrmBS
                    XNum = XNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS1) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 1
                    WallLG1(YNum) = Hairetsu.EachLine(i).DsdFrmBS
                    YNum = YNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS2) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 2
                    WallLG2(k) = Hairetsu.EachLine(i).DsdFrmBS
                    k = k + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS3) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 3
                    WallLG3(m) = Hairetsu.EachLine(i).DsdFrmBS
                    m = m + 1
                Else
                    ' Lines that match none of the four picks get Cood 4 and store no distance.
                    Hairetsu.EachLine(i).Cood = 4
                End If
            Next
        ElseIf Hairetsu.MyCal.RadToDeg(DsdBS1) >= 60 And Hairetsu.MyCal.RadToDeg(DsdBS1) <= 120 Or Hairetsu.MyCal.RadToDeg(DsdBS1) >= 240 And Hairetsu.MyCal.RadToDeg(DsdBS1) <= 300 Or Hairetsu.MyCal.RadToDeg(DsdBS1) >= -120 And Hairetsu.MyCal.RadToDeg(DsdBS1) <= -60 Or Hairetsu.MyCal.RadToDeg(DsdBS1) >= -300 And Hairetsu.MyCal.RadToDeg(DsdBS1) <= -240 Then
            For i = 0 To lIndex
                If Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS0) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 1
                    WallLG1(YNum) = Hairetsu.EachLine(i).DsdFrmBS
                    YNum = YNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS1) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 0
                    WallLG0(XNum) = Hairetsu.EachLine(i).DsdFrmBS
                    XNum = XNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS2) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 2
                    WallLG2(k) = Hairetsu.EachLine(i).DsdFrmBS
                    k = k + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS3) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 3
                    WallLG3(m) = Hairetsu.EachLine(i).DsdFrmBS
                    m = m + 1
                Else
                    Hairetsu.EachLine(i).Cood = 4
                End If
            Next
        ElseIf Hairetsu.MyCal.RadToDeg(DsdBS2) >= 60 And Hairetsu.MyCal.RadToDeg(DsdBS2) <= 120 Or Hairetsu.MyCal.RadToDeg(DsdBS2) >= 240 And Hairetsu.MyCal.RadToDeg(DsdBS2) <= 300 Or Hairetsu.MyCal.RadToDeg(DsdBS2) >= -120 And Hairetsu.MyCal.RadToDeg(DsdBS2) <= -60 Or Hairetsu.MyCal.RadToDeg(DsdBS2) >= -300 And Hairetsu.MyCal.RadToDeg(DsdBS2) <= -240 Then
            For i = 0 To lIndex
                If Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS0) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 1
                    WallLG1(YNum) = Hairetsu.EachLine(i).DsdFrmBS
                    YNum = YNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS1) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 2
                    WallLG2(k) = Hairetsu.EachLine(i).DsdFrmBS
                    k = k + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS2) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 0
                    WallLG0(XNum) = Hairetsu.EachLine(i).DsdFrmBS
                    XNum = XNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS3) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 3
                    WallLG3(m) = Hairetsu.EachLine(i).DsdFrmBS
                    m = m + 1
                Else
                    Hairetsu.EachLine(i).Cood = 4
                End If
            Next
        Else
            ' None of the first three picks lies in a band, so the groups follow pick order, from
            ' DsdBS0 in group 0 through DsdBS3 in group 3.
            For i = 0 To lIndex
                If Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS0) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS0 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 0
                    WallLG0(XNum) = Hairetsu.EachLine(i).DsdFrmBS
                    XNum = XNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS1) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS1 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 1
                    WallLG1(YNum) = Hairetsu.EachLine(i).DsdFrmBS
                    YNum = YNum + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS2) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS2 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 2
                    WallLG2(k) = Hairetsu.EachLine(i).DsdFrmBS
                    k = k + 1
                ElseIf Math.Abs(Hairetsu.EachLine(i).LineAng - DsdBS3) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 + Pi)) < 0.01 Or Math.Abs(Hairetsu.EachLine(i).LineAng - (DsdBS3 - Pi)) < 0.01 Then
                    Hairetsu.EachLine(i).Cood = 3
                    WallLG3(m) = Hairetsu.EachLine(i).DsdFrmBS
                    m = m + 1
                Else
                    Hairetsu.EachLine(i).Cood = 4
                End If
            Next
        End If

        ' Trims each distance list to the lines actually stored. A group with no lines becomes an
        ' empty array, because ReDim Preserve to -1 leaves no elements.
        ReDim Preserve WallLG0(XNum - 1)
        ReDim Preserve WallLG1(YNum - 1)
        ReDim Preserve WallLG2(k - 1)
        ReDim Preserve WallLG3(m - 1)

        '-------各パターン
        Hairetsu.XAxisNum = XNum
        ' Each axis array below gets exactly one slot per line of its group, and the numbering
        ' pass fills those slots by rank.
        Hairetsu.YAxisNum = YNum
        Hairetsu.WAxisNum = k
        Hairetsu.VAxisNum = m

        ReDim Hairetsu.XAxis(XNum - 1)
        ReDim Hairetsu.YAxis(YNum - 1)
        ReDim Hairetsu.WAxis(k - 1)
        ReDim Hairetsu.VAxis(m - 1)

        ' This total subtracts groups 0 to 3 from the slot count, so only group 4 lines and unused
        ' slots stay in it.
        Hairetsu.NAxisNum = Hairetsu.LineSum + 1 - XNum - YNum - k - m

        ' Each list is sorted ascending, so a line's rank in its group is the position of its
        ' distance in the sorted list.
        WallLG0 = RowCangeLine(WallLG0)
        WallLG1 = RowCangeLine(WallLG1)
        WallLG2 = RowCangeLine(WallLG2)
        WallLG3 = RowCangeLine(WallLG3)

        '格納
        lIndex = UBound(Hairetsu.EachLine)
        ' Numbering pass. A line of groups 0 to 3 takes the first sorted position whose distance
        ' is within 0.01 of its own and not yet claimed in that group's ComList, so lines with
        ' equal distances still get distinct numbers. Example: group 0 distances 300, 100 and 200
        ' in EachLine order sort to {100, 200, 300}, and the lines get Number 2, 0 and 1. m
        ' restarts here as the counter for group 4.
        m = 0
        For i = 0 To lIndex
            If Hairetsu.EachLine(i).Cood = 0 Then
                ' DsdBS1 to DsdBS4 are reused from here on as scratch copies of the current line's
                ' distance; the direction picks are no longer read after the grouping.
                DsdBS1 = Hairetsu.EachLine(i).DsdFrmBS
                j = 0
                For k = 0 To UBound(WallLG0)
                    ' j works as a found flag, so only the first matching position is claimed even
                    ' though the loop runs to the end of the list.
                    If j = 0 And Math.Abs(DsdBS1 - WallLG0(k)) < 0.01 And Not ComList2.Contains(k) Then
                        Hairetsu.EachLine(i).Number = k
                        ComList2.Add(k)
                        j = 1
                        ' With either flag set, the axis slot at the line's rank receives the
                        ' line's endpoints, so XAxis, YAxis, WAxis and VAxis end up ordered by
                        ' distance from the reference point.
                        If Hairetsu.SunpoFlag = True Or Hairetsu.HashiraFlag = True Then
                            Hairetsu.XAxis(k).StPoint.ptX = Hairetsu.EachLine(i).ItWall.StPoint.ptX
                            Hairetsu.XAxis(k).StPoint.ptY = Hairetsu.EachLine(i).ItWall.StPoint.ptY
                            Hairetsu.XAxis(k).EnPoint.ptX = Hairetsu.EachLine(i).ItWall.EnPoint.ptX
                            Hairetsu.XAxis(k).EnPoint.ptY = Hairetsu.EachLine(i).ItWall.EnPoint.ptY
                        End If
                    End If
                Next
            ElseIf Hairetsu.EachLine(i).Cood = 1 Then
                DsdBS2 = Hairetsu.EachLine(i).DsdFrmBS
                j = 0
                For k = 0 To UBound(WallLG1)
                    If j = 0 And Math.Abs(DsdBS2 - WallLG1(k)) < 0.01 And Not ComList3.Contains(k) Then
                        Hairetsu.EachLine(i).Number = k
                        ComList3.Add(k)
                        j = 1
                        If Hairetsu.SunpoFlag = True Or Hairetsu.HashiraFlag = True Then
                            Hairetsu.YAxis(k).StPoint.ptX = Hairetsu.EachLine(i).ItWall.StPoint.ptX
                            Hairetsu.YAxis(k).StPoint.ptY = Hairetsu.EachLine(i).ItWall.StPoint.ptY
                            Hairetsu.YAxis(k).EnPoint.ptX = Hairetsu.EachLine(i).ItWall.EnPoint.ptX
                            Hairetsu.YAxis(k).EnPoint.ptY = Hairetsu.EachLine(i).ItWall.EnPoint.ptY
                        End If
                    End If
                Next

            ElseIf Hairetsu.EachLine(i).Cood = 2 Then
                DsdBS3 = Hairetsu.EachLine(i).DsdFrmBS
                j = 0
                For k = 0 To UBound(WallLG2)
                    If j = 0 And Math.Abs(DsdBS3 - WallLG2(k)) < 0.01 And Not ComList4.Contains(k) Then
                        Hairetsu.EachLine(i).Number = k
                        ComList4.Add(k)
                        j = 1
                        If Hairetsu.SunpoFlag = True Or Hairetsu.HashiraFlag = True Then
                            Hairetsu.WAxis(k).StPoint.ptX = Hairetsu.EachLine(i).ItWall.StPoint.ptX
                            Hairetsu.WAxis(k).StPoint.ptY = Hairetsu.EachLine(i).ItWall.StPoint.ptY
                            Hairetsu.WAxis(k).EnPoint.ptX = Hairetsu.EachLine(i).ItWall.EnPoint.ptX
                            Hairetsu.WAxis(k).EnPoint.ptY = Hairetsu.EachLine(i).ItWall.EnPoint.ptY
                        End If
                    End If
                Next

            ElseIf Hairetsu.EachLine(i).Cood = 3 Then
                DsdBS4 = Hairetsu.EachLine(i).DsdFrmBS
                j = 0
                For k = 0 To UBound(WallLG3)
                    If j = 0 And Math.Abs(DsdBS4 - WallLG3(k)) < 0.01 And Not ComList5.Contains(k) Then
                        Hairetsu.EachLine(i).Number = k
                        ComList5.Add(k)
                        j = 1
                        If Hairetsu.SunpoFlag = True Or Hairetsu.HashiraFlag = True Then
                            Hairetsu.VAxis(k).StPoint.ptX = Hairetsu.EachLine(i).ItWall.StPoint.ptX
                            Hairetsu.VAxis(k).StPoint.ptY = Hairetsu.EachLine(i).ItWall.StPoint.ptY
                            Hairetsu.VAxis(k).EnPoint.ptX = Hairetsu.EachLine(i).ItWall.EnPoint.ptX
                            Hairetsu.VAxis(k).EnPoint.ptY = Hairetsu.EachLine(i).ItWall.EnPoint.ptY
                        End If
                    End If
                Next
            Else
                ' Group 4 lines are numbered 0, 1, 2 and so on in EachLine order, with no distance
                ' ranking.
                Hairetsu.EachLine(i).Number = m
                m = m + 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs in two passes over stAxis. The first pass finds pieces no longer than SkipLength that
    ''' cross a piece longer than 600 elsewhere. It records each such piece in stKaiko of the axis
    ''' holding the crossed piece, then zeroes it in place. The second pass sends every remaining
    ''' non-zero piece through VecParaMoveLeft and VecParaMoveRight with half its axis's WallWide,
    ''' and stores both results in stWalls, which is sized to the reduced LineSum.
    ''' </summary>
    Public Sub WallMake1D()
        Dim i, j, k, lIndex, lIndex2, a, b, tU As Integer
        Dim StpX, StpY, EnpX, EnpY, Wid As Double
        Dim tStpX, tStpY, tEnpX, tEnpY, Dist1, Dist2 As Double
        Dim jdg As Integer
        Dim RPnts(3), LPnts(3), CPnts(3) As Double
        Dim CrossAxis As Integer

        lIndex = UBound(Hairetsu.stAxis)
        ' Every axis needs a wall list.
        For i = 0 To lIndex
            If Hairetsu.stAxis(i).ItWall Is Nothing Then
                ' Application.Exit asks the message loops to close and then returns, so Exit Sub
                ' is still needed to stop this method from going on with the missing wall list.
                MessageBox.Show("壁厚が0か構成要素がありません。壁の作成を中止します。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Application.Exit()
                Exit Sub
            End If
        Next
        ' Only pieces of length up to 1500 are checked for becoming openings; longer pieces always
        ' stay walls.
        Dim SkipLength As Single = 1500

        '------壁を点と点で分割、平行に移動
        b = 0
        For i = 0 To lIndex
            For j = 0 To UBound(Hairetsu.stAxis(i).ItWall) '配列の個数でループ
                k = 0
                StpX = Hairetsu.stAxis(i).ItWall(j).StPoint.ptX
                StpY = Hairetsu.stAxis(i).ItWall(j).StPoint.ptY
                EnpX = Hairetsu.stAxis(i).ItWall(j).EnPoint.ptX
                EnpY = Hairetsu.stAxis(i).ItWall(j).EnPoint.ptY
                Dist1 = Math.Sqrt((EnpX - StpX) ^ 2 + (EnpY - StpY) ^ 2) '各X軸構成要素の距離
                a = 0
                ' CPnts has four slots, so AdjustLineSegCnt must yield at most four values here.
                For Each Val In Hairetsu.MyCal.AdjustLineSegCnt(StpX, StpY, EnpX, EnpY, Dist1 / 2)
                    CPnts(a) = Val
                    a = a + 1
                Next
                tStpX = CPnts(0) : tStpY = CPnts(1) : tEnpX = CPnts(2) : tEnpY = CPnts(3)

                jdg = 0
                ' A short piece qualifies only if it crosses a piece longer than 600 in some axis.
                If Dist1 <= SkipLength Then
                    For tU = 0 To UBound(Hairetsu.stAxis) '配列の個数でループ
                        For k = 0 To UBound(Hairetsu.stAxis(tU).ItWall) '配列の個数でループ
                            tStpX = Hairetsu.stAxis(tU).ItWall(k).StPoint.ptX
                            tStpY = Hairetsu.stAxis(tU).ItWall(k).StPoint.ptY
                            tEnpX = Hairetsu.stAxis(tU).ItWall(k).EnPoint.ptX
                            tEnpY = Hairetsu.stAxis(tU).ItWall(k).EnPoint.ptY
                            ' A piece already zeroed by an earlier match has length 0, so it never
                            ' passes the Dist2 > 600 test and cannot be a crossing target.
                            Dist2 = Math.Sqrt((tStpX - tEnpX) ^ 2 + (tStpY - tEnpY) ^ 2) '各X軸構成要素の距離

                            '線の重なり
                            If (tU <> i Or k <> j) And Hairetsu.MyCal.JdgLineIntSec(StpX, StpY, EnpX, EnpY, tStpX, tStpY, tEnpX, tEnpY) = True And Dist2 > 600 Then '長さが600以下ならスキップ
                                ' CPnts now receives the crossing point and CrossAxis the axis it was
                                ' found in. That crossing point is stored as the opening's
                                ' position.
                                jdg = 1
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(StpX, StpY, EnpX, EnpY, tStpX, tStpY, tEnpX, tEnpY)
                                    CPnts(a) = Val
                                    a = a + 1
                                Next
                                CrossAxis = tU
                                ' Exit For leaves only the k loop. A later axis that also matches
                                ' overwrites CrossAxis and CPnts, so the last matching axis receives
                                ' the opening.
                                Exit For
                            End If
                        Next
                    Next

                End If

                ' Center receives the whole short piece, so the opening record keeps both of its
                ' ends as well as the crossing point.
                If jdg = 1 Then
                    ' Precondition: stKaiko(CrossAxis).Center must already be allocated, because UBound
                    ' is read before growing it. Axis grows to the same length.
                    lIndex2 = UBound(Hairetsu.stKaiko(CrossAxis).Center)
                    ReDim Preserve Hairetsu.stKaiko(CrossAxis).Center(lIndex2 + 1)
                    ReDim Preserve Hairetsu.stKaiko(CrossAxis).Axis(lIndex2 + 1)
                    ' b counts the moved pieces, so that LineSum can be reduced by the same number
                    ' after the scan.
                    b = b + 1
                    Hairetsu.stKaiko(CrossAxis).Center(lIndex2 + 1).StPoint.ptX = StpX
                    Hairetsu.stKaiko(CrossAxis).Center(lIndex2 + 1).StPoint.ptY = StpY
                    Hairetsu.stKaiko(CrossAxis).Center(lIndex2 + 1).EnPoint.ptX = EnpX
                    Hairetsu.stKaiko(CrossAxis).Center(lIndex2 + 1).EnPoint.ptY = EnpY
                    Hairetsu.stKaiko(CrossAxis).Axis(lIndex2 + 1).ptX = CPnts(0)
                    Hairetsu.stKaiko(CrossAxis).Axis(lIndex2 + 1).ptY = CPnts(1)
                    ' Zeroing the piece removes it from the walls, because the second pass below
                    ' and LineMaxVector both skip pieces whose four coordinates are 0.
                    Hairetsu.stAxis(i).ItWall(j).StPoint.ptX = 0
                    Hairetsu.stAxis(i).ItWall(j).StPoint.ptY = 0
                    Hairetsu.stAxis(i).ItWall(j).EnPoint.ptX = 0
                    Hairetsu.stAxis(i).ItWall(j).EnPoint.ptY = 0
                End If

            Next
        Next

        ' LineSum drops by the number of moved pieces, so stWalls gets LineSum + 1 slots for the
        ' pieces that remain.
        Hairetsu.LineSum = Hairetsu.LineSum - b

        ReDim Hairetsu.stWalls(Hairetsu.LineSum)

        b = 0
        For i = 0 To lIndex

            lIndex2 = UBound(Hairetsu.stAxis(i).ItWall)
            Wid = Hairetsu.stAxis(i).WallWide
            For j = 0 To lIndex2 '配列の個数でループ
                k = 0
                StpX = Hairetsu.stAxis(i).ItWall(j).StPoint.ptX
                StpY = Hairetsu.stAxis(i).ItWall(j).StPoint.ptY
                EnpX = Hairetsu.stAxis(i).ItWall(j).EnPoint.ptX
                EnpY = Hairetsu.stAxis(i).ItWall(j).EnPoint.ptY
                ' Zeroed pieces, whether moved above or all-zero from the start, use no stWalls
                ' slot. So b matches the index LineMaxVector gives the same piece when it runs on
                ' the same data.
                If Not (StpX = 0 And StpY = 0 And EnpX = 0 And EnpY = 0) Then

                    a = 0
                    ' The piece goes through VecParaMoveLeft with half the axis's WallWide, and
                    ' the four values returned become the ItWallL segment.
                    For Each Val In Hairetsu.MyCal.VecParaMoveLeft(StpX, StpY, EnpX, EnpY, Wid / 2)
                        RPnts(a) = Val
                        a = a + 1
                    Next
                    Hairetsu.stWalls(b).ItWallL.StPoint.ptX = RPnts(0)
                    Hairetsu.stWalls(b).ItWallL.StPoint.ptY = RPnts(1)
                    Hairetsu.stWalls(b).ItWallL.EnPoint.ptX = RPnts(2)
                    Hairetsu.stWalls(b).ItWallL.EnPoint.ptY = RPnts(3)

                    a = 0
                    ' RPnts is reused for the right side only after the left side's four values
                    ' have been copied out.
                    For Each Val In Hairetsu.MyCal.VecParaMoveRight(StpX, StpY, EnpX, EnpY, Wid / 2)
                        RPnts(a) = Val
                        a = a + 1
                    Next
                    Hairetsu.stWalls(b).ItWallR.StPoint.ptX = RPnts(0)
                    Hairetsu.stWalls(b).ItWallR.StPoint.ptY = RPnts(1)
                    Hairetsu.stWalls(b).ItWallR.EnPoint.ptX = RPnts(2)
                    Hairetsu.stWalls(b).ItWallR.EnPoint.ptY = RPnts(3)

                    ' b stops advancing at LineSum, so writes never go past the last stWalls slot;
                    ' Exit For ends only this axis's inner loop.
                    If b >= Hairetsu.LineSum Then Exit For
                    b = b + 1
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' For each wall i, cuts its left edge and then its right edge at the crossings with the other
    ''' walls' edges and writes the pieces to stWallSegs(i). It then adds end-cap lines in
    ''' stAddEdgLines(i) and closing lines in stAddTrmLines(i) where the flags mark an edge end as
    ''' free. stWalls must hold at least UBound(EachLine) + 1 walls. HoulakuType 0 cuts at every
    ''' crossing that JdgLineIntSec2 accepts. Any other value cuts only at walls at least as wide,
    ''' stretching wider walls' edges first.
    ''' </summary>
    Public Sub HoulakuInteglate()
        Dim i, j, k, m, a, lIndex, lIndex2, LineSum, EvalVal, EvalSt, EvalEn, StFlg, EnFlg As Integer
        Dim WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, Wid, WidJ As Double
        Dim StpXL, StpYL, EnpXL, EnpYL, StpXR, StpYR, EnpXR, EnpYR As Double
        Dim DsdX0, DsdY0, DsdX, DsdY, StpX0, StpY0, EnpX0, EnpY0 As Double
        Dim DsdX0R, DsdY0R, DsdXR, DsdYR, StpX0R, StpY0R, EnpX0R, EnpY0R As Double
        Dim DstA, DstB, DstC, Dist1, Dist2 As Double
        Dim jdg1, jdg2, jdg3, jdg4 As Integer
        Dim LStFlg, LEnFlg, RStFlg, REnFlg As Integer
        Dim LPnts(3), RPnts(3) As Double
        Dim JoinParts As Single

        ' The For bound below is evaluated once, so reassigning LineSum inside the loop to count
        ' crossings does not change how many walls are processed.
        LineSum = UBound(Hairetsu.EachLine)
        ReDim Hairetsu.stWallSegs(LineSum)
        ReDim Hairetsu.stAddEdgLines(LineSum)
        ReDim Hairetsu.stAddTrmLines(LineSum)

        '各壁構成要素について
        For i = 0 To LineSum
            '各壁の左辺を点と点で交差分割して整列

            LineSum = UBound(Hairetsu.EachLine)
            ' Each other wall can add up to two crossings, one with each of its edges, so LineSum
            ' * 2 + 1 slots cover the worst case.
            ReDim LineIntSec(LineSum * 2)
            ' These hold up to two edges of walls that met this left edge with only one of their
            ' edges. The right edge's end caps read them later, so they are cleared for each wall
            ' to avoid carrying over a previous wall's values.
            DsdX0 = 0 : DsdY0 = 0 : DsdX = 0 : DsdY = 0
            StpX0 = 0 : StpY0 = 0 : EnpX0 = 0 : EnpY0 = 0

            WpStpXL = Hairetsu.stWalls(i).ItWallL.StPoint.ptX
            WpStpYL = Hairetsu.stWalls(i).ItWallL.StPoint.ptY
            WpEnpXL = Hairetsu.stWalls(i).ItWallL.EnPoint.ptX
            WpEnpYL = Hairetsu.stWalls(i).ItWallL.EnPoint.ptY
            ' Wid is wall i's width from EachLine(i); comparing it with each WidJ selects the
            ' cutting rule.
            Wid = Hairetsu.EachLine(i).WallWide

            k = 0
            EvalVal = 0

            ' Scans every other wall j. EvalVal records which kind of one-sided contact was stored
            ' last, so that the first two contacts land in different slot sets.
            For j = 0 To LineSum

                jdg1 = 0 : jdg2 = 0
                If i <> j Then
                    StpXL = Hairetsu.stWalls(j).ItWallL.StPoint.ptX
                    StpYL = Hairetsu.stWalls(j).ItWallL.StPoint.ptY
                    EnpXL = Hairetsu.stWalls(j).ItWallL.EnPoint.ptX
                    EnpYL = Hairetsu.stWalls(j).ItWallL.EnPoint.ptY
                    StpXR = Hairetsu.stWalls(j).ItWallR.StPoint.ptX
                    StpYR = Hairetsu.stWalls(j).ItWallR.StPoint.ptY
                    EnpXR = Hairetsu.stWalls(j).ItWallR.EnPoint.ptX
                    EnpYR = Hairetsu.stWalls(j).ItWallR.EnPoint.ptY
                    WidJ = Hairetsu.EachLine(j).WallWide

                    ' HoulakuType 0: the left edge is tested against both edges of wall j, and
                    ' each crossing JdgLineIntSec2 accepts adds one point.
                    If Hairetsu.HoulakuType = 0 Then
                        If Hairetsu.MyCal.JdgLineIntSec2(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXL, StpYL, EnpXL, EnpYL) = True Then
                            m = 0
                            ' LPnts has four slots, so LineIntSec must yield at most four values;
                            ' only the first two are kept as the crossing point.
                            For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXL, StpYL, EnpXL, EnpYL)
                                LPnts(m) = Val
                                m = m + 1
                            Next
                            LineIntSec(k).ptX = LPnts(0)
                            LineIntSec(k).ptY = LPnts(1)
                            k = k + 1
                            jdg1 = 1
                        End If

                        If Hairetsu.MyCal.JdgLineIntSec2(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXR, StpYR, EnpXR, EnpYR) = True Then
                            m = 0
                            For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXR, StpYR, EnpXR, EnpYR)
                                LPnts(m) = Val
                                m = m + 1
                            Next
                            LineIntSec(k).ptX = LPnts(0)
                            LineIntSec(k).ptY = LPnts(1)
                            k = k + 1
                            jdg2 = 1
                        End If

                        ' A wall j met on only one edge is remembered by its other edge. Crossing
                        ' only j's right edge stores j's left edge, and crossing only j's left
                        ' edge stores j's right edge. The first contact of the first kind goes to
                        ' the Dsd set and of the second kind to the Stp0 set. A repeat of the kind
                        ' EvalVal last recorded goes to the other set, and later contacts
                        ' overwrite earlier ones.
                        If jdg1 = 0 And jdg2 = 1 Then
                            If EvalVal <> 1 Then
                                DsdX0 = StpXL : DsdY0 = StpYL : DsdX = EnpXL : DsdY = EnpYL : EvalVal = 1
                            Else
                                StpX0 = StpXL : StpY0 = StpYL : EnpX0 = EnpXL : EnpY0 = EnpYL
                            End If
                        ElseIf jdg1 = 1 And jdg2 = 0 Then
                            If EvalVal <> 2 Then
                                StpX0 = StpXR : StpY0 = StpYR : EnpX0 = EnpXR : EnpY0 = EnpYR : EvalVal = 2
                            Else
                                DsdX0 = StpXR : DsdY0 = StpYR : DsdX = EnpXR : DsdY = EnpYR
                            End If
                        End If
                    Else
                        ' When wall j is wider, j's left edge is first stretched by (Wid + WidJ) /
                        ' 2 at any end that lies near an end of another wall of j's width. The
                        ' left edge of i is then tested against that stretched segment. Example:
                        ' Wid = 100 and WidJ = 200 give a nearness limit of 220 in X and in Y and
                        ' a stretch of 150. When j is narrower nothing is recorded, so thinner
                        ' walls do not cut i.
                        If Wid < WidJ Then
                            EvalSt = 0
                            For m = 0 To LineSum
                                ' Checks j's right-edge start against all four end points of each
                                ' wall m. And binds tighter than Or, so each point must be near in
                                ' both X and Y, and the qualifying m must differ from j and share
                                ' j's width; m may equal i.
                                If (Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                 And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                            And j <> m _
                            And WidJ = Hairetsu.EachLine(m).WallWide Then
                                    EvalSt = 1
                                End If
                            Next
                            EvalEn = 0
                            For m = 0 To LineSum
                                If (Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                 And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                            And j <> m _
                            And WidJ = Hairetsu.EachLine(m).WallWide Then

                                    EvalEn = 1
                                End If
                            Next
                            ' LineSegExtend is called from end to start here so that the start end
                            ' moves, and the first two values it yields become the stretched start
                            ' point. With no nearby wall the original start is kept.
                            If EvalSt = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(EnpXL, EnpYL, StpXL, StpYL, (Wid + WidJ) / 2)
                                    LPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                LPnts(0) = StpXL
                                LPnts(1) = StpYL
                            End If
                            If EvalEn = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(StpXL, StpYL, EnpXL, EnpYL, (Wid + WidJ) / 2)
                                    RPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                RPnts(0) = EnpXL
                                RPnts(1) = EnpYL
                            End If
                            ' RPnts first holds the stretched end and is then overwritten with the
                            ' crossing point. This works because the LineIntSec arguments are read
                            ' before the loop starts writing.
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, LPnts(0), LPnts(1), RPnts(0), RPnts(1)) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, LPnts(0), LPnts(1), RPnts(0), RPnts(1))
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg1 = 1
                            End If
                        ElseIf Wid = WidJ Then
                            ' Equal widths cut as in HoulakuType 0, with no stretching.
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXL, StpYL, EnpXL, EnpYL) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXL, StpYL, EnpXL, EnpYL)
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg1 = 1
                            End If
                        End If

                        ' Mirror test for j's right edge: nearness is checked at j's left-edge
                        ' ends and the right edge is stretched, giving this wall's second possible
                        ' crossing.
                        If Wid < WidJ Then
                            EvalSt = 0
                            For m = 0 To LineSum
                                If (Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                 And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                            And j <> m _
                            And WidJ = Hairetsu.EachLine(m).WallWide Then
                                    EvalSt = 1
                                End If
                            Next
                            EvalEn = 0
                            For m = 0 To LineSum
                                If (Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                 And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                Or Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                  And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                            And j <> m _
                            And WidJ = Hairetsu.EachLine(m).WallWide Then
                                    EvalEn = 1
                                End If
                            Next
                            If EvalSt = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(EnpXR, EnpYR, StpXR, StpYR, (Wid + WidJ) / 2)
                                    LPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                LPnts(0) = StpXR
                                LPnts(1) = StpYR
                            End If
                            If EvalEn = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(StpXR, StpYR, EnpXR, EnpYR, (Wid + WidJ) / 2)
                                    RPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                RPnts(0) = EnpXR
                                RPnts(1) = EnpYR
                            End If
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, LPnts(0), LPnts(1), RPnts(0), RPnts(1)) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, LPnts(0), LPnts(1), RPnts(0), RPnts(1))
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg2 = 1
                            End If
                        ElseIf Wid = WidJ Then
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXR, StpYR, EnpXR, EnpYR) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXR, StpYR, EnpXR, EnpYR)
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg2 = 1
                            End If
                        End If

                        ' Same one-sided bookkeeping as in HoulakuType 0, using the jdg flags set
                        ' by the width-aware tests.
                        If jdg1 = 0 And jdg2 = 1 Then
                            If EvalVal <> 1 Then
                                DsdX0 = StpXL : DsdY0 = StpYL : DsdX = EnpXL : DsdY = EnpYL : EvalVal = 1
                            Else
                                StpX0 = StpXL : StpY0 = StpYL : EnpX0 = EnpXL : EnpY0 = EnpYL
                            End If
                        ElseIf jdg1 = 1 And jdg2 = 0 Then
                            If EvalVal <> 2 Then
                                StpX0 = StpXR : StpY0 = StpYR : EnpX0 = EnpXR : EnpY0 = EnpYR : EvalVal = 2
                            Else
                                DsdX0 = StpXR : DsdY0 = StpYR : DsdX = EnpXR : DsdY = EnpYR
                            End If
                        End If
                    End If

                End If
            Next

            '配列サイズの再定義
            LineSum = k - 1
            ' k is the number of crossings found, and LineSum now holds k - 1. So -1 means none
            ' and 0 means one crossing, and the branches below choose the piece layout by this
            ' value. With k = 0 the arrays become empty.
            ReDim Preserve LineIntSec(LineSum)
            ReDim LineIntSec2(LineSum)
            ' Crossings are reordered from the edge's start point outward. The piece logic below
            ' assumes index 0 is nearest the start and index LineSum nearest the end.
            LineIntSec2 = RowCangePnt(LineIntSec, WpStpXL, WpStpYL)


            LStFlg = 0 : LEnFlg = 0
            ' No crossing: the whole edge is one piece, and both ends are flagged free for end
            ' caps.
            If LineSum = -1 Then
                ReDim Hairetsu.stWallSegs(i).ItWallLClm.k(0)
                Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = WpStpXL
                Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = WpStpYL
                Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = WpEnpXL
                Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = WpEnpYL
                LStFlg = 1 : LEnFlg = 1
            ElseIf LineSum = 0 Then
                ReDim Hairetsu.stWallSegs(i).ItWallLClm.k(0)
                DstB = Math.Sqrt((WpStpXL - LineIntSec2(0).ptX) ^ 2 + (WpStpYL - LineIntSec2(0).ptY) ^ 2)
                DstC = Math.Sqrt((WpEnpXL - LineIntSec2(0).ptX) ^ 2 + (WpEnpYL - LineIntSec2(0).ptY) ^ 2)
                ' One crossing: the piece runs from the crossing to the farther end, and only that
                ' end is flagged. Example: edge (0,0) to (1000,0) crossed at (900,0) gives DstB
                ' 900 and DstC 100, so the piece goes from (900,0) back to (0,0) and LStFlg is
                ' set.
                If DstB > DstC Then
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = WpStpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = WpStpYL
                    LStFlg = 1
                Else
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = WpEnpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = WpEnpYL
                    LEnFlg = 1
                End If
            ElseIf LineSum = 1 Then
                ' Two crossings: if the gap between them is shorter than both outer parts, they
                ' are taken as the two edges of one crossing wall, and the edge keeps both outer
                ' parts as two pieces with both ends flagged. Otherwise only the part between the
                ' crossings is kept.
                DstA = 0 : DstB = 0 : DstC = 0
                DstA = Math.Sqrt((WpStpXL - LineIntSec2(0).ptX) ^ 2 + (WpStpYL - LineIntSec2(0).ptY) ^ 2)
                DstB = Math.Sqrt((LineIntSec2(1).ptX - LineIntSec2(0).ptX) ^ 2 + (LineIntSec2(1).ptY - LineIntSec2(0).ptY) ^ 2)
                DstC = Math.Sqrt((LineIntSec2(1).ptX - WpEnpXL) ^ 2 + (LineIntSec2(1).ptY - WpEnpYL) ^ 2)
                ' Example: edge (0,0) to (1000,0) with crossings at x = 400 and 500 gives DstA
                ' 400, DstB 100 and DstC 500, so the pieces are 0 to 400 and 500 to 1000.
                ' Crossings at 100 and 900 give DstB 800 and one piece from 100 to 900.
                If DstB < DstA And DstB < DstC Then
                    ReDim Hairetsu.stWallSegs(i).ItWallLClm.k(1)
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = WpStpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = WpStpYL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallLClm.k(1).StPoint.ptX = LineIntSec2(1).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(1).StPoint.ptY = LineIntSec2(1).ptY
                    Hairetsu.stWallSegs(i).ItWallLClm.k(1).EnPoint.ptX = WpEnpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(1).EnPoint.ptY = WpEnpYL
                    LStFlg = 1 : LEnFlg = 1
                Else
                    ReDim Hairetsu.stWallSegs(i).ItWallLClm.k(0)
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = LineIntSec2(1).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = LineIntSec2(1).ptY
                End If
            ElseIf LineSum > 1 Then
                ' Three or more crossings: the start is flagged when the first two crossings are
                ' closer together than the second and third, and the start point is farther from
                ' the second crossing than that gap. The end test mirrors this on the last three
                ' crossings.
                LStFlg = 0 : StFlg = 0
                DstA = 0 : DstB = 0 : DstC = 0
                '左辺
                DstA = Math.Sqrt((LineIntSec2(1).ptX - LineIntSec2(2).ptX) ^ 2 + (LineIntSec2(1).ptY - LineIntSec2(2).ptY) ^ 2)
                DstB = Math.Sqrt((LineIntSec2(0).ptX - LineIntSec2(1).ptX) ^ 2 + (LineIntSec2(0).ptY - LineIntSec2(1).ptY) ^ 2)
                DstC = Math.Sqrt((WpStpXL - LineIntSec2(1).ptX) ^ 2 + (WpStpYL - LineIntSec2(1).ptY) ^ 2)
                If DstB < DstA And DstC > DstB Then
                    StFlg = 1 : LStFlg = 1
                End If
                LEnFlg = 0 : EnFlg = 0
                '右辺
                DstA = 0 : DstB = 0 : DstC = 0

                DstA = Math.Sqrt((LineIntSec2(LineSum - 1).ptX - LineIntSec2(LineSum - 2).ptX) ^ 2 + (LineIntSec2(LineSum - 1).ptY - LineIntSec2(LineSum - 2).ptY) ^ 2)
                DstB = Math.Sqrt((LineIntSec2(LineSum).ptX - LineIntSec2(LineSum - 1).ptX) ^ 2 + (LineIntSec2(LineSum).ptY - LineIntSec2(LineSum - 1).ptY) ^ 2)
                DstC = Math.Sqrt((WpEnpXL - LineIntSec2(LineSum - 1).ptX) ^ 2 + (WpEnpYL - LineIntSec2(LineSum - 1).ptY) ^ 2)
                If DstB < DstA And DstC > DstB Then
                    EnFlg = 1 : LEnFlg = 1
                End If
                ' For n = LineSum + 1 crossings this equals Ceiling(n / 2 - 1), so 4 crossings
                ' give 1 and 5 give 2. The array then gets one extra slot for each flagged end.
                lIndex = Math.Ceiling((LineSum + 3) / 2 - 2)
                ReDim Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex + StFlg + EnFlg)
                lIndex2 = UBound(LineIntSec2)
                If StFlg = 0 And EnFlg = 0 Then '端点が交点ではない

                    ' With neither end flagged and an even count, crossings pair up in order as
                    ' (0,1), (2,3) and so on, and each pair bounds one piece.
                    If (lIndex2 + 1) Mod 2 = 0 Then
                        For j = 0 To lIndex
                            Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptX = LineIntSec2(j * 2).ptX
                            Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptY = LineIntSec2(j * 2).ptY
                            Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptX = LineIntSec2(j * 2 + 1).ptX
                            Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptY = LineIntSec2(j * 2 + 1).ptY
                        Next
                    Else
                        ' With an odd count and no flagged end, the edge is kept as one piece from
                        ' the first crossing to the last.
                        Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                        Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = LineIntSec2(lIndex2).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = LineIntSec2(lIndex2).ptY
                    End If

                ElseIf StFlg = 1 And EnFlg = 0 Then '左辺の交点の後に二番目
                    ' Start flagged: the first piece runs from the edge start to crossing 0, and
                    ' the rest pair crossings (1,2), (3,4) and so on.
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = WpStpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = WpStpYL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = LineIntSec2(0).ptY
                    For j = 1 To lIndex
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptX = LineIntSec2(j * 2 - 1).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptY = LineIntSec2(j * 2 - 1).ptY
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptX = LineIntSec2(j * 2).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptY = LineIntSec2(j * 2).ptY
                    Next

                ElseIf StFlg = 0 And EnFlg = 1 Then '右辺の交点の前に一番終わり
                    ' End flagged: the last slot runs from the final crossing to the edge end, and
                    ' the earlier slots pair crossings (0,1), (2,3) and so on.
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex).StPoint.ptX = LineIntSec2(LineSum).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex).StPoint.ptY = LineIntSec2(LineSum).ptY
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex).EnPoint.ptX = WpEnpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex).EnPoint.ptY = WpEnpYL
                    For j = 0 To lIndex - 1
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptX = LineIntSec2(j * 2).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptY = LineIntSec2(j * 2).ptY
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptX = LineIntSec2(j * 2 + 1).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptY = LineIntSec2(j * 2 + 1).ptY
                    Next

                Else '始点と終点
                    ' Both ends flagged: start to crossing 0, then pairs (1,2), (3,4) and so on,
                    ' then the last crossing to the end. Example: edge (0,0) to (1000,0) crossed
                    ' at x = 100, 200, 800 and 900 flags both ends (gaps of 100 against 600, outer
                    ' distances of 200). lIndex is 1, and the pieces are 0 to 100, 200 to 800 and
                    ' 900 to 1000.
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptX = WpStpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).StPoint.ptY = WpStpYL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(0).EnPoint.ptY = LineIntSec2(0).ptY
                    For j = 1 To lIndex
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptX = LineIntSec2(j * 2 - 1).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).StPoint.ptY = LineIntSec2(j * 2 - 1).ptY
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptX = LineIntSec2(j * 2).ptX
                        Hairetsu.stWallSegs(i).ItWallLClm.k(j).EnPoint.ptY = LineIntSec2(j * 2).ptY
                    Next
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex + 1).StPoint.ptX = LineIntSec2(LineSum).ptX
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex + 1).StPoint.ptY = LineIntSec2(LineSum).ptY
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex + 1).EnPoint.ptX = WpEnpXL
                    Hairetsu.stWallSegs(i).ItWallLClm.k(lIndex + 1).EnPoint.ptY = WpEnpYL

                End If


            End If

            ' The right edge repeats the left-edge steps with its own crossing list, its own
            ' contact record in the R-suffixed values, and the flags RStFlg and REnFlg.
            LineSum = UBound(Hairetsu.EachLine)
            ReDim LineIntSec(LineSum * 2)
            DsdX0R = 0 : DsdY0R = 0 : DsdXR = 0 : DsdYR = 0
            StpX0R = 0 : StpY0R = 0 : EnpX0R = 0 : EnpY0R = 0

            WpStpXR = Hairetsu.stWalls(i).ItWallR.StPoint.ptX
            WpStpYR = Hairetsu.stWalls(i).ItWallR.StPoint.ptY
            WpEnpXR = Hairetsu.stWalls(i).ItWallR.EnPoint.ptX
            WpEnpYR = Hairetsu.stWalls(i).ItWallR.EnPoint.ptY
            Wid = Hairetsu.EachLine(i).WallWide

            k = 0
            EvalVal = 0

            For j = 0 To LineSum

                jdg3 = 0 : jdg4 = 0
                If i <> j Then
                    StpXL = Hairetsu.stWalls(j).ItWallL.StPoint.ptX
                    StpYL = Hairetsu.stWalls(j).ItWallL.StPoint.ptY
                    EnpXL = Hairetsu.stWalls(j).ItWallL.EnPoint.ptX
                    EnpYL = Hairetsu.stWalls(j).ItWallL.EnPoint.ptY
                    StpXR = Hairetsu.stWalls(j).ItWallR.StPoint.ptX
                    StpYR = Hairetsu.stWalls(j).ItWallR.StPoint.ptY
                    EnpXR = Hairetsu.stWalls(j).ItWallR.EnPoint.ptX
                    EnpYR = Hairetsu.stWalls(j).ItWallR.EnPoint.ptY
                    WidJ = Hairetsu.EachLine(j).WallWide
                    ' jdg3 marks a crossing with j's left edge and jdg4 a crossing with j's right
                    ' edge.
                    If Hairetsu.HoulakuType = 0 Then
                        If Hairetsu.MyCal.JdgLineIntSec2(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXL, StpYL, EnpXL, EnpYL) = True Then
                            m = 0
                            For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXL, StpYL, EnpXL, EnpYL)
                                LPnts(m) = Val
                                m = m + 1
                            Next
                            LineIntSec(k).ptX = LPnts(0)
                            LineIntSec(k).ptY = LPnts(1)
                            k = k + 1
                            jdg3 = 1
                        End If

                        If Hairetsu.MyCal.JdgLineIntSec2(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXR, StpYR, EnpXR, EnpYR) = True Then
                            m = 0
                            For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXR, StpYR, EnpXR, EnpYR)
                                LPnts(m) = Val
                                m = m + 1
                            Next
                            LineIntSec(k).ptX = LPnts(0)
                            LineIntSec(k).ptY = LPnts(1)
                            k = k + 1
                            jdg4 = 1
                        End If

                        ' The R-suffixed edges stored here are read by the left edge's end caps
                        ' below, just as the left pass's edges serve the right edge's caps.
                        If jdg3 = 0 And jdg4 = 1 Then
                            If EvalVal <> 1 Then
                                DsdX0R = StpXL : DsdY0R = StpYL : DsdXR = EnpXL : DsdYR = EnpYL : EvalVal = 1
                            Else
                                StpX0R = StpXL : StpY0R = StpYL : EnpX0R = EnpXL : EnpY0R = EnpYL
                            End If
                        ElseIf jdg3 = 1 And jdg4 = 0 Then
                            If EvalVal <> 2 Then
                                StpX0R = StpXR : StpY0R = StpYR : EnpX0R = EnpXR : EnpY0R = EnpYR : EvalVal = 2
                            Else
                                DsdX0R = StpXR : DsdY0R = StpYR : DsdXR = EnpXR : DsdYR = EnpYR
                            End If
                        End If
                    Else
                        ' Same width rules as for the left edge: only walls at least as wide as i
                        ' record crossings, and wider ones are stretched at ends near a same-width
                        ' wall.
                        If Wid < WidJ Then
                            EvalSt = 0
                            For m = 0 To LineSum
                                If (Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(StpXR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                                    And j <> m _
                                    And WidJ = Hairetsu.EachLine(m).WallWide Then
                                    EvalSt = 1
                                End If
                            Next
                            EvalEn = 0
                            For m = 0 To LineSum
                                If (Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(EnpXR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYR - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                                    And j <> m _
                                    And WidJ = Hairetsu.EachLine(m).WallWide Then
                                    EvalEn = 1
                                End If
                            Next
                            If EvalSt = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(EnpXL, EnpYL, StpXL, StpYL, (Wid + WidJ) / 2)
                                    LPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                LPnts(0) = StpXL
                                LPnts(1) = StpYL
                            End If
                            If EvalEn = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(StpXL, StpYL, EnpXL, EnpYL, (Wid + WidJ) / 2)
                                    RPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                RPnts(0) = EnpXL
                                RPnts(1) = EnpYL
                            End If
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, LPnts(0), LPnts(1), RPnts(0), RPnts(1)) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, LPnts(0), LPnts(1), RPnts(0), RPnts(1))
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg3 = 1
                            End If
                        ElseIf Wid = WidJ Then
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXL, StpYL, EnpXL, EnpYL) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXL, StpYL, EnpXL, EnpYL)
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg3 = 1
                            End If
                        End If

                        If Wid < WidJ Then
                            EvalSt = 0
                            For m = 0 To LineSum
                                If (Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(StpXL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(StpYL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                                    And j <> m _
                                    And WidJ = Hairetsu.EachLine(m).WallWide Then
                                    EvalSt = 1
                                End If
                            Next
                            EvalEn = 0
                            For m = 0 To LineSum
                                If (Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallR.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallR.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallR.EnPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallL.StPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallL.StPoint.ptY) < WidJ * 1.1 _
                                    Or Math.Abs(EnpXL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptX) < WidJ * 1.1 _
                                    And Math.Abs(EnpYL - Hairetsu.stWalls(m).ItWallL.EnPoint.ptY) < WidJ * 1.1) _
                                    And j <> m _
                                    And WidJ = Hairetsu.EachLine(m).WallWide Then
                                    EvalEn = 1
                                End If
                            Next
                            If EvalSt = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(EnpXR, EnpYR, StpXR, StpYR, (Wid + WidJ) / 2)
                                    LPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                LPnts(0) = StpXR
                                LPnts(1) = StpYR
                            End If
                            If EvalEn = 1 Then
                                a = 0
                                For Each Val In Hairetsu.MyCal.LineSegExtend(StpXR, StpYR, EnpXR, EnpYR, (Wid + WidJ) / 2)
                                    RPnts(a) = Val
                                    a = a + 1
                                Next
                            Else
                                RPnts(0) = EnpXR
                                RPnts(1) = EnpYR
                            End If
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, LPnts(0), LPnts(1), RPnts(0), RPnts(1)) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, LPnts(0), LPnts(1), RPnts(0), RPnts(1))
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg4 = 1
                            End If
                        ElseIf Wid = WidJ Then
                            If Hairetsu.MyCal.JdgLineIntSec2(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXR, StpYR, EnpXR, EnpYR) = True Then
                                m = 0
                                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXR, StpYR, EnpXR, EnpYR)
                                    RPnts(m) = Val
                                    m = m + 1
                                Next
                                LineIntSec(k).ptX = RPnts(0)
                                LineIntSec(k).ptY = RPnts(1)
                                k = k + 1
                                jdg4 = 1
                            End If
                        End If

                        If jdg3 = 0 And jdg4 = 1 Then
                            If EvalVal <> 1 Then
                                DsdX0R = StpXL : DsdY0R = StpYL : DsdXR = EnpXL : DsdYR = EnpYL : EvalVal = 1
                            Else
                                StpX0R = StpXL : StpY0R = StpYL : EnpX0R = EnpXL : EnpY0R = EnpYL
                            End If
                        ElseIf jdg3 = 1 And jdg4 = 0 Then
                            If EvalVal <> 2 Then
                                StpX0R = StpXR : StpY0R = StpYR : EnpX0R = EnpXR : EnpY0R = EnpYR : EvalVal = 2
                            Else
                                DsdX0R = StpXR : DsdY0R = StpYR : DsdXR = EnpXR : DsdYR = EnpYR
                            End If
                        End If
                    End If
                End If
            Next

            '配列サイズの再定義
            LineSum = k - 1
            ReDim Preserve LineIntSec(LineSum)
            ReDim LineIntSec2(LineSum)
            ' Crossings on the right edge are ordered from the right edge's own start point.
            LineIntSec2 = RowCangePnt(LineIntSec, WpStpXR, WpStpYR)

            RStFlg = 0 : REnFlg = 0
            ' Piece layouts and flags follow the same rules as for the left edge and are written
            ' into ItWallRClm.
            If LineSum = -1 Then
                ReDim Hairetsu.stWallSegs(i).ItWallRClm.k(0)
                Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = WpStpXR
                Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = WpStpYR
                Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = WpEnpXR
                Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = WpEnpYR
                RStFlg = 1
                REnFlg = 1
            ElseIf LineSum = 0 Then
                ReDim Hairetsu.stWallSegs(i).ItWallRClm.k(0)
                DstB = Math.Sqrt((WpStpXR - LineIntSec2(0).ptX) ^ 2 + (WpStpYR - LineIntSec2(0).ptY) ^ 2)
                DstC = Math.Sqrt((WpEnpXR - LineIntSec2(0).ptX) ^ 2 + (WpEnpYR - LineIntSec2(0).ptY) ^ 2)
                If DstB > DstC Then
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = WpStpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = WpStpYR
                    RStFlg = 1
                Else
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = WpEnpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = WpEnpYR
                    REnFlg = 1
                End If
            ElseIf LineSum = 1 Then
                DstA = 0 : DstB = 0 : DstC = 0
                DstA = Math.Sqrt((WpStpXR - LineIntSec2(0).ptX) ^ 2 + (WpStpYR - LineIntSec2(0).ptY) ^ 2)
                DstB = Math.Sqrt((LineIntSec2(1).ptX - LineIntSec2(0).ptX) ^ 2 + (LineIntSec2(1).ptY - LineIntSec2(0).ptY) ^ 2)
                DstC = Math.Sqrt((LineIntSec2(1).ptX - WpEnpXR) ^ 2 + (LineIntSec2(1).ptY - WpEnpYR) ^ 2)
                If DstB < DstA And DstB < DstC Then
                    ReDim Hairetsu.stWallSegs(i).ItWallRClm.k(1)
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = WpStpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = WpStpYR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallRClm.k(1).StPoint.ptX = LineIntSec2(1).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(1).StPoint.ptY = LineIntSec2(1).ptY
                    Hairetsu.stWallSegs(i).ItWallRClm.k(1).EnPoint.ptX = WpEnpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(1).EnPoint.ptY = WpEnpYR
                    RStFlg = 1 : REnFlg = 1
                Else
                    ReDim Hairetsu.stWallSegs(i).ItWallRClm.k(0)
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = LineIntSec2(1).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = LineIntSec2(1).ptY
                End If
            ElseIf LineSum > 1 Then
                ' Same start and end flag tests as for the left edge, applied to the right edge's
                ' sorted crossings.
                StFlg = 0 : RStFlg = 0
                DstA = 0 : DstB = 0 : DstC = 0
                '左辺
                DstA = Math.Sqrt((LineIntSec2(1).ptX - LineIntSec2(2).ptX) ^ 2 + (LineIntSec2(1).ptY - LineIntSec2(2).ptY) ^ 2)
                DstB = Math.Sqrt((LineIntSec2(0).ptX - LineIntSec2(1).ptX) ^ 2 + (LineIntSec2(0).ptY - LineIntSec2(1).ptY) ^ 2)
                DstC = Math.Sqrt((WpStpXR - LineIntSec2(1).ptX) ^ 2 + (WpStpYR - LineIntSec2(1).ptY) ^ 2)
                If DstB < DstA And DstC > DstB Then
                    StFlg = 1 : RStFlg = 1
                End If
                EnFlg = 0 : REnFlg = 0
                '右辺
                DstA = 0 : DstB = 0 : DstC = 0
                DstA = Math.Sqrt((LineIntSec2(LineSum - 1).ptX - LineIntSec2(LineSum - 2).ptX) ^ 2 + (LineIntSec2(LineSum - 1).ptY - LineIntSec2(LineSum - 2).ptY) ^ 2)
                DstB = Math.Sqrt((LineIntSec2(LineSum).ptX - LineIntSec2(LineSum - 1).ptX) ^ 2 + (LineIntSec2(LineSum).ptY - LineIntSec2(LineSum - 1).ptY) ^ 2)
                DstC = Math.Sqrt((WpEnpXR - LineIntSec2(LineSum - 1).ptX) ^ 2 + (WpEnpYR - LineIntSec2(LineSum - 1).ptY) ^ 2)
                If DstB < DstA And DstC > DstB Then
                    EnFlg = 1 : REnFlg = 1
                End If
                lIndex = Math.Ceiling((LineSum + 3) / 2 - 2)
                ReDim Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex + StFlg + EnFlg)

                lIndex2 = UBound(LineIntSec2)
                If StFlg = 0 And EnFlg = 0 Then
                    If (lIndex2 + 1) Mod 2 = 0 Then
                        For j = 0 To lIndex
                            Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptX = LineIntSec2(j * 2).ptX
                            Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptY = LineIntSec2(j * 2).ptY
                            Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptX = LineIntSec2(j * 2 + 1).ptX
                            Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptY = LineIntSec2(j * 2 + 1).ptY
                        Next
                    Else
                        Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = LineIntSec2(0).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = LineIntSec2(0).ptY
                        Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = LineIntSec2(lIndex2).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = LineIntSec2(lIndex2).ptY
                    End If

                ElseIf StFlg = 1 And EnFlg = 0 Then
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = WpStpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = WpStpYR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = LineIntSec2(0).ptY
                    For j = 1 To lIndex
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptX = LineIntSec2(j * 2 - 1).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptY = LineIntSec2(j * 2 - 1).ptY
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptX = LineIntSec2(j * 2).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptY = LineIntSec2(j * 2).ptY
                    Next
                ElseIf StFlg = 0 And EnFlg = 1 Then
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex).StPoint.ptX = LineIntSec2(LineSum).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex).StPoint.ptY = LineIntSec2(LineSum).ptY
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex).EnPoint.ptX = WpEnpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex).EnPoint.ptY = WpEnpYR
                    For j = 0 To lIndex - 1
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptX = LineIntSec2(j * 2).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptY = LineIntSec2(j * 2).ptY
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptX = LineIntSec2(j * 2 + 1).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptY = LineIntSec2(j * 2 + 1).ptY
                    Next
                Else

                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptX = WpStpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).StPoint.ptY = WpStpYR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptX = LineIntSec2(0).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(0).EnPoint.ptY = LineIntSec2(0).ptY
                    For j = 1 To lIndex
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptX = LineIntSec2(j * 2 - 1).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).StPoint.ptY = LineIntSec2(j * 2 - 1).ptY
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptX = LineIntSec2(j * 2).ptX
                        Hairetsu.stWallSegs(i).ItWallRClm.k(j).EnPoint.ptY = LineIntSec2(j * 2).ptY
                    Next
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex + 1).StPoint.ptX = LineIntSec2(LineSum).ptX
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex + 1).StPoint.ptY = LineIntSec2(LineSum).ptY
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex + 1).EnPoint.ptX = WpEnpXR
                    Hairetsu.stWallSegs(i).ItWallRClm.k(lIndex + 1).EnPoint.ptY = WpEnpYR

                End If
            End If


            ' End-cap lines are drawn only when shorter than three wall widths. Example: Wid = 100
            ' allows caps shorter than 300.
            JoinParts = Wid * 3

            ' Each edge gets two cap slots: 0 for its start and 1 for its end. A slot whose test
            ' below fails keeps whatever ReDim left in it.
            ReDim Hairetsu.stAddEdgLines(i).ItWallLClm.k(1)
            ReDim Hairetsu.stAddEdgLines(i).ItWallRClm.k(1)

            ' For a free left start, the left edge is intersected with the two edges remembered in
            ' the right pass, Stp0 set first and Dsd set second. Dist1 and Dist2 are the distances
            ' of those points from the left edge's start point.
            If LStFlg = 1 Then
                StpXR = StpX0R
                StpYR = StpY0R
                EnpXR = EnpX0R
                EnpYR = EnpY0R
                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXR, StpYR, EnpXR, EnpYR) '通常の線分
                    LPnts(a) = Val
                    a = a + 1
                Next
                Dist1 = Math.Sqrt((WpStpXL - LPnts(0)) ^ 2 + (WpStpYL - LPnts(1)) ^ 2)

                StpXL = DsdX0R
                StpYL = DsdY0R
                EnpXL = DsdXR
                EnpYL = DsdYR

                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXL, StpYL, EnpXL, EnpYL) '通常の線分
                    RPnts(a) = Val
                    a = a + 1
                Next
                Dist2 = Math.Sqrt((WpStpXL - RPnts(0)) ^ 2 + (WpStpYL - RPnts(1)) ^ 2)

                ' The first candidate wins when it is nonzero, under JoinParts, and either nearer
                ' than the second or the second is exactly 0. Otherwise the second is used if it
                ' is nonzero and under JoinParts. Example with JoinParts 300: Dist1 150 and Dist2
                ' 0 take the first; Dist1 350 and Dist2 120 take the second; both 0 write nothing.
                If (Dist1 < Dist2 Or Dist2 = 0) And Dist1 < JoinParts And Dist1 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).EnPoint.ptX = LPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).EnPoint.ptY = LPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).StPoint.ptX = WpStpXL
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).StPoint.ptY = WpStpYL
                ElseIf Dist2 < JoinParts And Dist2 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).EnPoint.ptX = RPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).EnPoint.ptY = RPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).StPoint.ptX = WpStpXL
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(0).StPoint.ptY = WpStpYL
                End If
            End If

            ' For a free left end, the same two edges are measured from the left edge's end point.
            ' The cap in slot 1 runs from the chosen point to that end, the reverse direction of
            ' slot 0.
            If LEnFlg = 1 Then
                StpXR = StpX0R
                StpYR = StpY0R
                EnpXR = EnpX0R
                EnpYR = EnpY0R
                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXR, StpYR, EnpXR, EnpYR) '通常の線分
                    LPnts(a) = Val
                    a = a + 1
                Next
                Dist1 = Math.Sqrt((WpEnpXL - LPnts(0)) ^ 2 + (WpEnpYL - LPnts(1)) ^ 2)

                StpXL = DsdX0R
                StpYL = DsdY0R
                EnpXL = DsdXR
                EnpYL = DsdYR

                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXL, WpStpYL, WpEnpXL, WpEnpYL, StpXL, StpYL, EnpXL, EnpYL) '通常の線分
                    RPnts(a) = Val
                    a = a + 1
                Next
                Dist2 = Math.Sqrt((WpEnpXL - RPnts(0)) ^ 2 + (WpEnpYL - RPnts(1)) ^ 2)

                If (Dist1 < Dist2 Or Dist2 = 0) And Dist1 < JoinParts And Dist1 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).StPoint.ptX = LPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).StPoint.ptY = LPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).EnPoint.ptX = WpEnpXL
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).EnPoint.ptY = WpEnpYL
                ElseIf Dist2 < JoinParts And Dist2 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).StPoint.ptX = RPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).StPoint.ptY = RPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).EnPoint.ptX = WpEnpXL
                    Hairetsu.stAddEdgLines(i).ItWallLClm.k(1).EnPoint.ptY = WpEnpYL
                End If
            End If

            ' The right edge's caps use the edges remembered in the left pass. The Dsd set is
            ' tried first at the start and the Stp0 set first at the end.
            If RStFlg = 1 Then
                StpXL = DsdX0
                StpYL = DsdY0
                EnpXL = DsdX
                EnpYL = DsdY
                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXL, StpYL, EnpXL, EnpYL) '通常の線分
                    LPnts(a) = Val
                    a = a + 1
                Next
                Dist1 = Math.Sqrt((WpStpXR - LPnts(0)) ^ 2 + (WpStpYR - LPnts(1)) ^ 2)

                StpXR = StpX0
                StpYR = StpY0
                EnpXR = EnpX0
                EnpYR = EnpY0

                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXR, StpYR, EnpXR, EnpYR) '通常の線分
                    RPnts(a) = Val
                    a = a + 1
                Next
                Dist2 = Math.Sqrt((WpStpXR - RPnts(0)) ^ 2 + (WpStpYR - RPnts(1)) ^ 2)

                If (Dist1 < Dist2 Or Dist2 = 0) And Dist1 < JoinParts And Dist1 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).EnPoint.ptX = LPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).EnPoint.ptY = LPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).StPoint.ptX = WpStpXR
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).StPoint.ptY = WpStpYR
                ElseIf Dist2 < JoinParts And Dist2 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).EnPoint.ptX = RPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).EnPoint.ptY = RPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).StPoint.ptX = WpStpXR
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(0).StPoint.ptY = WpStpYR
                End If
            End If

            ' For a free right end, the cap in slot 1 runs from the chosen crossing to the right
            ' edge's end point.
            If REnFlg = 1 Then
                StpXR = StpX0
                StpYR = StpY0
                EnpXR = EnpX0
                EnpYR = EnpY0
                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXR, StpYR, EnpXR, EnpYR) '通常の線分
                    LPnts(a) = Val
                    a = a + 1
                Next
                Dist1 = Math.Sqrt((WpEnpXR - LPnts(0)) ^ 2 + (WpEnpYR - LPnts(1)) ^ 2)

                StpXL = DsdX0
                StpYL = DsdY0
                EnpXL = DsdX
                EnpYL = DsdY

                a = 0
                For Each Val In Hairetsu.MyCal.LineIntSec(WpStpXR, WpStpYR, WpEnpXR, WpEnpYR, StpXL, StpYL, EnpXL, EnpYL) '通常の線分
                    RPnts(a) = Val
                    a = a + 1
                Next
                Dist2 = Math.Sqrt((WpEnpXR - RPnts(0)) ^ 2 + (WpEnpYR - RPnts(1)) ^ 2)

                If (Dist1 < Dist2 Or Dist2 = 0) And Dist1 < JoinParts And Dist1 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).StPoint.ptX = LPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).StPoint.ptY = LPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).EnPoint.ptX = WpEnpXR
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).EnPoint.ptY = WpEnpYR
                ElseIf Dist2 < JoinParts And Dist2 <> 0 Then
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).StPoint.ptX = RPnts(0)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).StPoint.ptY = RPnts(1)
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).EnPoint.ptX = WpEnpXR
                    Hairetsu.stAddEdgLines(i).ItWallRClm.k(1).EnPoint.ptY = WpEnpYR
                End If
            End If

            '--------------------------------------------------------
            ReDim Hairetsu.stAddTrmLines(i).ItWallClm.k(1)

            ' A closing line across the start is added only when both edges start free and their
            ' start points lie within 1 of Wid apart. Example: Wid 120 with starts 120.4 apart
            ' passes, while 125 apart does not.
            If LStFlg = 1 And RStFlg = 1 Then
                If Math.Abs(Math.Sqrt((WpStpXL - WpStpXR) ^ 2 + (WpStpYL - WpStpYR) ^ 2) - Wid) < 1 Then
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(0).EnPoint.ptX = WpStpXL
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(0).EnPoint.ptY = WpStpYL
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(0).StPoint.ptX = WpStpXR
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(0).StPoint.ptY = WpStpYR
                End If
            End If
            ' The end closing line uses the same test on the end points, goes to slot 1 and is
            ' drawn from the right edge to the left.
            If LEnFlg = 1 And REnFlg = 1 Then
                If Math.Abs(Math.Sqrt((WpEnpXL - WpEnpXR) ^ 2 + (WpEnpYL - WpEnpYR) ^ 2) - Wid) < 1 Then
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(1).EnPoint.ptX = WpEnpXL
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(1).EnPoint.ptY = WpEnpYL
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(1).StPoint.ptX = WpEnpXR
                    Hairetsu.stAddTrmLines(i).ItWallClm.k(1).StPoint.ptY = WpEnpYR
                End If
            End If
        Next


    End Sub

End Class

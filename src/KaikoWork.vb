''' <summary>
''' Places door and window fittings on a wall plan and cuts them into the wall outlines. GaisyuMake
''' calls MadoMake once per wall line to put at most one window on each qualifying edge of the outer
''' polyline into stMado, tracked by MadoCnt and MadoList. KaikoMake turns each opening mark in
''' stKaiko into a fitting in stTategu, using KaikoModify to snap the opening onto an axis segment.
''' It then splits every left and right outline in stWallSegs at the jambs of all fittings and
''' windows. Windows are cut only if stMado was filled before KaikoMake runs.
''' </summary>
Public Class KaikoWork

    ''' <summary>
    ''' Used only for RowCangePnt, whose result KaikoMake treats as crossing points ordered along an
    ''' outline piece from that piece's start point.
    ''' </summary>
    Public NewWLineWork As New WLineWork
    ''' <summary>
    ''' Scratch buffer for one outline piece: jamb crossings stored in pairs, left jamb then right
    ''' jamb of the same fitting or window, re-sized before each piece is filled.
    ''' </summary>
    Private LineIntSec() As Point '交点の格納
    ''' <summary>
    ''' Ordered copy of LineIntSec for the same piece, read by index when the piece is split.
    ''' </summary>
    Private LineIntSec2() As Point '交点の格納
    ''' <summary>
    ''' Next free slot in stMado; MadoMake advances it on each window and GaisyuMake trims the array
    ''' with it, so it ends as the window count.
    ''' </summary>
    Private MadoCnt As Integer = 0
    ''' <summary>
    ''' Keys of outer polyline edges that already hold a window: 0 for the closing edge from last
    ''' vertex to first, otherwise the index of the edge's end vertex. It keeps repeated MadoMake
    ''' calls from putting two windows on one edge.
    ''' </summary>
    Private MadoList As New List(Of Integer)

#Region "開口修正"
    ''' <summary>
    ''' Snaps opening point (X0,Y0) onto a candidate axis segment (X3,Y3)-(X4,Y4), tested against
    ''' the mark (X1,Y1)-(X2,Y2). When the mark crosses the segment, the point is returned. With
    ''' KaikModMFlag it is moved to the segment midpoint if it lies within an eighth of the segment
    ''' length of it. Otherwise, with KaikModEFlag, it is moved in from an end lying within a sixth
    ''' of the length. In any other case it is returned unchanged. A miss returns (0,0), and
    ''' KaikoMake reads (0,0) as a miss, so a real result at the origin counts as one too.
    ''' </summary>
    Public Function KaikoModify(ByVal X0 As Double, ByVal Y0 As Double, ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                                ByVal X3 As Double, ByVal Y3 As Double, ByVal X4 As Double, ByVal Y4 As Double, ByVal KaikFrmEndDst As Double, ByVal KaikoWidth As Double) As Point
        Dim KaikModXY As Point '開口修正点
        Dim KmExFlg As Integer = False
        Dim CntX, CntY As Double '断面の中心
        Dim CntDst As Double '断面直線の長さ
        Dim DstmtHsb As Double '開口端と断面直線の寸法
        Dim PtX(3), PtY(3) As Double
        Dim ArrayCount As Integer
        Dim EndMgn As Integer = 6
        Dim CntMgn As Integer = 8
        Dim pts(3) As Double

        ' Segment length sets both snap radii: for a 3000 segment the midpoint radius is 3000/8 =
        ' 375 and each end radius is 3000/6 = 500.
        CntDst = Math.Sqrt((X3 - X4) ^ 2 + (Y3 - Y4) ^ 2)
        ' Distance from a segment end to the opening centre that leaves the opening's near edge
        ' KaikFrmEndDst in from the end: with KaikFrmEndDst 100 and width 800 the centre goes 100
        ' + 400 = 500 in.
        DstmtHsb = KaikFrmEndDst + KaikoWidth / 2

        ' Nothing is snapped unless the mark crosses this segment, so KaikoMake can call this for
        ' every segment and keep the first non-zero answer.
        If MyCal.JdgLineIntSec(X1, Y1, X2, Y2, X3, Y3, X4, Y4) Then
            If KaikModMFlag Then
                CntX = (X3 + X4) / 2
                CntY = (Y3 + Y4) / 2
                If Math.Sqrt((CntX - X0) ^ 2 + (CntY - Y0) ^ 2) < CntDst / CntMgn Then '中心付近にある場合に動作
                    X0 = CntX
                    Y0 = CntY
                    ' Marks the midpoint snap so the end checks below are skipped; a point taken
                    ' to the middle is never also pulled toward an end.
                    KmExFlg = 1
                End If
            End If
            If KmExFlg = False AndAlso KaikModEFlag Then
                If Math.Sqrt((X3 - X0) ^ 2 + (Y3 - Y0) ^ 2) < CntDst / EndMgn Then '端部付近にある場合に動作
                    ArrayCount = False
                    ' AdjustLineSegEdg yields coordinates one at a time. Only the first two are
                    ' used: the point DstmtHsb along the segment from (X3,Y3) toward (X4,Y4), as
                    ' this helper is used throughout the class.
                    For Each Pnt In MyCal.AdjustLineSegEdg(X3, Y3, X4, Y4, DstmtHsb)
                        pts(ArrayCount) = Pnt
                        ArrayCount += 1
                    Next
                    X0 = pts(0)
                    Y0 = pts(1)
                End If
                ' Runs after the first end check and tests the already moved X0. On a short
                ' segment, a point moved in from the first end can still land near the second end
                ' and be moved again, so the second snap wins.
                If Math.Sqrt((X4 - X0) ^ 2 + (Y4 - Y0) ^ 2) < CntDst / EndMgn Then '端部付近にある場合に動作
                    ArrayCount = False
                    For Each Pnt In MyCal.AdjustLineSegEdg(X4, Y4, X3, Y3, DstmtHsb)
                        pts(ArrayCount) = Pnt
                        ArrayCount += 1
                    Next
                    X0 = pts(0)
                    Y0 = pts(1)
                End If
            End If
            KaikModXY.ptX = X0
            KaikModXY.ptY = Y0

        Else
            ' (0,0) tells the caller that the mark does not cross this segment.
            KaikModXY.ptX = 0
            KaikModXY.ptY = 0
        End If
        Return KaikModXY
    End Function
#End Region

#Region "開き作成"
    ''' <summary>
    ''' Builds stTategu from stKaiko, then cuts every fitting and window into the wall outlines. For
    ''' each opening it merges near parallel twin marks and snaps to an axis segment. It then
    ''' measures the clear wall either side, shrinks or slides the opening, and places jambs and a
    ''' threshold; with KaikKisekiFlag it also places door leaves. It reads shared flags and sizes
    ''' (KaikoFlag, KaikoWidth, KaikFrmEndDst, CntrLng) and rewrites stTategu and the
    ''' ItWallLClm/ItWallRClm outlines of stWallSegs.
    ''' </summary>
    Public Sub KaikoMake()
        Dim i, j, k, l, m, n, LineSegCnt1, LineSegCnt, LineIntSecCnt0, r, LnCnt, LineSegCnt0, DelCnt, KmCnt As Integer
        Dim X20, Y20, X30, Y30, X21, Y21, X31, Y31 As Double
        Dim KisX20, KisY20, KisX30, KisY30, KisX21, KisY21, KisX31, KisY31 As Double
        Dim CntX2, CntY2, CntX3, CntY3 As Double
        Dim DstA, DstB, CntL1, CntR1 As Double
        Dim LR As Integer
        Dim Dst0, Dst1 As Double
        Dim JdgFlg, IntSecFlgL, IntSecFlgR, KmFlg As Integer
        Dim NewX1, NewY1, NewX2, NewY2, WallWid, KaikoWid, ExPntDst As Double
        Dim Pts(3), CntPts(3), ChkPts(1) As Double
        Dim Ln() As Line
        Dim rds1, rds2 As Double
        Dim PntNmlSeg2 As Point
        Dim LineList As New List(Of Integer)
        Dim Ln1, Ln2, StopCntL0, StopCntR0 As Line
        Dim DstL As Double = 0
        Dim DstR As Double = 0
        Dim CntL As Double = 0
        Dim CntR As Double = 0
        Dim KaikoSun, KaikoSub As Integer
        Dim LineIntSecCnt As Integer

        ' With no opening marks at all, neither stTategu nor the outlines are touched.
        If stKaiko IsNot Nothing Then
            LineSegCnt = UBound(stKaiko)
            ' Fixed room for 1001 fittings; DelCnt is the next free slot, and the array is cut
            ' back to DelCnt entries once every mark is processed.
            ReDim stTategu(1000)
            DelCnt = 0
            KmCnt = 0 '修正カウント
            If KaikoFlag Then
                ' stKaiko and stAxis are walked with the same index, so entry i of each must
                ' describe the same wall run; WallWid comes from stAxis(i).
                For i = 0 To LineSegCnt
                    WallWid = stAxis(i).WallWide
                    If stKaiko(i).Center IsNot Nothing Then
                        LineIntSecCnt0 = UBound(stKaiko(i).Center)
                        ' LineList holds indices of marks in this run already merged into an
                        ' earlier one; it is cleared per run, so merging never spans two runs.
                        LineList.Clear()
                        For j = 0 To LineIntSecCnt0 ''開口幅調整
                            ' Every opening starts at the global KaikoWidth; merging, snapping or
                            ' the clearance adjustment may change it for this opening only.
                            KaikoWid = KaikoWidth
                            X20 = stKaiko(i).Axis(j).ptX
                            Y20 = stKaiko(i).Axis(j).ptY
                            X21 = stKaiko(i).Center(j).StPoint.ptX
                            Y21 = stKaiko(i).Center(j).StPoint.ptY
                            X31 = stKaiko(i).Center(j).EnPoint.ptX
                            Y31 = stKaiko(i).Center(j).EnPoint.ptY
                            ' A mark already merged into an earlier one gets width 0, which skips
                            ' it below and writes no fitting for it.
                            If LineList.Contains(j) Then
                                KaikoWid = 0
                            Else
                                For k = 0 To LineIntSecCnt0
                                    X30 = stKaiko(i).Axis(k).ptX
                                    Y30 = stKaiko(i).Axis(k).ptY
                                    KisX20 = stKaiko(i).Center(k).StPoint.ptX
                                    KisY20 = stKaiko(i).Center(k).StPoint.ptY
                                    KisX30 = stKaiko(i).Center(k).EnPoint.ptX
                                    KisY30 = stKaiko(i).Center(k).EnPoint.ptY
                                    ' Looks for a second mark k, parallel to this one, whose axis
                                    ' point is no farther away than the opening width.
                                    If j <> k AndAlso MyCal.JdgParallel(X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30) Then '平行の場合
                                        DstA = Math.Sqrt((X20 - X30) ^ 2 + (Y20 - Y30) ^ 2)
                                        DstB = MyCal.LineSegDst(KisX20, KisY20, X21, Y21, X31, Y31)
                                        ' DstA is the gap between the two axis points and DstB the
                                        ' distance from k's mark to this mark. When they agree
                                        ' within 1, the offset between the marks runs square to
                                        ' them, so the two sit side by side along the wall.
                                        If DstA <= KaikoWid And Math.Abs(DstB - DstA) < 1 Then
                                            JdgFlg = 0
                                            r = UBound(stAxis)
                                            ' The pair is merged only if the straight line between
                                            ' the two axis points crosses no non-parallel wall
                                            ' piece of any stAxis run, so marks on opposite sides
                                            ' of a cross wall stay separate.
                                            For m = 0 To r
                                                For l = 0 To UBound(stAxis(m).ItWall)
                                                    KisX21 = stAxis(m).ItWall(l).StPoint.ptX
                                                    KisY21 = stAxis(m).ItWall(l).StPoint.ptY
                                                    KisX31 = stAxis(m).ItWall(l).EnPoint.ptX
                                                    KisY31 = stAxis(m).ItWall(l).EnPoint.ptY
                                                    If Not MyCal.JdgParallel(X20, Y20, X30, Y30, KisX21, KisY21, KisX31, KisY31) AndAlso MyCal.JdgLineIntSec2(X20, Y20, X30, Y30, KisX21, KisY21, KisX31, KisY31) Then
                                                        JdgFlg = 1
                                                    End If
                                                Next
                                            Next
                                            If JdgFlg = 0 Then
                                                ' Moves the opening to the midpoint of the two axis
                                                ' points. X30 - X20 is now half the original offset,
                                                ' so the mark shifts by that half and also lands
                                                ' midway.
                                                X20 = (X20 + X30) / 2
                                                Y20 = (Y20 + Y30) / 2
                                                X21 += X30 - X20
                                                Y21 += Y30 - Y20
                                                X31 += X30 - X20
                                                Y31 += Y30 - Y20
                                                LineList.Add(k)
                                                ' Merged width is twice the gap, converted to a
                                                ' whole number. Two marks 400 apart with KaikoWidth
                                                ' 800 merge into one 800 wide opening; 300 apart
                                                ' gives 600. k goes into LineList so its own turn is
                                                ' skipped.
                                                KaikoWid = CInt(DstA * 2)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            If KaikoWid > 0 Then
                                JdgFlg = 0
                                ' Axis snapping runs only if width adjustment or either snap flag
                                ' is on; otherwise the section is built straight from the given
                                ' mark.
                                If KaikWAdjstFlg Or KaikModMFlag Or KaikModEFlag Then
                                    ' Axis segment families are tried X, Y, W, then N. The first
                                    ' segment the mark crosses wins, and later families are not
                                    ' searched after a hit.
                                    r = UBound(XAxisSeg)
                                    For k = 0 To r
                                        KisX20 = XAxisSeg(k).StPoint.ptX
                                        KisY20 = XAxisSeg(k).StPoint.ptY
                                        KisX30 = XAxisSeg(k).EnPoint.ptX
                                        KisY30 = XAxisSeg(k).EnPoint.ptY
                                        ' Both calls take identical inputs and return the same
                                        ' point; one supplies X and the other Y.
                                        ChkPts(0) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptX
                                        ChkPts(1) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptY
                                        ' After a hit, KisX20..KisY30 keep that segment's ends and
                                        ' serve as the axis segment for the clearance, adjustment
                                        ' and rebuild steps. Without a hit they hold the last
                                        ' segment tried, but those steps run only when JdgFlg is
                                        ' 1.
                                        If Not (ChkPts(0) = 0 And ChkPts(1) = 0) Then
                                            JdgFlg = 1
                                            Exit For
                                        End If
                                    Next
                                    If JdgFlg = 0 Then
                                        r = UBound(YAxisSeg)
                                        For k = 0 To r
                                            KisX20 = YAxisSeg(k).StPoint.ptX
                                            KisY20 = YAxisSeg(k).StPoint.ptY
                                            KisX30 = YAxisSeg(k).EnPoint.ptX
                                            KisY30 = YAxisSeg(k).EnPoint.ptY
                                            ChkPts(0) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptX
                                            ChkPts(1) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptY
                                            If Not (ChkPts(0) = 0 And ChkPts(1) = 0) Then
                                                JdgFlg = 1
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If JdgFlg = 0 Then
                                        r = UBound(WAxisSeg)
                                        For k = 0 To r
                                            KisX20 = WAxisSeg(k).StPoint.ptX
                                            KisY20 = WAxisSeg(k).StPoint.ptY
                                            KisX30 = WAxisSeg(k).EnPoint.ptX
                                            KisY30 = WAxisSeg(k).EnPoint.ptY
                                            ChkPts(0) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptX
                                            ChkPts(1) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptY
                                            If Not (ChkPts(0) = 0 And ChkPts(1) = 0) Then
                                                JdgFlg = 1
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If JdgFlg = 0 Then
                                        r = UBound(NAxisSeg)
                                        For k = 0 To r
                                            KisX20 = NAxisSeg(k).StPoint.ptX
                                            KisY20 = NAxisSeg(k).StPoint.ptY
                                            KisX30 = NAxisSeg(k).EnPoint.ptX
                                            KisY30 = NAxisSeg(k).EnPoint.ptY
                                            ChkPts(0) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptX
                                            ChkPts(1) = KaikoModify(X20, Y20, X21, Y21, X31, Y31, KisX20, KisY20, KisX30, KisY30, KaikFrmEndDst, KaikoWid).ptY
                                            If Not (ChkPts(0) = 0 And ChkPts(1) = 0) Then
                                                JdgFlg = 1
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' The mark is rebuilt square to the axis segment with total
                                    ' length CntrLng. The section NewX1..NewY2 spans WallWid/2
                                    ' either side of the opening point along the mark, so a
                                    ' WallWid of 150 puts each end 75 from the axis. A mark that
                                    ' crosses no segment, as one through a junction, stays as given.
                                    If JdgFlg = 1 Then
                                        X20 = ChkPts(0)
                                        Y20 = ChkPts(1)
                                        X21 = X20 + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtX * CntrLng / 2
                                        Y21 = Y20 + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtY * CntrLng / 2
                                        X31 = X20 + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtX * CntrLng / 2
                                        Y31 = Y20 + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtY * CntrLng / 2
                                    End If
                                    NewX1 = X20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X21, Y21)).amtX * WallWid / 2
                                    NewY1 = Y20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X21, Y21)).amtY * WallWid / 2
                                    NewX2 = X20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X31, Y31)).amtX * WallWid / 2
                                    NewY2 = Y20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X31, Y31)).amtY * WallWid / 2

                                    ' Clearance is measured on the left and right outlines as they
                                    ' stand before cutting. The cut at the end of this method runs
                                    ' only after every fitting has been placed, and only on the
                                    ' axis segment found above.
                                    If JdgFlg = 1 AndAlso (KaikWAdjstFlg Or KaikKisekiFlag) Then
                                        '開口幅の調整
                                        r = UBound(stWallSegs)
                                        ' Finds the first left outline piece, over all runs, that
                                        ' the section crosses; that single piece alone measures
                                        ' the clear wall on the left.
                                        For k = 0 To r
                                            IntSecFlgL = 0
                                            For l = 0 To UBound(stWallSegs(k).ItWallLClm.k)
                                                KisX21 = stWallSegs(k).ItWallLClm.k(l).StPoint.ptX
                                                KisY21 = stWallSegs(k).ItWallLClm.k(l).StPoint.ptY
                                                KisX31 = stWallSegs(k).ItWallLClm.k(l).EnPoint.ptX
                                                KisY31 = stWallSegs(k).ItWallLClm.k(l).EnPoint.ptY
                                                If MyCal.JdgLineIntSec2(NewX1, NewY1, NewX2, NewY2, KisX21, KisY21, KisX31, KisY31) Then
                                                    n = 0
                                                    ' Pts(0..1) become the crossing of the section with
                                                    ' this piece.
                                                    For Each Pnt In MyCal.LineIntSec(NewX1, NewY1, NewX2, NewY2, KisX21, KisY21, KisX31, KisY31)
                                                        Pts(n) = Pnt
                                                        n += 1
                                                    Next
                                                    ' Clips the piece to the axis segment. The foot of
                                                    ' the segment start on the piece line replaces the
                                                    ' piece end farther from the segment end, when that
                                                    ' foot lies on the piece. The next step does the
                                                    ' same with the segment end's foot, so the piece
                                                    ' ends no longer than the stretch the axis segment
                                                    ' covers.
                                                    PntNmlSeg2.ptX = MyCal.NormalPntToSegLineC(KisX20, KisY20, KisX21, KisY21, KisX31, KisY31).ptX
                                                    PntNmlSeg2.ptY = MyCal.NormalPntToSegLineC(KisX20, KisY20, KisX21, KisY21, KisX31, KisY31).ptY
                                                    If MyCal.JdgLineSegPointL(PntNmlSeg2.ptX, PntNmlSeg2.ptY, KisX21, KisY21, KisX31, KisY31) Then
                                                        If (Math.Sqrt((KisX30 - KisX21) ^ 2 + (KisY30 - KisY21) ^ 2) < Math.Sqrt((KisX30 - KisX31) ^ 2 + (KisY30 - KisY31) ^ 2)) Then
                                                            KisX31 = PntNmlSeg2.ptX
                                                            KisY31 = PntNmlSeg2.ptY
                                                        Else
                                                            KisX21 = PntNmlSeg2.ptX
                                                            KisY21 = PntNmlSeg2.ptY
                                                        End If

                                                    End If
                                                    PntNmlSeg2.ptX = MyCal.NormalPntToSegLineC(KisX30, KisY30, KisX21, KisY21, KisX31, KisY31).ptX
                                                    PntNmlSeg2.ptY = MyCal.NormalPntToSegLineC(KisX30, KisY30, KisX21, KisY21, KisX31, KisY31).ptY
                                                    If MyCal.JdgLineSegPointL(PntNmlSeg2.ptX, PntNmlSeg2.ptY, KisX21, KisY21, KisX31, KisY31) Then
                                                        If (Math.Sqrt((KisX20 - KisX21) ^ 2 + (KisY20 - KisY21) ^ 2) < Math.Sqrt((KisX20 - KisX31) ^ 2 + (KisY20 - KisY31) ^ 2)) Then
                                                            KisX31 = PntNmlSeg2.ptX
                                                            KisY31 = PntNmlSeg2.ptY
                                                        Else
                                                            KisX21 = PntNmlSeg2.ptX
                                                            KisY21 = PntNmlSeg2.ptY
                                                        End If
                                                    End If

                                                    ' CntL0 and CntL1 tell which clipped end is nearer
                                                    ' the axis start. DstL becomes the clear wall from
                                                    ' the crossing toward the axis start and CntL the
                                                    ' clear wall toward the axis end; Ln1 and StopCntL0
                                                    ' hold the same two stretches as lines.
                                                    Dim CntL0 As Double = Math.Sqrt((KisX20 - KisX21) ^ 2 + (KisY20 - KisY21) ^ 2)
                                                    CntL1 = Math.Sqrt((KisX20 - KisX31) ^ 2 + (KisY20 - KisY31) ^ 2)
                                                    If CntL0 < CntL1 Then
                                                        Ln1.StPoint.ptX = Pts(0)
                                                        Ln1.StPoint.ptY = Pts(1)
                                                        Ln1.EnPoint.ptX = KisX21
                                                        Ln1.EnPoint.ptY = KisY21
                                                        DstL = Math.Sqrt((Pts(0) - KisX21) ^ 2 + (Pts(1) - KisY21) ^ 2)
                                                        StopCntL0.StPoint.ptX = Pts(0)
                                                        StopCntL0.StPoint.ptY = Pts(1)
                                                        StopCntL0.EnPoint.ptX = KisX31
                                                        StopCntL0.EnPoint.ptY = KisY31
                                                        CntL = Math.Sqrt((Pts(0) - KisX31) ^ 2 + (Pts(1) - KisY31) ^ 2)
                                                    Else
                                                        StopCntL0.StPoint.ptX = Pts(0)
                                                        StopCntL0.StPoint.ptY = Pts(1)
                                                        StopCntL0.EnPoint.ptX = KisX21
                                                        StopCntL0.EnPoint.ptY = KisY21
                                                        CntL = Math.Sqrt((Pts(0) - KisX21) ^ 2 + (Pts(1) - KisY21) ^ 2)
                                                        Ln1.StPoint.ptX = Pts(0)
                                                        Ln1.StPoint.ptY = Pts(1)
                                                        Ln1.EnPoint.ptX = KisX31
                                                        Ln1.EnPoint.ptY = KisY31
                                                        DstL = Math.Sqrt((Pts(0) - KisX31) ^ 2 + (Pts(1) - KisY31) ^ 2)
                                                    End If
                                                    IntSecFlgL = 1
                                                    Exit For
                                                End If
                                            Next

                                            If IntSecFlgL = 1 Then
                                                Exit For
                                            End If
                                        Next

                                        ' Right outline pieces are measured the same way, giving
                                        ' DstR toward the axis start and CntR toward the axis end.
                                        For k = 0 To r
                                            IntSecFlgR = 0
                                            For l = 0 To UBound(stWallSegs(k).ItWallRClm.k)
                                                CntX2 = stWallSegs(k).ItWallRClm.k(l).StPoint.ptX
                                                CntY2 = stWallSegs(k).ItWallRClm.k(l).StPoint.ptY
                                                CntX3 = stWallSegs(k).ItWallRClm.k(l).EnPoint.ptX
                                                CntY3 = stWallSegs(k).ItWallRClm.k(l).EnPoint.ptY
                                                If MyCal.JdgLineIntSec2(NewX1, NewY1, NewX2, NewY2, CntX2, CntY2, CntX3, CntY3) Then
                                                    n = 0
                                                    For Each Pnt In MyCal.LineIntSec(NewX1, NewY1, NewX2, NewY2, CntX2, CntY2, CntX3, CntY3)
                                                        CntPts(n) = Pnt
                                                        n += 1
                                                    Next
                                                    PntNmlSeg2.ptX = MyCal.NormalPntToSegLineC(KisX20, KisY20, CntX2, CntY2, CntX3, CntY3).ptX
                                                    PntNmlSeg2.ptY = MyCal.NormalPntToSegLineC(KisX20, KisY20, CntX2, CntY2, CntX3, CntY3).ptY
                                                    If MyCal.JdgLineSegPointL(PntNmlSeg2.ptX, PntNmlSeg2.ptY, CntX2, CntY2, CntX3, CntY3) Then
                                                        If (Math.Sqrt((KisX30 - CntX2) ^ 2 + (KisY30 - CntY2) ^ 2) < Math.Sqrt((KisX30 - CntX3) ^ 2 + (KisY30 - CntY3) ^ 2)) Then
                                                            CntX3 = PntNmlSeg2.ptX
                                                            CntY3 = PntNmlSeg2.ptY
                                                        Else
                                                            CntX2 = PntNmlSeg2.ptX
                                                            CntY2 = PntNmlSeg2.ptY
                                                        End If
                                                    End If
                                                    PntNmlSeg2.ptX = MyCal.NormalPntToSegLineC(KisX30, KisY30, CntX2, CntY2, CntX3, CntY3).ptX
                                                    PntNmlSeg2.ptY = MyCal.NormalPntToSegLineC(KisX30, KisY30, CntX2, CntY2, CntX3, CntY3).ptY
                                                    If MyCal.JdgLineSegPointL(PntNmlSeg2.ptX, PntNmlSeg2.ptY, CntX2, CntY2, CntX3, CntY3) Then
                                                        If (Math.Sqrt((KisX20 - CntX2) ^ 2 + (KisY20 - CntY2) ^ 2) < Math.Sqrt((KisX20 - CntX3) ^ 2 + (KisY20 - CntY3) ^ 2)) Then
                                                            CntX3 = PntNmlSeg2.ptX
                                                            CntY3 = PntNmlSeg2.ptY
                                                        Else
                                                            CntX2 = PntNmlSeg2.ptX
                                                            CntY2 = PntNmlSeg2.ptY
                                                        End If
                                                    End If

                                                    Dim CntR0 As Double = Math.Sqrt((KisX20 - CntX2) ^ 2 + (KisY20 - CntY2) ^ 2)
                                                    CntR1 = Math.Sqrt((KisX20 - CntX3) ^ 2 + (KisY20 - CntY3) ^ 2)
                                                    If CntR0 < CntR1 Then
                                                        Ln2.StPoint.ptX = CntPts(0)
                                                        Ln2.StPoint.ptY = CntPts(1)
                                                        Ln2.EnPoint.ptX = CntX2
                                                        Ln2.EnPoint.ptY = CntY2
                                                        DstR = Math.Sqrt((CntPts(0) - CntX2) ^ 2 + (CntPts(1) - CntY2) ^ 2)
                                                        StopCntR0.StPoint.ptX = CntPts(0)
                                                        StopCntR0.StPoint.ptY = CntPts(1)
                                                        StopCntR0.EnPoint.ptX = CntX3
                                                        StopCntR0.EnPoint.ptY = CntY3
                                                        CntR = Math.Sqrt((CntPts(0) - CntX3) ^ 2 + (CntPts(1) - CntY3) ^ 2)
                                                    Else
                                                        StopCntR0.StPoint.ptX = CntPts(0)
                                                        StopCntR0.StPoint.ptY = CntPts(1)
                                                        StopCntR0.EnPoint.ptX = CntX2
                                                        StopCntR0.EnPoint.ptY = CntY2
                                                        CntR = Math.Sqrt((CntPts(0) - CntX2) ^ 2 + (CntPts(1) - CntY2) ^ 2)
                                                        Ln2.StPoint.ptX = CntPts(0)
                                                        Ln2.StPoint.ptY = CntPts(1)
                                                        Ln2.EnPoint.ptX = CntX3
                                                        Ln2.EnPoint.ptY = CntY3
                                                        DstR = Math.Sqrt((CntPts(0) - CntX3) ^ 2 + (CntPts(1) - CntY3) ^ 2)
                                                    End If
                                                    IntSecFlgR = 1
                                                    Exit For
                                                End If
                                            Next

                                            If IntSecFlgR = 1 Then
                                                Exit For
                                            End If
                                        Next
                                        ' The tighter side counts: KaikoSun is the smaller clear
                                        ' run toward the axis start and KaikoSub the smaller
                                        ' toward the axis end, both rounded to Integer on
                                        ' assignment. DstL, DstR, CntL and CntR change only when a
                                        ' piece is crossed and are not reset per opening, so a
                                        ' side with no crossing keeps its earlier value or its
                                        ' starting 0.
                                        If DstL < DstR Then
                                            KaikoSun = DstL '左袖壁の長さ
                                        Else
                                            KaikoSun = DstR '右袖壁の長さ
                                        End If
                                        If CntL < CntR Then
                                            KaikoSub = CntL '左袖壁の端点からの長さ
                                        Else
                                            KaikoSub = CntR  '右袖壁の端点からの長さ
                                        End If
                                        KmFlg = 0
                                        ' The adjustment keeps 30 of wall beyond each jamb: a side
                                        ' counts as short when its clear run is under half the
                                        ' width plus 30.
                                        If KaikWAdjstFlg Then
                                            ' Both sides short: the width becomes the total run
                                            ' minus 60, and the centre slides to split the run
                                            ' evenly. With width 800, KaikoSun 300 and KaikoSub
                                            ' 350, the width becomes 590 and DstA = 325 - 300 =
                                            ' 25. The centre moves 25 toward the axis end, leaving
                                            ' 325 - 295 = 30 on each side.
                                            If KaikoSun < KaikoWid / 2 + 30 And KaikoSub < KaikoWid / 2 + 30 Then
                                                KaikoWid = KaikoSub + KaikoSun - 60
                                                DstA = (KaikoSub + KaikoSun) / 2 - KaikoSun
                                                ' ExPntDst is measured from the axis start, and
                                                ' AdjustLineSegEdg gives the point that far along
                                                ' the axis segment.
                                                ExPntDst = Math.Sqrt((X20 - KisX20) ^ 2 + (Y20 - KisY20) ^ 2) + DstA
                                                n = 0
                                                For Each Pnt In MyCal.AdjustLineSegEdg(KisX20, KisY20, KisX30, KisY30, ExPntDst)
                                                    Pts(n) = Pnt
                                                    n += 1
                                                Next
                                                ChkPts(0) = Pts(0)
                                                ChkPts(1) = Pts(1)
                                                KmFlg = 1
                                            ElseIf KaikoSun < KaikoWid / 2 + 30 Then
                                                If KaikoSub + KaikoSun < KaikoWid + 60 Then KaikoWid = KaikoSub + KaikoSun - 60
                                                ExPntDst = Math.Sqrt((X20 - KisX20) ^ 2 + (Y20 - KisY20) ^ 2) + KaikoWid / 2 + 30 - KaikoSun
                                                n = 0
                                                For Each Pnt In MyCal.AdjustLineSegEdg(KisX20, KisY20, KisX30, KisY30, ExPntDst)
                                                    Pts(n) = Pnt
                                                    n += 1
                                                Next
                                                ChkPts(0) = Pts(0)
                                                ChkPts(1) = Pts(1)
                                                KmFlg = 1
                                            ElseIf KaikoSub < KaikoWid / 2 + 30 Then
                                                If KaikoSub + KaikoSun < KaikoWid + 60 Then KaikoWid = KaikoSub + KaikoSun - 60
                                                ExPntDst = Math.Sqrt((X20 - KisX30) ^ 2 + (Y20 - KisY30) ^ 2) + KaikoWid / 2 + 30 - KaikoSub
                                                n = 0
                                                For Each Pnt In MyCal.AdjustLineSegEdg(KisX30, KisY30, KisX20, KisY20, ExPntDst)
                                                    Pts(n) = Pnt
                                                    n += 1
                                                Next
                                                ChkPts(0) = Pts(0)
                                                ChkPts(1) = Pts(1)
                                                KmFlg = 1
                                            End If
                                            ' Each moved opening adds one to KmCnt for the closing
                                            ' message. Its mark and section are then rebuilt at
                                            ' the new point, square to the axis segment, with the
                                            ' same lengths as after the snap.
                                            If KmFlg = 1 Then
                                                KmCnt += 1
                                                X20 = ChkPts(0)
                                                Y20 = ChkPts(1)
                                                X21 = X20 + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtX * CntrLng / 2
                                                Y21 = Y20 + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtY * CntrLng / 2
                                                X31 = X20 + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtX * CntrLng / 2
                                                Y31 = Y20 + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(KisX20, KisY20, KisX30, KisY30))).amtY * CntrLng / 2

                                                NewX1 = X20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X21, Y21)).amtX * WallWid / 2
                                                NewY1 = Y20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X21, Y21)).amtY * WallWid / 2
                                                NewX2 = X20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X31, Y31)).amtX * WallWid / 2
                                                NewY2 = Y20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X31, Y31)).amtY * WallWid / 2
                                            End If
                                        End If
                                    End If
                                Else
                                    ' With no snap or adjustment flag, the section is built on the
                                    ' original mark, WallWid/2 either side of the opening point.
                                    NewX1 = X20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X21, Y21)).amtX * WallWid / 2
                                    NewY1 = Y20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X21, Y21)).amtY * WallWid / 2
                                    NewX2 = X20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X31, Y31)).amtX * WallWid / 2
                                    NewY2 = Y20 + MyCal.VectorToUnitC(MyCal.AxisToVectorC(X20, Y20, X31, Y31)).amtY * WallWid / 2
                                End If

                                n = 0 '左
                                ' The left jamb is the section shifted sideways by half the width
                                ' and the right jamb the opposite shift, so the jambs stand
                                ' KaikoWid apart and each spans the wall thickness.
                                For Each Pnt In MyCal.VecParaMoveLeft(NewX1, NewY1, NewX2, NewY2, KaikoWid / 2)
                                    Pts(n) = Pnt
                                    n += 1
                                Next
                                stTategu(DelCnt).Left.StPoint.ptX = Pts(0)
                                stTategu(DelCnt).Left.StPoint.ptY = Pts(1)
                                stTategu(DelCnt).Left.EnPoint.ptX = Pts(2)
                                stTategu(DelCnt).Left.EnPoint.ptY = Pts(3)
                                n = 0 '右
                                For Each Pnt In MyCal.VecParaMoveRight(NewX1, NewY1, NewX2, NewY2, KaikoWid / 2)
                                    CntPts(n) = Pnt
                                    n += 1
                                Next
                                stTategu(DelCnt).Right.StPoint.ptX = CntPts(0)
                                stTategu(DelCnt).Right.StPoint.ptY = CntPts(1)
                                stTategu(DelCnt).Right.EnPoint.ptX = CntPts(2)
                                stTategu(DelCnt).Right.EnPoint.ptY = CntPts(3)
                                ' The threshold Sikiri joins the midpoints of the two jambs,
                                ' running across the opening.
                                stTategu(DelCnt).Sikiri.StPoint.ptX = (Pts(0) + Pts(2)) / 2
                                stTategu(DelCnt).Sikiri.StPoint.ptY = (Pts(1) + Pts(3)) / 2
                                stTategu(DelCnt).Sikiri.EnPoint.ptX = (CntPts(0) + CntPts(2)) / 2
                                stTategu(DelCnt).Sikiri.EnPoint.ptY = (CntPts(1) + CntPts(3)) / 2

                                ' Center keeps the final mark, after any merge, snap or
                                ' adjustment.
                                stTategu(DelCnt).Center.StPoint.ptX = X21
                                stTategu(DelCnt).Center.StPoint.ptY = Y21
                                stTategu(DelCnt).Center.EnPoint.ptX = X31
                                stTategu(DelCnt).Center.EnPoint.ptY = Y31
                                If KaikKisekiFlag Then
                                    ' Leaf layout by width. Up to 1000 gives one leaf of full
                                    ' width (Type 0). Under 1400 gives an 800 leaf plus the
                                    ' remainder (Type 1, so 1200 gives 800 and 400). Anything
                                    ' wider gives two equal leaves (Type 2, so 1600 gives 800 and
                                    ' 800).
                                    If KaikoWid <= 1000 Then
                                        stTategu(DelCnt).Type = 0
                                        rds1 = KaikoWid
                                        stTategu(DelCnt).rds1 = rds1
                                    ElseIf KaikoWid < 1400 Then
                                        stTategu(DelCnt).Type = 1
                                        rds1 = 800
                                        rds2 = KaikoWid - 800
                                        stTategu(DelCnt).rds1 = rds1
                                        stTategu(DelCnt).rds2 = rds2
                                    Else
                                        stTategu(DelCnt).Type = 2
                                        rds1 = KaikoWid / 2
                                        rds2 = KaikoWid / 2
                                        stTategu(DelCnt).rds1 = rds1
                                        stTategu(DelCnt).rds2 = rds2
                                    End If

                                    ' LR = 2 puts the first leaf on the right jamb when the
                                    ' start-side clear run is the shorter one; otherwise it goes
                                    ' on the left jamb.
                                    If KaikoSun < KaikoSub Then LR = 2 Else LR = 0
                                    n = 0
                                    ' The mark is stretched far past each end so the wall lines it
                                    ' meets can be found: Pts lies beyond (X31,Y31) and CntPts
                                    ' beyond (X21,Y21), as LineSegExtend is used here.
                                    For Each Pnt In MyCal.LineSegExtend(X21, Y21, X31, Y31, 10000000)
                                        Pts(n) = Pnt
                                        n += 1
                                    Next
                                    n = 0
                                    For Each Pnt In MyCal.LineSegExtend(X31, Y31, X21, Y21, 10000000)
                                        CntPts(n) = Pnt
                                        n += 1
                                    Next

                                    ' Reusing LineSegCnt does not change the outer For i loop,
                                    ' whose bound VB evaluates once when that loop starts.
                                    LineSegCnt = UBound(EachLine)
                                    Dst0 = 10000000
                                    Dst1 = 10000000
                                    ' Dst0 becomes the distance from (X31,Y31) to the nearest wall
                                    ' line the mark meets beyond it, and Dst1 the same beyond
                                    ' (X21,Y21). A side that meets no wall keeps 10000000.
                                    For k = 0 To LineSegCnt  '開口から建具端部が重なる場合に建具を短くする。
                                        KisX20 = EachLine(k).ItWall.StPoint.ptX
                                        KisY20 = EachLine(k).ItWall.StPoint.ptY
                                        KisX30 = EachLine(k).ItWall.EnPoint.ptX
                                        KisY30 = EachLine(k).ItWall.EnPoint.ptY
                                        If MyCal.JdgLineIntSec(X31, Y31, Pts(0), Pts(1), KisX20, KisY20, KisX30, KisY30) Then
                                            KisX21 = MyCal.LineIntSecC(X31, Y31, Pts(0), Pts(1), KisX20, KisY20, KisX30, KisY30).ptX
                                            KisY21 = MyCal.LineIntSecC(X31, Y31, Pts(0), Pts(1), KisX20, KisY20, KisX30, KisY30).ptY
                                            DstA = Math.Sqrt((X31 - KisX21) ^ 2 + (Y31 - KisY21) ^ 2)
                                            If Dst0 > DstA Then Dst0 = DstA
                                        End If
                                        If MyCal.JdgLineIntSec(X21, Y21, CntPts(0), CntPts(1), KisX20, KisY20, KisX30, KisY30) Then
                                            KisX21 = MyCal.LineIntSecC(X21, Y21, CntPts(0), CntPts(1), KisX20, KisY20, KisX30, KisY30).ptX
                                            KisY21 = MyCal.LineIntSecC(X21, Y21, CntPts(0), CntPts(1), KisX20, KisY20, KisX30, KisY30).ptY
                                            DstA = Math.Sqrt((X21 - KisX21) ^ 2 + (Y21 - KisY21) ^ 2)
                                            If Dst1 > DstA Then Dst1 = DstA
                                        End If
                                    Next
                                    ' The leaves go toward the side with more room. When Dst0 >
                                    ' Dst1 the jambs are taken from start to end, otherwise from
                                    ' end to start, and each leaf begins at the last point of its
                                    ' jamb in that order.
                                    If Dst0 > Dst1 Then '端部から建具端部幅まで開口をする場合
                                        If LR = 2 Then
                                            KisX21 = stTategu(DelCnt).Right.StPoint.ptX
                                            KisY21 = stTategu(DelCnt).Right.StPoint.ptY
                                            KisX31 = stTategu(DelCnt).Right.EnPoint.ptX
                                            KisY31 = stTategu(DelCnt).Right.EnPoint.ptY
                                            CntX2 = stTategu(DelCnt).Left.StPoint.ptX
                                            CntY2 = stTategu(DelCnt).Left.StPoint.ptY
                                            CntX3 = stTategu(DelCnt).Left.EnPoint.ptX
                                            CntY3 = stTategu(DelCnt).Left.EnPoint.ptY
                                        Else
                                            KisX21 = stTategu(DelCnt).Left.StPoint.ptX
                                            KisY21 = stTategu(DelCnt).Left.StPoint.ptY
                                            KisX31 = stTategu(DelCnt).Left.EnPoint.ptX
                                            KisY31 = stTategu(DelCnt).Left.EnPoint.ptY
                                            CntX2 = stTategu(DelCnt).Right.StPoint.ptX
                                            CntY2 = stTategu(DelCnt).Right.StPoint.ptY
                                            CntX3 = stTategu(DelCnt).Right.EnPoint.ptX
                                            CntY3 = stTategu(DelCnt).Right.EnPoint.ptY
                                        End If
                                    Else
                                        If LR = 2 Then
                                            KisX21 = stTategu(DelCnt).Right.EnPoint.ptX
                                            KisY21 = stTategu(DelCnt).Right.EnPoint.ptY
                                            KisX31 = stTategu(DelCnt).Right.StPoint.ptX
                                            KisY31 = stTategu(DelCnt).Right.StPoint.ptY
                                            CntX2 = stTategu(DelCnt).Left.EnPoint.ptX
                                            CntY2 = stTategu(DelCnt).Left.EnPoint.ptY
                                            CntX3 = stTategu(DelCnt).Left.StPoint.ptX
                                            CntY3 = stTategu(DelCnt).Left.StPoint.ptY
                                        Else
                                            KisX21 = stTategu(DelCnt).Left.EnPoint.ptX
                                            KisY21 = stTategu(DelCnt).Left.EnPoint.ptY
                                            KisX31 = stTategu(DelCnt).Left.StPoint.ptX
                                            KisY31 = stTategu(DelCnt).Left.StPoint.ptY
                                            CntX2 = stTategu(DelCnt).Right.EnPoint.ptX
                                            CntY2 = stTategu(DelCnt).Right.EnPoint.ptY
                                            CntX3 = stTategu(DelCnt).Right.StPoint.ptX
                                            CntY3 = stTategu(DelCnt).Right.StPoint.ptY
                                        End If
                                    End If
                                    n = 0
                                    ' KisekiLn1 starts at the jamb's far end and continues in the
                                    ' jamb's direction for rds1, giving the first leaf line.
                                    For Each Pnt In MyCal.LineSegExtend(KisX21, KisY21, KisX31, KisY31, rds1)
                                        Pts(n) = Pnt
                                        n += 1
                                    Next
                                    stTategu(DelCnt).KisekiLn1.StPoint.ptX = KisX31 '円弧　建具
                                    stTategu(DelCnt).KisekiLn1.StPoint.ptY = KisY31
                                    stTategu(DelCnt).KisekiLn1.EnPoint.ptX = Pts(0)
                                    stTategu(DelCnt).KisekiLn1.EnPoint.ptY = Pts(1)
                                    n = 0
                                    ' KisekiLn2 is built the same way on the other jamb with rds2.
                                    For Each Pnt In MyCal.LineSegExtend(CntX2, CntY2, CntX3, CntY3, rds2)
                                        Pts(n) = Pnt
                                        n += 1
                                    Next
                                    stTategu(DelCnt).KisekiLn2.StPoint.ptX = CntX3 '円弧　建具
                                    stTategu(DelCnt).KisekiLn2.StPoint.ptY = CntY3
                                    stTategu(DelCnt).KisekiLn2.EnPoint.ptX = Pts(0)
                                    stTategu(DelCnt).KisekiLn2.EnPoint.ptY = Pts(1)
                                End If
                                ' One slot per written fitting; a merged pair uses a single slot.
                                DelCnt += 1
                            End If
                        Next

                    End If
                Next
                ' Only openings moved by the clearance adjustment are counted; merges and axis
                ' snaps are not.
                If KmCnt > 0 Then
                    MessageBox.Show(KmCnt & "か所の開口幅を調整しました。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
                ' Trims to the written count. With none written the array becomes empty (UBound
                ' -1), and the cut loops below do nothing for fittings.
                ReDim Preserve stTategu(DelCnt - 1)
            Else
                ' With openings turned off, stTategu holds one default entry, and the cut below
                ' still walks it.
                ReDim stTategu(0)
            End If

            '以下が壁に対する開口の切込み
            LineSegCnt = UBound(EachLine)
            ' Cuts the jambs of every fitting and window into both outlines of every stWallSegs
            ' entry, indexed in step with EachLine. Each outline piece a jamb pair crosses is
            ' split, and the stretch between the paired crossings is dropped.
            For i = 0 To LineSegCnt
                ' Ln collects the replacement pieces for one outline side of run i, up to 201 of
                ' them; LnCnt is its next free slot.
                ReDim Ln(200)
                LnCnt = 0
                LineIntSecCnt0 = UBound(stWallSegs(i).ItWallLClm.k)
                For j = 0 To LineIntSecCnt0
                    CntX2 = stWallSegs(i).ItWallLClm.k(j).StPoint.ptX
                    CntY2 = stWallSegs(i).ItWallLClm.k(j).StPoint.ptY
                    CntX3 = stWallSegs(i).ItWallLClm.k(j).EnPoint.ptX
                    CntY3 = stWallSegs(i).ItWallLClm.k(j).EnPoint.ptY

                    ReDim LineIntSec(100)
                    LineIntSecCnt = 0 '交点を求める
                    r = UBound(stTategu)
                    For k = 0 To r
                        KisX20 = stTategu(k).Left.StPoint.ptX
                        KisY20 = stTategu(k).Left.StPoint.ptY
                        KisX30 = stTategu(k).Left.EnPoint.ptX
                        KisY30 = stTategu(k).Left.EnPoint.ptY
                        KisX21 = stTategu(k).Right.StPoint.ptX
                        KisY21 = stTategu(k).Right.StPoint.ptY
                        KisX31 = stTategu(k).Right.EnPoint.ptX
                        KisY31 = stTategu(k).Right.EnPoint.ptY
                        ' A pair is recorded only when the left jamb crosses the piece. The right
                        ' jamb's crossing is then taken without its own test, which keeps the two
                        ' points of one fitting together.
                        If MyCal.JdgLineIntSec2(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30) Then

                            n = 0
                            For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30)
                                Pts(n) = Pnt
                                n += 1
                            Next
                            LineIntSec(LineIntSecCnt).ptX = Pts(0)
                            LineIntSec(LineIntSecCnt).ptY = Pts(1)

                            n = 0
                            For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX21, KisY21, KisX31, KisY31)
                                CntPts(n) = Pnt
                                n += 1
                            Next
                            LineIntSec(LineIntSecCnt + 1).ptX = CntPts(0)
                            LineIntSec(LineIntSecCnt + 1).ptY = CntPts(1)
                            LineIntSecCnt += 2
                            If LineIntSecCnt > 29 Then Exit For '窓を16個開いて問題の発生の可能性あり
                        End If
                    Next

                    ' Windows from stMado are cut the same way, after the fittings, into the same
                    ' buffer.
                    If stMado IsNot Nothing Then
                        r = UBound(stMado)
                        For k = 0 To r
                            KisX20 = stMado(k).Left.StPoint.ptX
                            KisY20 = stMado(k).Left.StPoint.ptY
                            KisX30 = stMado(k).Left.EnPoint.ptX
                            KisY30 = stMado(k).Left.EnPoint.ptY
                            KisX21 = stMado(k).Right.StPoint.ptX
                            KisY21 = stMado(k).Right.StPoint.ptY
                            KisX31 = stMado(k).Right.EnPoint.ptX
                            KisY31 = stMado(k).Right.EnPoint.ptY
                            If MyCal.JdgLineIntSec2(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30) Then
                                n = 0
                                For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30)
                                    Pts(n) = Pnt
                                    n += 1
                                Next
                                LineIntSec(LineIntSecCnt).ptX = Pts(0)
                                LineIntSec(LineIntSecCnt).ptY = Pts(1)

                                n = 0
                                For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX21, KisY21, KisX31, KisY31)
                                    CntPts(n) = Pnt
                                    n += 1
                                Next
                                LineIntSec(LineIntSecCnt + 1).ptX = CntPts(0)
                                LineIntSec(LineIntSecCnt + 1).ptY = CntPts(1)
                                LineIntSecCnt += 2
                                If LineIntSecCnt > 29 Then Exit For '窓を16個開いて問題の発生の可能性あり
                            End If
                        Next
                    End If
                    ReDim Preserve LineIntSec(LineIntSecCnt)
                    ReDim LineIntSec2(LineIntSecCnt)
                    ' The result is read as the crossing points ordered from the piece start
                    ' (CntX2,CntY2). The kept stretches run from the start to point 0, from point
                    ' 1 to 2, from 3 to 4 and so on, and from the last point to the end; the gaps
                    ' 0-1, 2-3 and onward are dropped.
                    LineIntSec2 = NewWLineWork.RowCangePnt(LineIntSec, CntX2, CntY2)
                    ' Points are always added two at a time, so halving gives the number of cuts
                    ' exactly.
                    LineSegCnt0 = LineIntSecCnt / 2
                    If LineSegCnt0 > 0 Then
                        LineSegCnt1 = LineSegCnt0 - 1
                        ' With n cuts the piece becomes n + 1 pieces: two fittings crossing it
                        ' give points p0..p3 and the pieces start-p0, p1-p2 and p3-end.
                        For k = 0 To LineSegCnt1 + 1 ''交点と開口の角点をつないで開口を表現
                            If k = 0 Then
                                Ln(0 + LnCnt).StPoint.ptX = CntX2 '最初
                                Ln(0 + LnCnt).StPoint.ptY = CntY2
                                Ln(0 + LnCnt).EnPoint.ptX = LineIntSec2(0).ptX
                                Ln(0 + LnCnt).EnPoint.ptY = LineIntSec2(0).ptY
                            ElseIf k = LineSegCnt1 + 1 Then
                                Ln(LineSegCnt1 + 1 + LnCnt).StPoint.ptX = LineIntSec2(LineIntSecCnt - 1).ptX '最後
                                Ln(LineSegCnt1 + 1 + LnCnt).StPoint.ptY = LineIntSec2(LineIntSecCnt - 1).ptY
                                Ln(LineSegCnt1 + 1 + LnCnt).EnPoint.ptX = CntX3
                                Ln(LineSegCnt1 + 1 + LnCnt).EnPoint.ptY = CntY3
                            Else
                                ' Middle pieces take their end from the earlier point and their
                                ' start from the later one, so they run against the outline's
                                ' direction.
                                Ln(k + LnCnt).EnPoint.ptX = LineIntSec2(k * 2 - 1).ptX
                                Ln(k + LnCnt).EnPoint.ptY = LineIntSec2(k * 2 - 1).ptY
                                Ln(k + LnCnt).StPoint.ptX = LineIntSec2(k * 2).ptX
                                Ln(k + LnCnt).StPoint.ptY = LineIntSec2(k * 2).ptY
                            End If
                        Next
                    Else
                        ' A piece no jamb crosses is copied unchanged.
                        Ln(0 + LnCnt).StPoint.ptX = CntX2 '開口が無い場合は元の値を代入
                        Ln(0 + LnCnt).StPoint.ptY = CntY2
                        Ln(0 + LnCnt).EnPoint.ptX = CntX3
                        Ln(0 + LnCnt).EnPoint.ptY = CntY3
                    End If
                    ' Advances past the pieces just written: the cut count plus one.
                    LnCnt += LineSegCnt0 + 1
                Next
                ' The trimmed list replaces the whole left outline of run i.
                ReDim Preserve Ln(LnCnt - 1)
                ReDim Preserve stWallSegs(i).ItWallLClm.k(LnCnt - 1)
                stWallSegs(i).ItWallLClm.k = Ln
                ReDim Ln(200)
                LnCnt = 0
                ' The right outline of the same run is cut the same way, against the same fittings
                ' and windows.
                LineIntSecCnt0 = UBound(stWallSegs(i).ItWallRClm.k)
                For j = 0 To LineIntSecCnt0
                    CntX2 = stWallSegs(i).ItWallRClm.k(j).StPoint.ptX
                    CntY2 = stWallSegs(i).ItWallRClm.k(j).StPoint.ptY
                    CntX3 = stWallSegs(i).ItWallRClm.k(j).EnPoint.ptX
                    CntY3 = stWallSegs(i).ItWallRClm.k(j).EnPoint.ptY
                    ReDim LineIntSec(100)
                    LineIntSecCnt = 0 '交点を求める
                    r = UBound(stTategu)
                    For k = 0 To r
                        KisX20 = stTategu(k).Left.StPoint.ptX
                        KisY20 = stTategu(k).Left.StPoint.ptY
                        KisX30 = stTategu(k).Left.EnPoint.ptX
                        KisY30 = stTategu(k).Left.EnPoint.ptY
                        KisX21 = stTategu(k).Right.StPoint.ptX
                        KisY21 = stTategu(k).Right.StPoint.ptY
                        KisX31 = stTategu(k).Right.EnPoint.ptX
                        KisY31 = stTategu(k).Right.EnPoint.ptY
                        If MyCal.JdgLineIntSec2(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30) Then
                            n = 0
                            For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30)
                                Pts(n) = Pnt
                                n += 1
                            Next
                            LineIntSec(LineIntSecCnt).ptX = Pts(0)
                            LineIntSec(LineIntSecCnt).ptY = Pts(1)

                            n = 0
                            For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX21, KisY21, KisX31, KisY31)
                                CntPts(n) = Pnt
                                n += 1
                            Next
                            LineIntSec(LineIntSecCnt + 1).ptX = CntPts(0)
                            LineIntSec(LineIntSecCnt + 1).ptY = CntPts(1)
                            LineIntSecCnt += 2
                        End If
                    Next

                    If stMado IsNot Nothing Then
                        r = UBound(stMado)
                        For k = 0 To r
                            KisX20 = stMado(k).Left.StPoint.ptX
                            KisY20 = stMado(k).Left.StPoint.ptY
                            KisX30 = stMado(k).Left.EnPoint.ptX
                            KisY30 = stMado(k).Left.EnPoint.ptY
                            KisX21 = stMado(k).Right.StPoint.ptX
                            KisY21 = stMado(k).Right.StPoint.ptY
                            KisX31 = stMado(k).Right.EnPoint.ptX
                            KisY31 = stMado(k).Right.EnPoint.ptY
                            If MyCal.JdgLineIntSec2(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30) Then
                                n = 0
                                For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX20, KisY20, KisX30, KisY30)
                                    Pts(n) = Pnt
                                    n += 1
                                Next
                                LineIntSec(LineIntSecCnt).ptX = Pts(0)
                                LineIntSec(LineIntSecCnt).ptY = Pts(1)
                                n = 0
                                For Each Pnt In MyCal.LineIntSec(CntX2, CntY2, CntX3, CntY3, KisX21, KisY21, KisX31, KisY31)
                                    CntPts(n) = Pnt
                                    n += 1
                                Next
                                LineIntSec(LineIntSecCnt + 1).ptX = CntPts(0)
                                LineIntSec(LineIntSecCnt + 1).ptY = CntPts(1)
                                LineIntSecCnt += 2
                            End If
                        Next
                    End If
                    ReDim Preserve LineIntSec(LineIntSecCnt)
                    ReDim LineIntSec2(LineIntSecCnt)
                    LineIntSec2 = NewWLineWork.RowCangePnt(LineIntSec, CntX2, CntY2)
                    LineSegCnt0 = LineIntSecCnt / 2
                    If LineSegCnt0 > 0 Then
                        LineSegCnt1 = LineSegCnt0 - 1
                        For k = 0 To LineSegCnt1 + 1 ''交点と開口の角点をつないで開口を表現
                            If k = 0 Then
                                Ln(0 + LnCnt).StPoint.ptX = CntX2 '最初
                                Ln(0 + LnCnt).StPoint.ptY = CntY2
                                Ln(0 + LnCnt).EnPoint.ptX = LineIntSec2(0).ptX
                                Ln(0 + LnCnt).EnPoint.ptY = LineIntSec2(0).ptY
                            ElseIf k = LineSegCnt1 + 1 Then
                                Ln(LineSegCnt1 + 1 + LnCnt).StPoint.ptX = LineIntSec2(LineIntSecCnt - 1).ptX '最後
                                Ln(LineSegCnt1 + 1 + LnCnt).StPoint.ptY = LineIntSec2(LineIntSecCnt - 1).ptY
                                Ln(LineSegCnt1 + 1 + LnCnt).EnPoint.ptX = CntX3
                                Ln(LineSegCnt1 + 1 + LnCnt).EnPoint.ptY = CntY3
                            Else
                                Ln(k + LnCnt).EnPoint.ptX = LineIntSec2(k * 2 - 1).ptX
                                Ln(k + LnCnt).EnPoint.ptY = LineIntSec2(k * 2 - 1).ptY
                                Ln(k + LnCnt).StPoint.ptX = LineIntSec2(k * 2).ptX
                                Ln(k + LnCnt).StPoint.ptY = LineIntSec2(k * 2).ptY
                            End If
                        Next
                    Else
                        Ln(0 + LnCnt).StPoint.ptX = CntX2  '開口が無い場合は元の値を代入
                        Ln(0 + LnCnt).StPoint.ptY = CntY2
                        Ln(0 + LnCnt).EnPoint.ptX = CntX3
                        Ln(0 + LnCnt).EnPoint.ptY = CntY3
                    End If
                    LnCnt += LineSegCnt0 + 1
                Next
                ReDim Preserve Ln(LnCnt - 1)
                ReDim Preserve stWallSegs(i).ItWallRClm.k(LnCnt - 1)
                stWallSegs(i).ItWallRClm.k = Ln
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills stMado with windows by offering each wall line of EachLine, with its wall width, to
    ''' MadoMake, then trims stMado to the MadoCnt windows made.
    ''' </summary>
    Public Sub GaisyuMake()
        Dim CntX2, CntY2, CntX3, CntY3, WallWide As Double
        '外周面の作成開始
        Dim LineSegCnt As Integer = UBound(EachLine)
        ' Room for LineSegCnt * 4 + 1 windows; the array is trimmed after all wall lines are
        ' offered.
        ReDim stMado(LineSegCnt * 2 * 2)
        For Cnt2 = 0 To LineSegCnt
            CntX2 = EachLine(Cnt2).ItWall.StPoint.ptX
            CntY2 = EachLine(Cnt2).ItWall.StPoint.ptY
            CntX3 = EachLine(Cnt2).ItWall.EnPoint.ptX
            CntY3 = EachLine(Cnt2).ItWall.EnPoint.ptY
            WallWide = EachLine(Cnt2).WallWide

            MadoMake(CntX2, CntY2, CntX3, CntY3, WallWide)

        Next
        ' If no window was made, this leaves stMado empty.
        ReDim Preserve stMado(MadoCnt - 1)
    End Sub
#End Region

    ''' <summary>
    ''' Puts a window on each edge of the outer polyline stWholeSum.PolyLine that matches the given
    ''' wall line. The edge must pass MyCal.JdgLineHolizon against the wall line, lie within WW of
    ''' the wall line's start point and be at least 1000 long. It must also carry no opening mark
    ''' and have no window yet. The window is a centred share of the edge, with a cross line WW wide
    ''' at each end, written to stMado(MadoCnt).
    ''' </summary>
    Public Sub MadoMake(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal WW As Double)
        Dim Cnt1, Cnt0, Cnt2, ArrayCount, LineSegCnt, LineSegCnt2 As Integer
        Dim CntX2, CntY2, CntX3, CntY3, CntX0, CntY0, CntX1, CntY1, ln0 As Double
        Dim Jdg As Integer
        Dim Pts(1) As Double
        ' AmariSm is the share of the edge the window takes; each end is inset (1 - AmariSm) / 2
        ' of the edge length.
        Dim AmariSm As Single = 0.6
        If stWholeSum.PolyLine IsNot Nothing Then
            LineSegCnt = UBound(stWholeSum.PolyLine)
            Cnt1 = 0
            ' The closing edge, from the last vertex back to the first, is handled first and keyed
            ' 0 in MadoList.
            CntX2 = stWholeSum.PolyLine(LineSegCnt).ptX
            CntY2 = stWholeSum.PolyLine(LineSegCnt).ptY
            CntX3 = stWholeSum.PolyLine(0).ptX
            CntY3 = stWholeSum.PolyLine(0).ptY
            ln0 = Math.Sqrt((CntX2 - CntX3) ^ 2 + (CntY2 - CntY3) ^ 2)
            Jdg = 0
            ' Any opening mark in stKaiko that crosses this edge rules out a window on it.
            LineSegCnt2 = UBound(stKaiko)
            For Cnt0 = 0 To LineSegCnt2
                If stKaiko(Cnt0).Center IsNot Nothing Then
                    For Cnt2 = 0 To UBound(stKaiko(Cnt0).Center)
                        CntX0 = stKaiko(Cnt0).Center(Cnt2).StPoint.ptX
                        CntY0 = stKaiko(Cnt0).Center(Cnt2).StPoint.ptY
                        CntX1 = stKaiko(Cnt0).Center(Cnt2).EnPoint.ptX
                        CntY1 = stKaiko(Cnt0).Center(Cnt2).EnPoint.ptY
                        If MyCal.JdgLineIntSec(CntX2, CntY2, CntX3, CntY3, CntX0, CntY0, CntX1, CntY1) Then
                            Jdg = 1
                        End If
                    Next
                End If
            Next
            If MadoList.Contains(0) Then Jdg = 1
            ' Here the 1000 length test is part of the condition; for the other edges it is
            ' checked inside.
            If Jdg = 0 AndAlso MyCal.JdgLineHolizon(X1, Y1, X2, Y2, CntX2, CntY2, CntX3, CntY3) And MyCal.LineSegDst(X1, Y1, CntX2, CntY2, CntX3, CntY3) < WW AndAlso ln0 >= 1000 Then
                ' For the closing edge the share rises to 0.7 only between 1500 and 3000. A 2000
                ' edge is inset 300 at each end for a 1400 window, while a 3500 edge keeps 0.6 and
                ' is inset 700.
                If ln0 < 3000 And ln0 > 1500 Then AmariSm = 0.7
                ArrayCount = 0
                For Each Pnt In MyCal.AdjustLineSegEdg(CntX2, CntY2, CntX3, CntY3, (1 - AmariSm) / 2 * ln0)
                    Pts(ArrayCount) = Pnt
                    ArrayCount += 1
                Next
                ' Sikiri runs along the edge between the two inset points. Left crosses the edge
                ' at the start-side inset and Right at the end-side inset, each reaching WW/2
                ' along both normals; these are the pair KaikoMake cuts into the outlines.
                stMado(MadoCnt).Sikiri.StPoint.ptX = Pts(0)
                stMado(MadoCnt).Sikiri.StPoint.ptY = Pts(1)
                stMado(MadoCnt).Left.StPoint.ptX = Pts(0) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                stMado(MadoCnt).Left.StPoint.ptY = Pts(1) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                stMado(MadoCnt).Left.EnPoint.ptX = Pts(0) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                stMado(MadoCnt).Left.EnPoint.ptY = Pts(1) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                ArrayCount = 0
                For Each Pnt In MyCal.AdjustLineSegEdg(CntX3, CntY3, CntX2, CntY2, (1 - AmariSm) / 2 * ln0)
                    Pts(ArrayCount) = Pnt
                    ArrayCount += 1
                Next
                stMado(MadoCnt).Sikiri.EnPoint.ptX = Pts(0)
                stMado(MadoCnt).Sikiri.EnPoint.ptY = Pts(1)
                stMado(MadoCnt).Right.StPoint.ptX = Pts(0) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                stMado(MadoCnt).Right.StPoint.ptY = Pts(1) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                stMado(MadoCnt).Right.EnPoint.ptX = Pts(0) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                stMado(MadoCnt).Right.EnPoint.ptY = Pts(1) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                MadoCnt += 1
                MadoList.Add(0)
            End If
            ' The other edges run from vertex Cnt1-1 to Cnt1 and are keyed Cnt1.
            For Cnt1 = 1 To LineSegCnt
                CntX2 = stWholeSum.PolyLine(Cnt1 - 1).ptX
                CntY2 = stWholeSum.PolyLine(Cnt1 - 1).ptY
                CntX3 = stWholeSum.PolyLine(Cnt1).ptX
                CntY3 = stWholeSum.PolyLine(Cnt1).ptY
                Jdg = 0
                For Cnt0 = 0 To LineSegCnt2
                    If stKaiko(Cnt0).Center IsNot Nothing Then
                        For Cnt2 = 0 To UBound(stKaiko(Cnt0).Center)
                            CntX0 = stKaiko(Cnt0).Center(Cnt2).StPoint.ptX
                            CntY0 = stKaiko(Cnt0).Center(Cnt2).StPoint.ptY
                            CntX1 = stKaiko(Cnt0).Center(Cnt2).EnPoint.ptX
                            CntY1 = stKaiko(Cnt0).Center(Cnt2).EnPoint.ptY
                            If MyCal.JdgLineIntSec(CntX2, CntY2, CntX3, CntY3, CntX0, CntY0, CntX1, CntY1) Then
                                Jdg = 1
                            End If
                        Next
                    End If
                Next
                If MadoList.Contains(Cnt1) Then Jdg = 1
                If Jdg = 0 AndAlso MyCal.JdgLineHolizon(X1, Y1, X2, Y2, CntX2, CntY2, CntX3, CntY3) And MyCal.LineSegDst(X1, Y1, CntX2, CntY2, CntX3, CntY3) < WW Then
                    ln0 = Math.Sqrt((CntX2 - CntX3) ^ 2 + (CntY2 - CntY3) ^ 2)
                    If ln0 >= 1000 Then
                        ' For these edges the 0.7 share covers lengths between 1500 and 4000, and
                        ' AmariSm is reset to 0.6 otherwise. A 3500 edge is inset 525 at each end
                        ' for a 2450 window.
                        If ln0 < 4000 And ln0 > 1500 Then AmariSm = 0.7 Else AmariSm = 0.6
                        ArrayCount = 0
                        For Each Pnt In MyCal.AdjustLineSegEdg(CntX2, CntY2, CntX3, CntY3, (1 - AmariSm) / 2 * ln0)
                            Pts(ArrayCount) = Pnt
                            ArrayCount += 1
                        Next
                        stMado(MadoCnt).Sikiri.StPoint.ptX = Pts(0)
                        stMado(MadoCnt).Sikiri.StPoint.ptY = Pts(1)
                        stMado(MadoCnt).Left.StPoint.ptX = Pts(0) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                        stMado(MadoCnt).Left.StPoint.ptY = Pts(1) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                        stMado(MadoCnt).Left.EnPoint.ptX = Pts(0) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                        stMado(MadoCnt).Left.EnPoint.ptY = Pts(1) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                        ArrayCount = 0
                        For Each Pnt In MyCal.AdjustLineSegEdg(CntX3, CntY3, CntX2, CntY2, (1 - AmariSm) / 2 * ln0)
                            Pts(ArrayCount) = Pnt
                            ArrayCount += 1
                        Next
                        stMado(MadoCnt).Sikiri.EnPoint.ptX = Pts(0)
                        stMado(MadoCnt).Sikiri.EnPoint.ptY = Pts(1)
                        stMado(MadoCnt).Right.StPoint.ptX = Pts(0) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                        stMado(MadoCnt).Right.StPoint.ptY = Pts(1) + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                        stMado(MadoCnt).Right.EnPoint.ptX = Pts(0) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtX * WW / 2
                        stMado(MadoCnt).Right.EnPoint.ptY = Pts(1) + MyCal.NormalVectorRC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(CntX2, CntY2, CntX3, CntY3))).amtY * WW / 2
                        ' Marks the edge so calls for later wall lines skip it.
                        MadoCnt += 1
                        MadoList.Add(Cnt1)
                    End If
                End If
            Next
        End If
    End Sub
End Class

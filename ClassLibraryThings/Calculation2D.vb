''' <summary>
''' 2D geometry for the wall maker. Coordinates are drawing units with y up, angles are radians.
''' Left of p1→p2 is (−dy, dx) and right is (dy, −dx), in every member. Nothing here throws.
''' </summary>
Public Class Calculation2D

    ''' <summary>
    ''' A point returned by the ...C members.
    ''' </summary>
    Public Structure Point2D
        Public ptX As Double
        Public ptY As Double
    End Structure

    ''' <summary>
    ''' A line from StPoint to EnPoint.
    ''' </summary>
    Public Structure Line2D
        Public StPoint As Point2D
        Public EnPoint As Point2D
    End Structure

    ''' <summary>
    ''' A vector (amount along X and Y).
    ''' </summary>
    Public Structure Vector2D
        Public amtX As Double
        Public amtY As Double
    End Structure

    ' Sine of the angle below which two lines count as parallel.
    Private Const EPS_PAR As Double = 0.000001
    ' Distance (drawing units) that counts as touching, on a segment or on a line.
    Private Const EPS_LEN As Double = 0.001
    ' Looser distance for the collinear tests JdgLineIncruding/JdgLineIncrudingL.
    Private Const EPS_COL As Double = 0.1

    ' The current line, set by MakeLine and read by VecParaMoveLeftC/RightC.
    Private CurLine As Line2D

    ''' <summary>
    ''' Outline edges for JdgPntInPoly2: edge i runs (BoundX1(i), BoundY1(i))–(BoundX2(i), BoundY2(i)).
    ''' Sized by LineBoundary and filled by the caller.
    ''' </summary>
    Public Shared BoundX1() As Double
    ''' <summary>
    ''' Start Y of each outline edge (see BoundX1).
    ''' </summary>
    Public Shared BoundY1() As Double
    ''' <summary>
    ''' End X of each outline edge (see BoundX1).
    ''' </summary>
    Public Shared BoundX2() As Double
    ''' <summary>
    ''' End Y of each outline edge (see BoundX1).
    ''' </summary>
    Public Shared BoundY2() As Double

    ' ---------- small shared helpers ----------

    Private Shared Function Cross(ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double) As Double
        Return ax * by - ay * bx
    End Function

    Private Shared Function Pt(ByVal x As Double, ByVal y As Double) As Point2D
        Return New Point2D With {.ptX = x, .ptY = y}
    End Function

    Private Shared Function Vec(ByVal x As Double, ByVal y As Double) As Vector2D
        Return New Vector2D With {.amtX = x, .amtY = y}
    End Function

    ' Unit vector of (dx, dy); (0, 0) for a zero vector.
    Private Shared Function Unit(ByVal dx As Double, ByVal dy As Double) As Vector2D
        Dim l = Math.Sqrt(dx * dx + dy * dy)
        If l = 0 Then Return Vec(0, 0)
        Return Vec(dx / l, dy / l)
    End Function

    ' Point p lies on segment p1p2 within tol (distance to the segment, ends included).
    Private Shared Function OnSegment(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double,
                                      ByVal x2 As Double, ByVal y2 As Double, ByVal tol As Double) As Boolean
        Dim dx = x2 - x1, dy = y2 - y1
        Dim l2 = dx * dx + dy * dy
        Dim t = If(l2 = 0, 0, ((px - x1) * dx + (py - y1) * dy) / l2)
        t = Math.Max(0, Math.Min(1, t))
        Return Math.Sqrt((px - x1 - t * dx) ^ 2 + (py - y1 - t * dy) ^ 2) <= tol
    End Function

    ' {t, s, m1, m2} where p1 + t·d1 = p3 + s·d2 and m1, m2 are the EPS_LEN margins in t and s;
    ' Nothing when either segment has zero length or they are parallel.
    Private Shared Function CrossParams(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                        ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double()
        Dim d1x = x2 - x1, d1y = y2 - y1, d2x = x4 - x3, d2y = y4 - y3
        Dim l1 = Math.Sqrt(d1x * d1x + d1y * d1y), l2 = Math.Sqrt(d2x * d2x + d2y * d2y)
        Dim den = Cross(d1x, d1y, d2x, d2y)
        If l1 = 0 OrElse l2 = 0 OrElse Math.Abs(den) <= EPS_PAR * l1 * l2 Then Return Nothing
        Return New Double() {Cross(x3 - x1, y3 - y1, d2x, d2y) / den, Cross(x3 - x1, y3 - y1, d1x, d1y) / den,
                             EPS_LEN / l1, EPS_LEN / l2}
    End Function

    ' ---------- distance and perpendicular foot ----------

    ''' <summary>
    ''' Unsigned distance from (px, py) to the infinite line p1p2 (to p1 when p1 = p2).
    ''' </summary>
    Public Function LineSegDst(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double,
                               ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim l = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        If l = 0 Then Return Math.Sqrt((px - x1) ^ 2 + (py - y1) ^ 2)
        Return Math.Abs(Cross(x2 - x1, y2 - y1, px - x1, py - y1)) / l
    End Function

    ''' <summary>
    ''' Foot of the perpendicular from (px, py) on the infinite line p1p2, unclamped (p1 when p1 = p2).
    ''' </summary>
    Public Function NormalPntToSegLineC(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double,
                                        ByVal x2 As Double, ByVal y2 As Double) As Point2D
        Dim dx = x2 - x1, dy = y2 - y1
        Dim l2 = dx * dx + dy * dy
        If l2 = 0 Then Return Pt(x1, y1)
        Dim t = ((px - x1) * dx + (py - y1) * dy) / l2
        Return Pt(x1 + t * dx, y1 + t * dy)
    End Function

    ''' <summary>
    ''' Same foot as NormalPntToSegLineC, as {x, y}.
    ''' </summary>
    Public Function NormalPntToSegLine(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double,
                                       ByVal x2 As Double, ByVal y2 As Double) As Double()
        Dim f = NormalPntToSegLineC(px, py, x1, y1, x2, y2)
        Return New Double() {f.ptX, f.ptY}
    End Function

    ' ---------- intersections ----------

    ''' <summary>
    ''' Segments p1p2 and p3p4 cross properly. Touching at an end (within 0.001), parallel, collinear
    ''' or zero-length segments give False.
    ''' </summary>
    Public Function JdgLineIntSec(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                  ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        Dim p = CrossParams(x1, y1, x2, y2, x3, y3, x4, y4)
        If p Is Nothing Then Return False
        Return p(0) > p(2) AndAlso p(0) < 1 - p(2) AndAlso p(1) > p(3) AndAlso p(1) < 1 - p(3)
    End Function

    ''' <summary>
    ''' Segments p1p2 and p3p4 meet, touching included (within 0.001). Parallel, collinear or
    ''' zero-length segments give False.
    ''' </summary>
    Public Function JdgLineIntSec2(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                   ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        Dim p = CrossParams(x1, y1, x2, y2, x3, y3, x4, y4)
        If p Is Nothing Then Return False
        Return p(0) >= -p(2) AndAlso p(0) <= 1 + p(2) AndAlso p(1) >= -p(3) AndAlso p(1) <= 1 + p(3)
    End Function

    ''' <summary>
    ''' Intersection {x, y} of the infinite lines p1p2 and p3p4. Parallel (as JdgParallel) or
    ''' zero-length lines give {+∞, +∞}, so a caller's distance test never picks them.
    ''' </summary>
    Public Function LineIntSec(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                               ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double()
        Dim p = CrossParams(x1, y1, x2, y2, x3, y3, x4, y4)
        If p Is Nothing Then Return New Double() {Double.PositiveInfinity, Double.PositiveInfinity}
        Return New Double() {x1 + p(0) * (x2 - x1), y1 + p(0) * (y2 - y1)}
    End Function

    ''' <summary>
    ''' Same intersection as LineIntSec, as a point ({+∞, +∞} when parallel).
    ''' </summary>
    Public Function LineIntSecC(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Point2D
        Dim a = LineIntSec(x1, y1, x2, y2, x3, y3, x4, y4)
        Return Pt(a(0), a(1))
    End Function

    ' ---------- points along a line ----------

    ''' <summary>
    ''' The point {x, y} at distance d beyond p2, continuing p1→p2.
    ''' </summary>
    Public Function LineSegExtend(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                  ByVal d As Double) As Double()
        Dim u = Unit(x2 - x1, y2 - y1)
        Return New Double() {x2 + u.amtX * d, y2 + u.amtY * d}
    End Function

    ''' <summary>
    ''' The point {x, y} at distance d from p1 toward p2 (not clamped to the segment).
    ''' </summary>
    Public Function AdjustLineSegEdg(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                     ByVal d As Double) As Double()
        Dim u = Unit(x2 - x1, y2 - y1)
        Return New Double() {x1 + u.amtX * d, y1 + u.amtY * d}
    End Function

    ''' <summary>
    ''' The point at distance d beyond p2, continuing p1→p2 (LineSegExtend as a point).
    ''' </summary>
    Public Function AdjustLineSegEdg2C(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                       ByVal d As Double) As Point2D
        Dim a = LineSegExtend(x1, y1, x2, y2, d)
        Return Pt(a(0), a(1))
    End Function

    ''' <summary>
    ''' The segment re-centred on the midpoint of p1p2 with half-length d, as {x1, y1, x2, y2}.
    ''' </summary>
    Public Function AdjustLineSegCnt(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                     ByVal d As Double) As Double()
        Dim u = Unit(x2 - x1, y2 - y1)
        Dim cx = (x1 + x2) / 2, cy = (y1 + y2) / 2
        Return New Double() {cx - u.amtX * d, cy - u.amtY * d, cx + u.amtX * d, cy + u.amtY * d}
    End Function

    ' ---------- parallel offsets, current line, side test ----------

    ''' <summary>
    ''' Segment p1p2 moved d to its left, (−dy, dx) side, as {x1, y1, x2, y2}.
    ''' </summary>
    Public Function VecParaMoveLeft(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                    ByVal d As Double) As Double()
        Dim u = Unit(x2 - x1, y2 - y1)
        Dim nx = -u.amtY * d, ny = u.amtX * d
        Return New Double() {x1 + nx, y1 + ny, x2 + nx, y2 + ny}
    End Function

    ''' <summary>
    ''' Segment p1p2 moved d to its right, (dy, −dx) side, as {x1, y1, x2, y2}.
    ''' </summary>
    Public Function VecParaMoveRight(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                     ByVal d As Double) As Double()
        Return VecParaMoveLeft(x1, y1, x2, y2, -d)
    End Function

    ''' <summary>
    ''' Stores p1→p2 as the current line for VecParaMoveLeftC/RightC.
    ''' </summary>
    Public Sub MakeLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        CurLine.StPoint = Pt(x1, y1)
        CurLine.EnPoint = Pt(x2, y2)
    End Sub

    ''' <summary>
    ''' The current line moved d to its left; the stored line is not changed.
    ''' </summary>
    Public Function VecParaMoveLeftC(ByVal d As Double) As Line2D
        Dim a = VecParaMoveLeft(CurLine.StPoint.ptX, CurLine.StPoint.ptY, CurLine.EnPoint.ptX, CurLine.EnPoint.ptY, d)
        Return New Line2D With {.StPoint = Pt(a(0), a(1)), .EnPoint = Pt(a(2), a(3))}
    End Function

    ''' <summary>
    ''' The current line moved d to its right; the stored line is not changed.
    ''' </summary>
    Public Function VecParaMoveRightC(ByVal d As Double) As Line2D
        Return VecParaMoveLeftC(-d)
    End Function

    ''' <summary>
    ''' Side of (px, py) from p1→p2: 1 on the VecParaMoveRight side, −1 on the VecParaMoveLeft side,
    ''' 0 within 0.001 of the line (or when p1 = p2).
    ''' </summary>
    Public Function PntFrmVecDrctn(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double,
                                   ByVal x2 As Double, ByVal y2 As Double) As Integer
        Dim l = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        If l = 0 Then Return 0
        Dim c = Cross(x2 - x1, y2 - y1, px - x1, py - y1)
        If Math.Abs(c) / l <= EPS_LEN Then Return 0
        Return If(c < 0, 1, -1)
    End Function

    ' ---------- vectors ----------

    ''' <summary>
    ''' The vector p2 − p1.
    ''' </summary>
    Public Function AxisToVectorC(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Vector2D
        Return Vec(x2 - x1, y2 - y1)
    End Function

    ''' <summary>
    ''' v scaled to length 1; (0, 0) for a zero vector.
    ''' </summary>
    Public Function VectorToUnitC(ByVal v As Vector2D) As Vector2D
        Return Unit(v.amtX, v.amtY)
    End Function

    ''' <summary>
    ''' Unit vector of p1→p2; (0, 0) when p1 = p2.
    ''' </summary>
    Public Function AxisToUnitC(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Vector2D
        Return Unit(x2 - x1, y2 - y1)
    End Function

    ''' <summary>
    ''' Left normal (−amtY, amtX) of v, same length (the VecParaMoveLeft side).
    ''' </summary>
    Public Function NormalVectorLC(ByVal v As Vector2D) As Vector2D
        Return Vec(-v.amtY, v.amtX)
    End Function

    ''' <summary>
    ''' Right normal (amtY, −amtX) of v, same length (the VecParaMoveRight side).
    ''' </summary>
    Public Function NormalVectorRC(ByVal v As Vector2D) As Vector2D
        Return Vec(v.amtY, -v.amtX)
    End Function

    ' ---------- angles ----------

    ''' <summary>
    ''' Direction angle of p1→p2 from the +x axis, radians in [0, 2π); 0 when p1 = p2.
    ''' </summary>
    Public Function SegAngfrmOrgn(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        If x1 = x2 AndAlso y1 = y2 Then Return 0
        Dim a = Math.Atan2(y2 - y1, x2 - x1)
        If a < 0 Then a += 2 * Math.PI
        If a >= 2 * Math.PI Then a = 0
        Return a
    End Function

    ''' <summary>
    ''' Direction angle of p3→p4 minus that of p1→p2, radians in (−2π, 2π); 0 when either has zero length.
    ''' </summary>
    Public Function SegAngle(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                             ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double
        If (x1 = x2 AndAlso y1 = y2) OrElse (x3 = x4 AndAlso y3 = y4) Then Return 0
        Return SegAngfrmOrgn(x3, y3, x4, y4) - SegAngfrmOrgn(x1, y1, x2, y2)
    End Function

    ''' <summary>
    ''' Radians to degrees, r·180/π, not normalised.
    ''' </summary>
    Public Function RadToDeg(ByVal r As Double) As Double
        Return r * 180 / Math.PI
    End Function

    ' ---------- parallel, collinear and on-segment tests ----------

    ''' <summary>
    ''' Lines p1p2 and p3p4 are parallel in either direction (a zero-length line counts as parallel).
    ''' </summary>
    Public Function JdgParallel(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        Dim l1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2), l2 = Math.Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
        Return Math.Abs(Cross(x2 - x1, y2 - y1, x4 - x3, y4 - y3)) <= EPS_PAR * l1 * l2
    End Function

    ''' <summary>
    ''' Same test as JdgParallel: parallel in either direction.
    ''' </summary>
    Public Function JdgParallelL(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                 ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        Return JdgParallel(x1, y1, x2, y2, x3, y3, x4, y4)
    End Function

    ''' <summary>
    ''' The wall line p1p2 lies level with (is parallel to) the outline edge p3p4, either direction.
    ''' </summary>
    Public Function JdgLineHolizon(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                   ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Boolean
        Return JdgParallel(x1, y1, x2, y2, x3, y3, x4, y4)
    End Function

    ''' <summary>
    ''' (px, py) lies on segment p1p2, ends included, within 0.001.
    ''' </summary>
    Public Function JdgLineSegPointL(ByVal px As Double, ByVal py As Double, ByVal x1 As Double, ByVal y1 As Double,
                                     ByVal x2 As Double, ByVal y2 As Double) As Boolean
        Return OnSegment(px, py, x1, y1, x2, y2, EPS_LEN)
    End Function

    ''' <summary>
    ''' Segment a lies on segment b: both ends of a within 0.1 of b.
    ''' </summary>
    Public Function JdgLineIncruding(ByVal ax1 As Double, ByVal ay1 As Double, ByVal ax2 As Double, ByVal ay2 As Double,
                                     ByVal bx1 As Double, ByVal by1 As Double, ByVal bx2 As Double, ByVal by2 As Double) As Boolean
        Return OnSegment(ax1, ay1, bx1, by1, bx2, by2, EPS_COL) AndAlso OnSegment(ax2, ay2, bx1, by1, bx2, by2, EPS_COL)
    End Function

    ''' <summary>
    ''' Segments a and b are collinear (b's ends within 0.1 of a's line) and overlap; ends meeting within 0.1 count.
    ''' </summary>
    Public Function JdgLineIncrudingL(ByVal ax1 As Double, ByVal ay1 As Double, ByVal ax2 As Double, ByVal ay2 As Double,
                                      ByVal bx1 As Double, ByVal by1 As Double, ByVal bx2 As Double, ByVal by2 As Double) As Boolean
        If Not JdgParallel(ax1, ay1, ax2, ay2, bx1, by1, bx2, by2) Then Return False
        If LineSegDst(bx1, by1, ax1, ay1, ax2, ay2) > EPS_COL OrElse LineSegDst(bx2, by2, ax1, ay1, ax2, ay2) > EPS_COL Then Return False
        Dim u = Unit(ax2 - ax1, ay2 - ay1)
        Dim la = Math.Sqrt((ax2 - ax1) ^ 2 + (ay2 - ay1) ^ 2)
        Dim t1 = (bx1 - ax1) * u.amtX + (by1 - ay1) * u.amtY, t2 = (bx2 - ax1) * u.amtX + (by2 - ay1) * u.amtY
        Return Math.Max(t1, t2) >= -EPS_COL AndAlso Math.Min(t1, t2) <= la + EPS_COL
    End Function

    ''' <summary>
    ''' Union of two collinear segments as {x1, y1, x2, y2}: the two outermost of the four ends,
    ''' ordered along a's direction (b's when a has zero length).
    ''' </summary>
    Public Function LineConect(ByVal ax1 As Double, ByVal ay1 As Double, ByVal ax2 As Double, ByVal ay2 As Double,
                               ByVal bx1 As Double, ByVal by1 As Double, ByVal bx2 As Double, ByVal by2 As Double) As Double()
        Dim u = Unit(ax2 - ax1, ay2 - ay1)
        If u.amtX = 0 AndAlso u.amtY = 0 Then u = Unit(bx2 - bx1, by2 - by1)
        Dim xs = {ax1, ax2, bx1, bx2}, ys = {ay1, ay2, by1, by2}
        Dim iMin = 0, iMax = 0, tMin = 0.0, tMax = 0.0
        For i = 1 To 3
            Dim t = (xs(i) - ax1) * u.amtX + (ys(i) - ay1) * u.amtY
            If t < tMin Then tMin = t : iMin = i
            If t > tMax Then tMax = t : iMax = i
        Next
        Return New Double() {xs(iMin), ys(iMin), xs(iMax), ys(iMax)}
    End Function

    ' ---------- outline polygon ----------

    ''' <summary>
    ''' Sizes BoundX1, BoundY1, BoundX2, BoundY2 to indices 0..lastIndex (cleared).
    ''' </summary>
    Public Shared Sub LineBoundary(ByVal lastIndex As Integer)
        ReDim BoundX1(lastIndex), BoundY1(lastIndex), BoundX2(lastIndex), BoundY2(lastIndex)
    End Sub

    ''' <summary>
    ''' (x, y) lies strictly inside the polygon of the Bound edges (even-odd rule). False on an edge
    ''' (within 0.001) or when the arrays are Nothing.
    ''' </summary>
    Public Function JdgPntInPoly2(ByVal x As Double, ByVal y As Double) As Boolean
        ' LineBoundary sizes the four arrays together.
        If BoundX1 Is Nothing Then Return False
        Dim inside = False
        For i = 0 To UBound(BoundX1)
            Dim x1 = BoundX1(i), y1 = BoundY1(i), x2 = BoundX2(i), y2 = BoundY2(i)
            If OnSegment(x, y, x1, y1, x2, y2, EPS_LEN) Then Return False
            If (y1 > y) <> (y2 > y) AndAlso x < x1 + (y - y1) * (x2 - x1) / (y2 - y1) Then inside = Not inside
        Next
        Return inside
    End Function

    ' ---------- misc ----------

    ''' <summary>
    ''' Most frequent value; on a tie the one met first in the list; 0 for an empty list.
    ''' </summary>
    Public Function GetMode(ByVal values As List(Of Integer)) As Integer
        If values Is Nothing OrElse values.Count = 0 Then Return 0
        Dim counts As New Dictionary(Of Integer, Integer)
        For Each v In values
            counts(v) = If(counts.ContainsKey(v), counts(v), 0) + 1
        Next
        Dim best = values(0)
        For Each v In values
            If counts(v) > counts(best) Then best = v
        Next
        Return best
    End Function

End Class

Option Strict Off
Option Explicit On

''' <summary>
''' Finds the rooms from the wall centre lines left in Hairetsu.EachLine (after WallMake1D and
''' LineMaxVector). The lines are split where they cross and where an end lies on another line,
''' points closer than PntTol become one, dangling chains are dropped and the faces of the plan
''' are traced. Each bounded face is a room. Fills stSitsu, stYukou and stWholeSum.
''' </summary>
Public Class SitsuWork
    ''' <summary>Points closer than this are one point, and an end this close to a line lies on it.</summary>
    Private Const PntTol As Double = 1.0

    ''' <summary>One traced face: vertices in walking order with their node numbers, the wall
    ''' thickness of the edge leaving each vertex, the signed area (positive for a bounded face,
    ''' which runs anticlockwise) and the centroid.</summary>
    Private Class FaceLoop
        Public Pts() As Hairetsu.Point
        Public Wid() As Double
        Public Area As Double
        Public Focus As Hairetsu.Point
        Public Ids() As Integer
    End Class

    ' The plan graph. Edge e joins EdA(e) and EdB(e); half-edge 2e runs A to B, 2e + 1 back.
    Private NdX As New List(Of Double)
    Private NdY As New List(Of Double)
    Private EdA As New List(Of Integer)
    Private EdB As New List(Of Integer)
    Private EdW As New List(Of Double)
    ''' <summary>The pieces BuildGraph cuts the centre lines into, each with the Cood of its line.</summary>
    Public ReadOnly Pieces As New List(Of Hairetsu.EACH_LINE)

    ''' <summary>
    ''' Computes the rooms and the outline. stSitsu and stYukou are in the same order (rooms sorted
    ''' by the x, then the y, of their focus point) and are empty arrays when there is no room.
    ''' stWholeSum.PolyLine is the outer boundary of the largest connected plan, anticlockwise (y
    ''' up), starting at its lowest-x then lowest-y vertex, not closed (edge 0 is last to first),
    ''' with its corners and the points where inner walls meet it. It is Nothing when no wall
    ''' closes a loop.
    ''' </summary>
    Public Sub SitsuMake()
        BuildGraph()
        DropDangling()
        Dim rooms As New List(Of FaceLoop)
        Dim outer As FaceLoop = Nothing
        For Each f In TraceFaces()
            If f.Area > PntTol Then
                rooms.Add(f)
            ElseIf f.Area < -PntTol AndAlso (outer Is Nothing OrElse f.Area < outer.Area) Then
                ' Each connected plan has one outer face, walked clockwise; keep the largest.
                outer = f
            End If
        Next
        rooms.Sort(Function(a, b) If(a.Focus.ptX <> b.Focus.ptX, a.Focus.ptX.CompareTo(b.Focus.ptX), a.Focus.ptY.CompareTo(b.Focus.ptY)))

        Dim n As Integer = rooms.Count
        Dim sitsu(n - 1) As Hairetsu.SITSU
        Dim yukou(n - 1) As Hairetsu.SITSU
        For i = 0 To n - 1
            sitsu(i).Area = rooms(i).Area
            sitsu(i).YukouArea = Math.Max(0, SignedArea(InnerOffset(rooms(i))))
            sitsu(i).FocusPnt = rooms(i).Focus
            sitsu(i).SitsuName = ""
            For j = 0 To n - 1
                If j <> i AndAlso LiesWithin(rooms(i), rooms(j)) Then sitsu(i).Iland = 1
            Next
            yukou(i).Area = sitsu(i).YukouArea
            yukou(i).FocusPnt = rooms(i).Focus
        Next

        ' A text belongs to the smallest room whose loop holds it, so a name inside an island
        ' room does not also name the room around it. Each room keeps its first text.
        If Hairetsu.stEnterMojiH IsNot Nothing Then
            For Each t In Hairetsu.stEnterMojiH
                Dim txt As String = If(t.Moji.EchMoji, "")
                If txt = "" Then Continue For
                Dim best As Integer = -1
                For i = 0 To n - 1
                    If PntInPoly(t.Moji.ptX, t.Moji.ptY, rooms(i).Pts) AndAlso (best < 0 OrElse rooms(i).Area < rooms(best).Area) Then best = i
                Next
                If best >= 0 AndAlso sitsu(best).SitsuName = "" Then
                    sitsu(best).SitsuName = txt
                    sitsu(best).StsNmPnt.ptX = t.Moji.ptX
                    sitsu(best).StsNmPnt.ptY = t.Moji.ptY
                End If
            Next
        End If
        Hairetsu.stSitsu = sitsu
        Hairetsu.stYukou = yukou

        Hairetsu.stWholeSum = New Hairetsu.WHOLE_SUM
        If outer IsNot Nothing Then
            Dim k As Integer = outer.Pts.Length
            Dim first As Integer = 0
            For i = 1 To k - 1
                Dim p = outer.Pts(i), q = outer.Pts(first)
                If p.ptX < q.ptX OrElse (p.ptX = q.ptX AndAlso p.ptY < q.ptY) Then first = i
            Next
            Dim deg = Degrees()
            ' The outer face runs clockwise; walk it backwards from the first vertex. A point where
            ' a wall meets the outline is kept; a mere joint inside a straight run is not.
            Dim poly As New List(Of Hairetsu.Point)
            For i = 0 To k - 1
                Dim a = outer.Pts((first - i + 1 + k) Mod k), b = outer.Pts((first - i + k) Mod k), c = outer.Pts((first - i - 1 + 2 * k) Mod k)
                Dim cr = (b.ptX - a.ptX) * (c.ptY - b.ptY) - (b.ptY - a.ptY) * (c.ptX - b.ptX)
                Dim dt = (b.ptX - a.ptX) * (c.ptX - b.ptX) + (b.ptY - a.ptY) * (c.ptY - b.ptY)
                If deg(outer.Ids((first - i + k) Mod k)) > 2 OrElse Math.Abs(cr) > 0.000000001 * Dist(a, b) * Dist(b, c) OrElse dt <= 0 Then poly.Add(b)
            Next
            Hairetsu.stWholeSum.PolyLine = poly.ToArray()
            Hairetsu.stWholeSum.FocusPnt = Centroid(Hairetsu.stWholeSum.PolyLine)
        End If
    End Sub

#Region "plan graph"
    ''' <summary>Splits every non-zero line at crossings and at ends of other lines lying on it,
    ''' and stores the pieces as edges between merged points. A repeated piece keeps the larger
    ''' wall thickness.</summary>
    Private Sub BuildGraph()
        NdX.Clear() : NdY.Clear() : EdA.Clear() : EdB.Clear() : EdW.Clear() : Pieces.Clear()
        Dim segs As New List(Of Hairetsu.EACH_LINE)
        If Hairetsu.EachLine IsNot Nothing Then
            For Each e In Hairetsu.EachLine
                If Dist(e.ItWall.StPoint, e.ItWall.EnPoint) > 0 Then segs.Add(e)
            Next
        End If
        Dim known As New Dictionary(Of String, Integer)
        For i = 0 To segs.Count - 1
            Dim a = segs(i).ItWall.StPoint, b = segs(i).ItWall.EnPoint
            Dim rx = b.ptX - a.ptX, ry = b.ptY - a.ptY, len = Math.Sqrt(rx * rx + ry * ry)
            Dim ts As New List(Of Double) From {0.0, 1.0}
            For j = 0 To segs.Count - 1
                If j = i Then Continue For
                Dim c = segs(j).ItWall.StPoint, d = segs(j).ItWall.EnPoint
                For Each p In {c, d}
                    Dim t = Project(p, a, b)
                    If t >= 0 AndAlso t <= 1 AndAlso Dist(p, At(a, b, t)) < PntTol Then ts.Add(t)
                Next
                Dim sx = d.ptX - c.ptX, sy = d.ptY - c.ptY, lenJ = Math.Sqrt(sx * sx + sy * sy)
                Dim den = rx * sy - ry * sx
                If Math.Abs(den) > 0.000000001 * len * lenJ Then
                    Dim t = ((c.ptX - a.ptX) * sy - (c.ptY - a.ptY) * sx) / den
                    Dim u = ((c.ptX - a.ptX) * ry - (c.ptY - a.ptY) * rx) / den
                    If t > -PntTol / len AndAlso t < 1 + PntTol / len AndAlso u > -PntTol / lenJ AndAlso u < 1 + PntTol / lenJ Then
                        ts.Add(Math.Min(1, Math.Max(0, t)))
                    End If
                End If
            Next
            ts.Sort()
            Dim prev As Integer = NodeAt(a)
            For Each t In ts
                Dim nd = NodeAt(At(a, b, t))
                If nd <> prev Then
                    Pieces.Add(New Hairetsu.EACH_LINE With {.ItWall = New Hairetsu.Line With {.StPoint = Node(prev), .EnPoint = Node(nd)}, .Cood = segs(i).Cood})
                    Dim key = Math.Min(nd, prev) & "_" & Math.Max(nd, prev)
                    If known.ContainsKey(key) Then
                        EdW(known(key)) = Math.Max(EdW(known(key)), segs(i).WallWide)
                    Else
                        known(key) = EdA.Count
                        EdA.Add(prev) : EdB.Add(nd) : EdW.Add(segs(i).WallWide)
                    End If
                    prev = nd
                End If
            Next
        Next
    End Sub

    ''' <summary>Returns the index of the stored point closer than PntTol to p, adding p if none.</summary>
    Private Function NodeAt(p As Hairetsu.Point) As Integer
        For i = 0 To NdX.Count - 1
            If (NdX(i) - p.ptX) ^ 2 + (NdY(i) - p.ptY) ^ 2 < PntTol * PntTol Then Return i
        Next
        NdX.Add(p.ptX) : NdY.Add(p.ptY)
        Return NdX.Count - 1
    End Function

    ''' <summary>Removes, until none is left, every edge with an end that no other edge uses.</summary>
    Private Sub DropDangling()
        Dim changed As Boolean = True
        Do While changed
            changed = False
            Dim deg = Degrees()
            For e = EdA.Count - 1 To 0 Step -1
                If deg(EdA(e)) < 2 OrElse deg(EdB(e)) < 2 Then
                    EdA.RemoveAt(e) : EdB.RemoveAt(e) : EdW.RemoveAt(e)
                    changed = True
                End If
            Next
        Loop
    End Sub

    ''' <summary>The number of edges at each point.</summary>
    Private Function Degrees() As Integer()
        Dim deg(NdX.Count - 1) As Integer
        For e = 0 To EdA.Count - 1
            deg(EdA(e)) += 1 : deg(EdB(e)) += 1
        Next
        Return deg
    End Function

    ''' <summary>Walks every half-edge once, turning at each point to the next edge clockwise from
    ''' the one it came along, so each face lies on the left of its walk.</summary>
    Private Function TraceFaces() As List(Of FaceLoop)
        Dim faces As New List(Of FaceLoop)
        Dim hCnt As Integer = EdA.Count * 2
        Dim outs(NdX.Count - 1) As List(Of Integer)
        For v = 0 To NdX.Count - 1
            outs(v) = New List(Of Integer)
        Next
        For h = 0 To hCnt - 1
            outs(HFrom(h)).Add(h)
        Next
        Dim pos(hCnt - 1) As Integer
        For v = 0 To NdX.Count - 1
            outs(v).Sort(Function(p, q) HAngle(p).CompareTo(HAngle(q)))
            For k = 0 To outs(v).Count - 1
                pos(outs(v)(k)) = k
            Next
        Next
        Dim seen(hCnt - 1) As Boolean
        For h0 = 0 To hCnt - 1
            If seen(h0) Then Continue For
            Dim pts As New List(Of Hairetsu.Point)
            Dim wid As New List(Of Double)
            Dim ids As New List(Of Integer)
            Dim h As Integer = h0
            Do
                seen(h) = True
                pts.Add(Node(HFrom(h)))
                wid.Add(EdW(h \ 2))
                ids.Add(HFrom(h))
                Dim v = HFrom(h Xor 1)
                Dim k As Integer = pos(h Xor 1) - 1
                If k < 0 Then k = outs(v).Count - 1
                h = outs(v)(k)
            Loop Until h = h0
            Dim f As New FaceLoop With {.Pts = pts.ToArray(), .Wid = wid.ToArray(), .Ids = ids.ToArray()}
            f.Area = SignedArea(f.Pts)
            f.Focus = Centroid(f.Pts)
            faces.Add(f)
        Next
        Return faces
    End Function

    Private Function HFrom(h As Integer) As Integer
        Return If(h Mod 2 = 0, EdA(h \ 2), EdB(h \ 2))
    End Function

    Private Function HAngle(h As Integer) As Double
        Dim a = HFrom(h), b = HFrom(h Xor 1)
        Return Math.Atan2(NdY(b) - NdY(a), NdX(b) - NdX(a))
    End Function

    Private Function Node(i As Integer) As Hairetsu.Point
        Return New Hairetsu.Point With {.ptX = NdX(i), .ptY = NdY(i)}
    End Function
#End Region

#Region "geometry"
    ''' <summary>Moves each edge of an anticlockwise loop inward by half its wall thickness and
    ''' joins consecutive moved edges at their crossing. Where two edges run on in one line with
    ''' different thicknesses, both moved ends are kept as a step.</summary>
    Private Function InnerOffset(f As FaceLoop) As Hairetsu.Point()
        Dim n As Integer = f.Pts.Length
        Dim res As New List(Of Hairetsu.Point)
        For i = 0 To n - 1
            Dim ip As Integer = (i + n - 1) Mod n
            Dim a = f.Pts(ip), b = f.Pts(i), c = f.Pts((i + 1) Mod n)
            Dim l1 = Dist(a, b), l2 = Dist(b, c)
            Dim u1x = (b.ptX - a.ptX) / l1, u1y = (b.ptY - a.ptY) / l1
            Dim u2x = (c.ptX - b.ptX) / l2, u2y = (c.ptY - b.ptY) / l2
            ' The left normal of (ux, uy) is (-uy, ux).
            Dim q1 As New Hairetsu.Point With {.ptX = b.ptX - u1y * f.Wid(ip) / 2, .ptY = b.ptY + u1x * f.Wid(ip) / 2}
            Dim q2 As New Hairetsu.Point With {.ptX = b.ptX - u2y * f.Wid(i) / 2, .ptY = b.ptY + u2x * f.Wid(i) / 2}
            Dim cr = u1x * u2y - u1y * u2x
            If Math.Abs(cr) < 0.000000001 Then
                res.Add(q1)
                If Dist(q1, q2) > 0.000001 Then res.Add(q2)
            Else
                Dim s = ((q2.ptX - q1.ptX) * u2y - (q2.ptY - q1.ptY) * u2x) / cr
                res.Add(New Hairetsu.Point With {.ptX = q1.ptX + s * u1x, .ptY = q1.ptY + s * u1y})
            End If
        Next
        Return res.ToArray()
    End Function

    ''' <summary>True when every vertex of inner is inside or on the loop of outer and at least one
    ''' is strictly inside, so rooms that only share walls do not count.</summary>
    Private Function LiesWithin(inner As FaceLoop, outer As FaceLoop) As Boolean
        Dim strict As Boolean = False
        For Each p In inner.Pts
            If OnLoop(p, outer.Pts) Then Continue For
            If Not PntInPoly(p.ptX, p.ptY, outer.Pts) Then Return False
            strict = True
        Next
        Return strict
    End Function

    Private Function OnLoop(p As Hairetsu.Point, pts() As Hairetsu.Point) As Boolean
        For i = 0 To pts.Length - 1
            Dim a = pts(i), b = pts((i + 1) Mod pts.Length)
            Dim t = Math.Min(1, Math.Max(0, Project(p, a, b)))
            If Dist(p, At(a, b, t)) < PntTol Then Return True
        Next
        Return False
    End Function

    ''' <summary>Even-odd ray test.</summary>
    Private Function PntInPoly(x As Double, y As Double, pts() As Hairetsu.Point) As Boolean
        Dim inside As Boolean = False
        Dim j As Integer = pts.Length - 1
        For i = 0 To pts.Length - 1
            If (pts(i).ptY > y) <> (pts(j).ptY > y) AndAlso
               x < pts(j).ptX + (pts(i).ptX - pts(j).ptX) * (y - pts(j).ptY) / (pts(i).ptY - pts(j).ptY) Then inside = Not inside
            j = i
        Next
        Return inside
    End Function

    ''' <summary>Shoelace area, positive for an anticlockwise loop with y up.</summary>
    Private Function SignedArea(pts() As Hairetsu.Point) As Double
        Dim s As Double = 0
        For i = 0 To pts.Length - 1
            Dim a = pts(i), b = pts((i + 1) Mod pts.Length)
            s += a.ptX * b.ptY - b.ptX * a.ptY
        Next
        Return s / 2
    End Function

    ''' <summary>Area centroid of the loop.</summary>
    Private Function Centroid(pts() As Hairetsu.Point) As Hairetsu.Point
        Dim c As New Hairetsu.Point
        For i = 0 To pts.Length - 1
            Dim a = pts(i), b = pts((i + 1) Mod pts.Length)
            Dim w = a.ptX * b.ptY - b.ptX * a.ptY
            c.ptX += (a.ptX + b.ptX) * w
            c.ptY += (a.ptY + b.ptY) * w
        Next
        Dim div = 6 * SignedArea(pts)
        c.ptX /= div : c.ptY /= div
        Return c
    End Function

    ''' <summary>Parameter of the foot of p on the line a-b (0 at a, 1 at b).</summary>
    Private Function Project(p As Hairetsu.Point, a As Hairetsu.Point, b As Hairetsu.Point) As Double
        Dim rx = b.ptX - a.ptX, ry = b.ptY - a.ptY
        Return ((p.ptX - a.ptX) * rx + (p.ptY - a.ptY) * ry) / (rx * rx + ry * ry)
    End Function

    Private Function At(a As Hairetsu.Point, b As Hairetsu.Point, t As Double) As Hairetsu.Point
        Return New Hairetsu.Point With {.ptX = a.ptX + (b.ptX - a.ptX) * t, .ptY = a.ptY + (b.ptY - a.ptY) * t}
    End Function

    Private Function Dist(a As Hairetsu.Point, b As Hairetsu.Point) As Double
        Return Math.Sqrt((a.ptX - b.ptX) ^ 2 + (a.ptY - b.ptY) ^ 2)
    End Function
#End Region
End Class

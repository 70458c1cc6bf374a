
''' <summary>
''' Rules of Calculation2D that the wall, opening, column and dimension jobs rest on.
''' </summary>
Public Class GeometryTests

    Private ReadOnly Cal As New Calculation2D

    ''' <summary>
    ''' JdgLineIntSec needs a proper crossing; JdgLineIntSec2 also counts touching.
    ''' </summary>
    <Fact>
    Public Sub CrossingVersusTouching()
        Assert.True(Cal.JdgLineIntSec(0, 0, 10, 10, 0, 10, 10, 0))
        Assert.True(Cal.JdgLineIntSec2(0, 0, 10, 10, 0, 10, 10, 0))
        ' T-junction: the stem ends on the bar.
        Assert.False(Cal.JdgLineIntSec(0, 0, 10, 0, 5, 0, 5, 8))
        Assert.True(Cal.JdgLineIntSec2(0, 0, 10, 0, 5, 0, 5, 8))
        Assert.False(Cal.JdgLineIntSec(5, 0, 5, 8, 0, 0, 10, 0))
        Assert.True(Cal.JdgLineIntSec2(5, 0, 5, 8, 0, 0, 10, 0))
        ' Parallel, collinear end to end, zero-length: never.
        Assert.False(Cal.JdgLineIntSec2(0, 0, 10, 0, 0, 1, 10, 1))
        Assert.False(Cal.JdgLineIntSec2(0, 0, 10, 0, 10, 0, 20, 0))
        Assert.False(Cal.JdgLineIntSec(0, 0, 10, 0, 10, 0, 20, 0))
        Assert.False(Cal.JdgLineIntSec2(0, 0, 0, 0, 0, 0, 0, 0))
        Assert.False(Cal.JdgLineIntSec2(5, 0, 5, 0, 0, 0, 10, 0))
    End Sub

    ''' <summary>
    ''' LineIntSec and LineSegDst work on the infinite lines, past the segment ends.
    ''' </summary>
    <Fact>
    Public Sub IntersectionAndDistanceOnInfiniteLines()
        Dim p = Cal.LineIntSec(0, 0, 1, 0, 5, 1, 5, 2)
        Assert.Equal(2, p.Length)
        Assert.Equal(5.0, p(0), 9)
        Assert.Equal(0.0, p(1), 9)
        Dim q = Cal.LineIntSec(0, 0, 1, 0, 0, 1, 1, 1)
        Assert.True(Double.IsPositiveInfinity(q(0)) AndAlso Double.IsPositiveInfinity(q(1)))
        Assert.Equal(3.0, Cal.LineSegDst(100, -3, 0, 0, 1, 0), 9)
        Assert.Equal(3.0, Cal.LineSegDst(100, -3, 1, 0, 0, 0), 9)
        Dim f = Cal.NormalPntToSegLineC(100, -3, 0, 0, 1, 0)
        Assert.Equal(100.0, f.ptX, 9)
    End Sub

    ''' <summary>
    ''' Left offset, left normal and PntFrmVecDrctn = -1 all name the same side (y up).
    ''' </summary>
    <Fact>
    Public Sub LeftRightAgree()
        Dim l = Cal.VecParaMoveLeft(1, 2, 4, 6, 5)
        Assert.Equal(4, l.Length)
        Dim n = Cal.NormalVectorLC(Cal.AxisToUnitC(1, 2, 4, 6))
        Assert.Equal(1 + 5 * n.amtX, l(0), 9)
        Assert.Equal(6 + 5 * n.amtY, l(3), 9)
        Assert.Equal(-1, Cal.PntFrmVecDrctn(l(0), l(1), 1, 2, 4, 6))
        Dim r = Cal.VecParaMoveRight(1, 2, 4, 6, 5)
        Assert.Equal(1, Cal.PntFrmVecDrctn(r(2), r(3), 1, 2, 4, 6))
        Assert.Equal(0, Cal.PntFrmVecDrctn(7, 10, 1, 2, 4, 6))
        ' Left of +x is +y.
        Assert.Equal(-1, Cal.PntFrmVecDrctn(0, 1, 0, 0, 1, 0))
        ' The C forms offset the stored line without moving it.
        Cal.MakeLine(1, 2, 4, 6)
        Cal.VecParaMoveRightC(5)
        Dim c = Cal.VecParaMoveRightC(5)
        Assert.Equal(r(0), c.StPoint.ptX, 9)
        Assert.Equal(r(3), c.EnPoint.ptY, 9)
        Assert.Equal(l(1), Cal.VecParaMoveLeftC(5).StPoint.ptY, 9)
    End Sub

    ''' <summary>
    ''' JdgPntInPoly2 reads the Bound edges, in any order and direction.
    ''' </summary>
    <Fact>
    Public Sub PointInBoundPolygon()
        Calculation2D.BoundX1 = Nothing
        Assert.False(Cal.JdgPntInPoly2(5, 5))
        Calculation2D.LineBoundary(3)
        Assert.Equal(3, UBound(Calculation2D.BoundX1))
        Dim e = {{0, 0, 10, 0}, {10, 10, 10, 0}, {0, 10, 10, 10}, {0, 10, 0, 0}}
        For i = 0 To 3
            Calculation2D.BoundX1(i) = e(i, 0) : Calculation2D.BoundY1(i) = e(i, 1)
            Calculation2D.BoundX2(i) = e(i, 2) : Calculation2D.BoundY2(i) = e(i, 3)
        Next
        Assert.True(Cal.JdgPntInPoly2(5, 5))
        Assert.True(Cal.JdgPntInPoly2(9.9, 0.1))
        Assert.False(Cal.JdgPntInPoly2(15, 5))
        Assert.False(Cal.JdgPntInPoly2(-5, 10))
        Assert.False(Cal.JdgPntInPoly2(0, 5))
    End Sub

    ''' <summary>
    ''' GetMode: most frequent value, first on a tie, 0 when empty.
    ''' </summary>
    <Fact>
    Public Sub GetModeTakesMostFrequent()
        Assert.Equal(7000, Cal.GetMode(New List(Of Integer) From {8200, 7000, 7000}))
        Assert.Equal(5, Cal.GetMode(New List(Of Integer) From {5, 5, 3, 3}))
        Assert.Equal(0, Cal.GetMode(New List(Of Integer)))
    End Sub

End Class

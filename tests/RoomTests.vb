
''' <summary>
''' Rooms, areas, names and the outline that SitsuWork finds from wall centre lines.
''' </summary>
Public Class RoomTests

    ''' <summary>Resets the room state and fills EachLine with the lines (x1, y1, x2, y2, ...),
    ''' all 150 thick, plus one all-zero slot as LineMaxVector may leave.</summary>
    Private Shared Sub Plan(ParamArray c() As Double)
        Hairetsu.stEnterMojiH = Nothing
        Hairetsu.stSitsu = Nothing
        Hairetsu.stYukou = Nothing
        Hairetsu.stWholeSum = New Hairetsu.WHOLE_SUM
        ReDim Hairetsu.EachLine(c.Length \ 4)
        For i = 0 To c.Length \ 4 - 1
            Hairetsu.EachLine(i).ItWall.StPoint.ptX = c(4 * i)
            Hairetsu.EachLine(i).ItWall.StPoint.ptY = c(4 * i + 1)
            Hairetsu.EachLine(i).ItWall.EnPoint.ptX = c(4 * i + 2)
            Hairetsu.EachLine(i).ItWall.EnPoint.ptY = c(4 * i + 3)
            Hairetsu.EachLine(i).WallWide = 150
        Next
    End Sub

    ''' <summary>6000 x 4000 split by a wall at x = 3000, which meets the outer walls in T-junctions.</summary>
    Private Shared Sub TwoRooms()
        Plan(0, 0, 6000, 0, 6000, 0, 6000, 4000, 6000, 4000, 0, 4000, 0, 4000, 0, 0, 3000, 0, 3000, 4000)
    End Sub

    <Fact>
    Public Sub TwoRoomsGiveAreasAndOutline()
        TwoRooms()
        Call New SitsuWork().SitsuMake()

        Assert.Equal(2, Hairetsu.stSitsu.Length)
        For i = 0 To 1
            Dim r = Hairetsu.stSitsu(i)
            Assert.Equal(12000000.0, r.Area, 3)
            ' Inside the wall faces: (3000 - 75 - 75) x (4000 - 75 - 75).
            Assert.Equal(2850.0 * 3850.0, r.YukouArea, 3)
            Assert.Equal(r.YukouArea, Hairetsu.stYukou(i).Area, 3)
            Assert.Equal(1500.0 + 3000 * i, r.FocusPnt.ptX, 6)
            Assert.Equal(2000.0, r.FocusPnt.ptY, 6)
            Assert.Equal(0, r.Iland)
            Assert.Equal("", r.SitsuName)
        Next
        ' Anticlockwise from the lowest-left corner, not closed, keeping the T-junction points.
        Dim poly = String.Join(" ", Hairetsu.stWholeSum.PolyLine.Select(Function(p) p.ptX & "," & p.ptY))
        Assert.Equal("0,0 3000,0 6000,0 6000,4000 3000,4000 0,4000", poly)
        Assert.Equal(3000.0, Hairetsu.stWholeSum.FocusPnt.ptX, 6)
        Assert.Equal(2000.0, Hairetsu.stWholeSum.FocusPnt.ptY, 6)
    End Sub

    <Fact>
    Public Sub TextInsideRoomBecomesItsName()
        TwoRooms()
        ReDim Hairetsu.stEnterMojiH(1)
        Hairetsu.stEnterMojiH(0).Moji = New Hairetsu.MOJI_INFO With {.ptX = 7000, .ptY = 1000, .EchMoji = "OUT"}
        Hairetsu.stEnterMojiH(1).Moji = New Hairetsu.MOJI_INFO With {.ptX = 4000, .ptY = 3000, .EchMoji = "LDK"}
        Call New SitsuWork().SitsuMake()

        Assert.Equal("", Hairetsu.stSitsu(0).SitsuName)
        Assert.Equal("LDK", Hairetsu.stSitsu(1).SitsuName)
        Assert.Equal(4000.0, Hairetsu.stSitsu(1).StsNmPnt.ptX)
        Assert.Equal(3000.0, Hairetsu.stSitsu(1).StsNmPnt.ptY)
    End Sub

    ''' <summary>Outer walls crossing 300 past each corner (split, ends dropped) around a
    ''' free-standing 1000 x 1000 room, which is an island.</summary>
    <Fact>
    Public Sub OvershootsDroppedAndIslandMarked()
        Plan(-300, 0, 6300, 0, 6000, -300, 6000, 4300, 6300, 4000, -300, 4000, 0, 4300, 0, -300,
             2000, 1500, 3000, 1500, 3000, 1500, 3000, 2500, 3000, 2500, 2000, 2500, 2000, 2500, 2000, 1500)
        Call New SitsuWork().SitsuMake()

        Assert.Equal(2, Hairetsu.stSitsu.Length)
        Dim big = Hairetsu.stSitsu.Single(Function(r) r.Area > 2000000.0)
        Dim isle = Hairetsu.stSitsu.Single(Function(r) r.Area < 2000000.0)
        Assert.Equal(24000000.0, big.Area, 3)
        Assert.Equal(0, big.Iland)
        Assert.Equal(1000000.0, isle.Area, 3)
        Assert.Equal(1, isle.Iland)
        Assert.Equal(4, Hairetsu.stWholeSum.PolyLine.Length)
    End Sub
End Class

''' <summary>
''' Room labels through the start, and Form13's buttons.
''' </summary>
Public Class RoomLabelTests

    ''' <summary>The example plan: two rooms, a name text in the left one.</summary>
    Private Const TwoRoomFile As String = TestRun.Header & TestRun.Rectangle & " 3000 0 3000 4000" & vbLf & "ch 1200 2000 1 0 ""LDK" & vbLf

    <Fact>
    Public Sub AreasNamesAndEffectiveAreasAreWritten()
        Using t As New TestRun
            Dim Out = t.Run(TwoRoomFile, "ReplaceSquareFlag=True", "YukouFlag=True", "ReplaceSitsuNameFlag=True")
            Dim Labels = Out.Where(Function(s) s.StartsWith("ch ")).Select(Function(s) s.Substring(s.IndexOf(""""c) + 1))
            Assert.Equal(New String() {"12.00㎡", "12.00㎡", "(10.97㎡)", "(10.97㎡)", "LDK", ""}, Labels)
            ' Text type 0 keeps the file's cn3.
            Assert.Equal("cn3", Out(6))
            ' A sized text type after the last text is read without a text to hold it.
            Assert.Contains(t.Run(TwoRoomFile & "cn0 5 5 0 1" & vbLf, "ReplaceSitsuNameFlag=True"), Function(s) s.EndsWith("""LDK"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletePromptAnsweredYesWritesHd()
        Using t As New TestRun
            t.Answer = DialogResult.Yes
            Dim Out = t.Run(TwoRoomFile, "DleatFlag=True")
            Assert.Equal(New String() {"消去確認"}, t.Captions)
            Assert.Equal(New String() {"hd", "#"}, Out.Skip(Out.Length - 2))
        End Using
    End Sub

    <Fact>
    Public Sub Form13ExcludeAndConfirmChangeTotal()
        Using t As New TestRun, NewForm13 As New Form13
            ReDim Hairetsu.stSitsu(1)
            Hairetsu.stSitsu(0).Area = 12000000.0
            Hairetsu.stSitsu(1).Area = 6000000.0
            NewForm13.Show()
            Dim List = CType(NewForm13.Controls.Find("ListBox1", True)(0), ListBox)
            Dim Exclude = CType(NewForm13.Controls.Find("Button1", True)(0), Button)
            Exclude.PerformClick()
            Assert.Equal(New String() {"注意"}, t.Captions)
            List.SelectedIndex = 0
            Exclude.PerformClick()
            CType(NewForm13.Controls.Find("Button2", True)(0), Button).PerformClick()
            Assert.Equal(6000000.0, Hairetsu.TotalSq)
            Assert.Equal("1 : 0㎡", List.Items(0))
        End Using
    End Sub

End Class

''' <summary>
''' Columns, the saved column layout, and dimension chains, through the start.
''' </summary>
Public Class ColumnDimensionTests

    ''' <summary>The two-bay plan moved by (Dx, Dy).</summary>
    Private Shared Function TwoBays(Dx As Double, Dy As Double) As String
        Dim Plan = TestRun.Rectangle & " 3000 0 3000 4000" & vbLf
        Return TestRun.Header & String.Join(vbLf, Plan.TrimEnd(vbLf).Split(vbLf).Select(Function(s) " " &
            String.Join(" ", s.Trim.Split(" "c).Select(Function(v, i) CDbl(v) + If(i Mod 2 = 0, Dx, Dy))))) & vbLf
    End Function

    ''' <summary>The centre "x y" of each column rectangle (four lines after lc5).</summary>
    Private Shared Function Centres(Out As String()) As String()
        Dim Lines = Out.Skip(Array.IndexOf(Out, "lc5") + 1).TakeWhile(Function(s) Not s.StartsWith("l") AndAlso s <> "#").
            Select(Function(s) s.Split(" "c).Select(AddressOf Double.Parse).ToArray).ToArray
        Return Enumerable.Range(0, Lines.Length \ 4).Select(Function(c) (Lines.Skip(4 * c).Take(4).Sum(Function(v) v(0)) / 4) & " " &
            (Lines.Skip(4 * c).Take(4).Sum(Function(v) v(1)) / 4)).ToArray
    End Function

    <Fact>
    Public Sub ColumnsStandAtAxisCrossings()
        Using t As New TestRun
            ' Two exact 3000 bays across x; the 4000 span in y is one pitch, so only its ends.
            Assert.Equal(New String() {"0 0", "0 4000", "3000 0", "3000 4000", "6000 0", "6000 4000"},
                         Centres(t.Run(TwoBays(0, 0), "HashiraFlag=True", "ClmSpanX=3000", "ClmSpanY=4000")))
            ' A 6000 span over a 3640 pitch is one bay with its remainder, ending on the far wall.
            Assert.Equal(New String() {"0 0", "0 4000", "6000 0", "6000 4000"},
                         Centres(t.Run(TwoBays(0, 0), "HashiraFlag=True", "ClmSpanX=3640", "ClmSpanY=4000")))
        End Using
    End Sub

    <Fact>
    Public Sub ShorterEndAxisOnTheOutlineIsTheBase()
        Using t As New TestRun
            ' An L: the end wall at x = 6000 is 2000 long, the one at x = 0 is 4000, so the
            ' pitch search runs from x = 6000 and its middle column falls at x = 1500.
            Dim L = TestRun.Header & " 0 0 6000 0" & vbLf & " 6000 0 6000 2000" & vbLf & " 6000 2000 3000 2000" & vbLf &
                " 3000 2000 3000 4000" & vbLf & " 3000 4000 0 4000" & vbLf & " 0 4000 0 0" & vbLf
            Assert.Equal(New String() {"6000 2000", "6000 0", "3000 4000", "3000 2000", "1500 4000", "1500 0", "0 4000", "0 0"},
                         Centres(t.Run(L, "HashiraFlag=True", "ClmnAutoModeX=1", "ClmnAutoModeY=1")))
        End Using
    End Sub

    <Fact>
    Public Sub SavedLayoutFollowsTheMovedPlan()
        Using t As New TestRun
            Dim Fresh = Centres(t.Run(TwoBays(0, 0), "HashiraFlag=True", "ClmSpanX=2000", "ClmSpanY=3000"))
            Assert.Equal(8, Fresh.Length)
            Dim Moved = Centres(t.Run(TwoBays(1000, 500), "HashiraFlag=True", "ClmSpanX=3000", "ClmSpanY=4000", "PreClmDataFlg=True"))
            Assert.Equal(Fresh.Select(Function(s) (CDbl(s.Split(" "c)(0)) + 1000) & " " & (CDbl(s.Split(" "c)(1)) + 500)), Moved)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyLayoutAsksToCreateNew()
        Using t As New TestRun
            t.Answer = DialogResult.No
            Assert.Empty(Centres(t.Run(TwoBays(0, 0), "HashiraFlag=True", "PreClmDataFlg=True")))
            t.Answer = DialogResult.Yes
            Assert.Equal(4, Centres(t.Run(TwoBays(0, 0), "HashiraFlag=True", "PreClmDataFlg=True", "ClmSpanX=3640", "ClmSpanY=4000")).Length)
            Assert.Equal(New String() {"継続確認", "エラー", "継続確認"}, t.Captions)
        End Using
    End Sub

    <Fact>
    Public Sub DimensionChainLabelsTheBays()
        Using t As New TestRun
            Dim Out = t.Run(TwoBays(0, 0), "SunpoFlag=True")
            Assert.Equal(New String() {"3000", "3000", "6000", "4000", "4000"},
                         Out.Where(Function(s) s.StartsWith("ch ")).Select(Function(s) s.Substring(s.IndexOf(""""c) + 1)))
        End Using
    End Sub

End Class

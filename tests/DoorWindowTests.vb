''' <summary>
''' Doors at opening marks and windows on the outer walls, through the start.
''' </summary>
Public Class DoorWindowTests

    ''' <summary>The rectangle with a 1000 long mark across the bottom wall at x = 1500.</summary>
    Private Const MarkedFile As String = TestRun.Header & TestRun.Rectangle & " 1500 -500 1500 500" & vbLf

    <Fact>
    Public Sub MarkGivesDoorAndCutsBothFaces()
        Using t As New TestRun
            Dim Out = t.Run(MarkedFile, "KaikoFlag=True")
            ' Both faces of the bottom wall stop at the jambs 400 either side of the mark.
            Assert.Equal(New String() {"75 75 1100 75", "1900 75 5925 75", "-75 -75 1100 -75", "1900 -75 6075 -75"}, Out.Skip(9).Take(4))
            Assert.Equal(New String() {"1900 75 1900 -75", "1100 75 1100 -75", "lg0", "ly1", "lc2", "1900 0 1100 0", "#"}, Out.Skip(19))
        End Using
    End Sub

    <Fact>
    Public Sub SwingGivesLeafAndArc()
        Using t As New TestRun
            Dim Out = t.Run(MarkedFile, "KaikoFlag=True", "KaikKisekiFlag=True")
            Assert.Equal(New String() {"1100 -75 1100 -875", "ci 1100 -75 800 -90 0", "#"}, Out.Skip(24))
        End Using
    End Sub

    <Fact>
    Public Sub CentreSnapCentresDoorOnItsWall()
        Using t As New TestRun
            ' The mark's wall runs from the corner to the inner wall at x = 3000: its middle is 1500.
            Dim Out = t.Run(MarkedFile.Replace(" 1500 -500 1500 500", " 3000 0 3000 4000" & vbLf & " 1300 -500 1300 500"), "KaikoFlag=True", "KaikModMFlag=True")
            Assert.Equal("1900 0 1100 0", Out(Out.Length - 2))
            ' A mark through the junction crosses neither piece and keeps its own place.
            Out = t.Run(MarkedFile.Replace(" 1500 -500 1500 500", " 3000 0 3000 4000" & vbLf & " 3000 -500 3000 500"), "KaikoFlag=True", "KaikModMFlag=True")
            Assert.Equal("2600 0 3400 0", Out(Out.Length - 2))
        End Using
    End Sub

    <Fact>
    Public Sub WindowsOnOuterEdgesNotCrossedByMark()
        Using t As New TestRun
            Dim Out = t.Run(MarkedFile & " 0 4000 0 4900" & vbLf & " 0 4900 800 4900" & vbLf & " 800 4900 800 4000" & vbLf, "KaikoFlag=True", "MadoFlag=True")
            ' A window's sill runs on the outline edge: right, top and left, 1000 or longer. The
            ' bottom edge is crossed by the mark, and the edges of the 800 x 900 bay are too short.
            Dim Sills = Out.Where(Function(s) s.Split(" "c).Length = 4).Select(Function(s) s.Split(" "c).Select(AddressOf Double.Parse).ToArray).
                Where(Function(v) (v(0) = v(2) AndAlso (v(0) = 0 OrElse v(0) = 6000)) OrElse (v(1) = v(3) AndAlso v(1) = 4000)).ToArray
            Assert.Equal(3, Sills.Length)
        End Using
    End Sub

End Class

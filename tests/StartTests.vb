''' <summary>
''' The wall job through the start: face lines from centre lines, written back into the file.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub WorkMode2JoinsFacesAtCorners()
        Using t As New TestRun
            Dim Out = t.Run(TestRun.Header & TestRun.Rectangle, "WorkMode=2")
            ' Each wall gives an inner face stopped 75 short of the corners and an outer face
            ' carried 75 past them, so the faces meet.
            Assert.Equal(New String() {"lg0", "ly0",
                "75 75 5925 75", "-75 -75 6075 -75", "5925 75 5925 3925", "6075 -75 6075 4075",
                "5925 3925 75 3925", "6075 4075 -75 4075", "75 3925 75 75", "-75 4075 -75 -75", "#"},
                Out.Skip(Array.IndexOf(Out, "cn3") + 1))
        End Using
    End Sub

    <Fact>
    Public Sub WorkMode1WritesPlainPairs()
        Using t As New TestRun
            Dim Out = t.Run(TestRun.Header & TestRun.Rectangle, "WorkMode=1")
            ' Here the faces are not trimmed: each one runs the full length of its centre line,
            ' offset 75 to either side.
            Assert.Equal(New String() {"0 75 6000 75", "0 -75 6000 -75", "5925 0 5925 4000", "6075 0 6075 4000",
                "6000 3925 0 3925", "6000 4075 0 4075", "75 4000 75 0", "-75 4000 -75 0", "#"},
                Out.Skip(Array.IndexOf(Out, "ly0", 5) + 1))
        End Using
    End Sub

    <Fact>
    Public Sub OpenPlanWithColumnsAndChainsGivesItsFaces()
        Using t As New TestRun
            Dim Out = t.Run(TestRun.Header & " 1000 5000 1000 1000" & vbLf & " 1000 1000 7000 1000" & vbLf & " 7000 1000 7000 5000" & vbLf,
                            "HashiraFlag=True", "SunpoFlag=True")
            ' The two free ends at y = 5000 get a short cap across the wall, such as 925 to 1075.
            ' Only the eight lines after the first nine are checked.
            Assert.Equal(New String() {"1075 1075 1075 5000", "925 5000 925 925", "925 5000 1075 5000", "1075 1075 6925 1075",
                "925 925 7075 925", "6925 1075 6925 5000", "7075 925 7075 5000", "7075 5000 6925 5000"}, Out.Skip(9).Take(8))
        End Using
    End Sub

    <Fact>
    Public Sub NoWallLeavesFileAsItWas()
        Using t As New TestRun
            Dim Content = TestRun.Header & TestRun.Rectangle
            ' Both runs must leave the file line for line as it was: one because its wall width is
            ' zero, the other because it has no lines at all.
            Assert.Equal(Content.TrimEnd(vbLf).Split(vbLf), t.Run(Content, "WallWide=0"))
            Assert.Equal(TestRun.Header.TrimEnd(vbLf).Split(vbLf), t.Run(TestRun.Header, "WallWide=150"))
            ' Each of the two runs shows exactly one error dialog.
            Assert.Equal(New String() {"エラー", "エラー"}, t.Captions)
        End Using
    End Sub

End Class

''' <summary>
''' Checks the review window the way TextWork.TextOut feeds it.
''' </summary>
Public Class ReviewWindowTests

    ''' <summary>
    ''' Three batches sent as TextOut sends them (LineBoundary with the last index, DnLine for 0 to
    ''' that index, OldNumAdd with the count) come back once each, in order.
    ''' </summary>
    <Fact>
    Public Sub BatchesComeBackInOrder()
        Dim s2 As String() = Nothing
        Dim i As Integer
        Using NewForm1 As New WindowsAppJwwDrawing.Form1
            NewForm1.WallMakeMode = True
            NewForm1.MaxWallWidth = 10

            NewForm1.LineBoundary(1)
            For i = 0 To 1
                NewForm1.DnLine(0, i * 100, 500, i * 100, 0.01, i)
            Next
            NewForm1.OldNumAdd(2)

            NewForm1.LineBoundary(0)
            NewForm1.DnLine(0, 0, 0, 100.5, 0.01, 0)
            NewForm1.OldNumAdd(1)

            NewForm1.LineBoundary(2)
            For i = 0 To 2
                NewForm1.DnLine(-i, 1, -i, 2, 0.01, i)
            Next
            NewForm1.OldNumAdd(3)

            NewForm1.Dnstr(s2)
        End Using

        Assert.Equal(New String() {"0 0 500 0", "0 100 500 100", "0 0 0 100.5",
                                   "0 1 0 2", "-1 1 -1 2", "-2 1 -2 2"}, s2)
    End Sub

    ''' <summary>
    ''' A slot that LineBoundary made room for but DnLine never filled is skipped, and a window
    ''' not in WallMakeMode returns Nothing.
    ''' </summary>
    <Fact>
    Public Sub UnfilledSlotSkipped()
        Dim s2 As String() = Nothing
        Using NewForm1 As New WindowsAppJwwDrawing.Form1
            NewForm1.WallMakeMode = True
            NewForm1.LineBoundary(3)
            NewForm1.DnLine(1, 2, 3, 4, 1, 0)
            NewForm1.DnLine(5, 6, 7, 8, 1, 3)
            NewForm1.Dnstr(s2)
            Assert.Equal(New String() {"1 2 3 4", "5 6 7 8"}, s2)

            NewForm1.WallMakeMode = False
            NewForm1.Dnstr(s2)
            Assert.Null(s2)
        End Using
    End Sub

    ''' <summary>
    ''' Through the start with Intercept: the walls come only from the window, after the door, and
    ''' the door jambs sent after the WorkMode 1 walls do not take their places.
    ''' </summary>
    <Fact>
    Public Sub InterceptTakesWallsFromTheWindow()
        Using t As New TestRun
            Dim Out = t.Run(TestRun.Header & TestRun.Rectangle & " 1500 -500 1500 500" & vbLf,
                            "AdptFlag=True", "Intercept=True", "WorkMode=1", "KaikoFlag=True")
            Assert.Equal(New String() {"確認"}, t.Captions)
            Assert.Equal(New String() {"1900 75 1900 -75", "1100 75 1100 -75", "lg0", "ly1", "lc2", "1900 0 1100 0",
                "0 75 6000 75", "5925 0 5925 4000", "6000 3925 0 3925", "75 4000 75 0",
                "0 -75 6000 -75", "6075 0 6075 4000", "6000 4075 0 4075", "-75 4000 -75 0",
                "1900 75 1900 -75", "1100 75 1100 -75", "#"}, Out.Skip(Array.IndexOf(Out, "cn3") + 1))
        End Using
    End Sub

End Class

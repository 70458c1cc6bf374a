Option Strict Off
Option Explicit On

''' <summary>
''' Draws the plan for Form13: the wall centre lines of Hairetsu.EachLine and each room's number
''' (index + 1, as Form13's list shows) at its focus point, excluded rooms (negative Area) in red.
''' </summary>
Public Class PictureBoxDraw
    ''' <summary>How the plan is reduced into the box. 2, the mode Form13 sets, fits the whole plan
    ''' with y up; other values draw the same.</summary>
    Public RdctnMode As Integer = 2
    ''' <summary>The box drawn into; its Image is replaced by every LineWrite.</summary>
    Public MyPictureBox As PictureBox

    Private Const Margin As Double = 30
    Private Scl As Double
    Private OffX As Double
    Private OffY As Double
    Private BoxH As Integer

    ''' <summary>
    ''' Draws into a new Bitmap the size of MyPictureBox and sets it as MyPictureBox.Image. Does
    ''' nothing when there is no box or it has no size.
    ''' </summary>
    Public Sub LineWrite()
        If MyPictureBox Is Nothing OrElse MyPictureBox.Width < 1 OrElse MyPictureBox.Height < 1 Then Exit Sub
        Dim bmp As New Bitmap(MyPictureBox.Width, MyPictureBox.Height)
        BoxH = bmp.Height
        Dim minX = Double.MaxValue, minY = Double.MaxValue, maxX = Double.MinValue, maxY = Double.MinValue
        Dim lines As New List(Of Hairetsu.Line)
        If Hairetsu.EachLine IsNot Nothing Then
            For Each e In Hairetsu.EachLine
                With e.ItWall
                    If .StPoint.ptX = 0 AndAlso .StPoint.ptY = 0 AndAlso .EnPoint.ptX = 0 AndAlso .EnPoint.ptY = 0 Then Continue For
                    lines.Add(e.ItWall)
                    minX = Math.Min(minX, Math.Min(.StPoint.ptX, .EnPoint.ptX))
                    maxX = Math.Max(maxX, Math.Max(.StPoint.ptX, .EnPoint.ptX))
                    minY = Math.Min(minY, Math.Min(.StPoint.ptY, .EnPoint.ptY))
                    maxY = Math.Max(maxY, Math.Max(.StPoint.ptY, .EnPoint.ptY))
                End With
            Next
        End If

        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            If lines.Count > 0 Then
                ' The whole plan fits the box, centred, with the same scale on both axes.
                Scl = Math.Min((bmp.Width - 2 * Margin) / Math.Max(maxX - minX, 1), (bmp.Height - 2 * Margin) / Math.Max(maxY - minY, 1))
                OffX = (bmp.Width - (maxX - minX) * Scl) / 2 - minX * Scl
                OffY = (bmp.Height - (maxY - minY) * Scl) / 2 - minY * Scl
                Using pen As New Pen(Color.Black, 2)
                    For Each ln In lines
                        g.DrawLine(pen, ToBox(ln.StPoint), ToBox(ln.EnPoint))
                    Next
                End Using
                If Hairetsu.stSitsu IsNot Nothing Then
                    Using fnt As New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold)
                        For i = 0 To UBound(Hairetsu.stSitsu)
                            Dim s As String = (i + 1).ToString
                            Dim sz = g.MeasureString(s, fnt)
                            Dim c = ToBox(Hairetsu.stSitsu(i).FocusPnt)
                            Dim br As Brush = If(Hairetsu.stSitsu(i).Area < 0, Brushes.Red, Brushes.Blue)
                            g.DrawString(s, fnt, br, c.X - sz.Width / 2, c.Y - sz.Height / 2)
                        Next
                    End Using
                End If
            End If
        End Using

        Dim old As Image = MyPictureBox.Image
        MyPictureBox.Image = bmp
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>Drawing coordinates to box pixels, y turned to point up.</summary>
    Private Function ToBox(p As Hairetsu.Point) As System.Drawing.PointF
        Return New System.Drawing.PointF(CSng(p.ptX * Scl + OffX), CSng(BoxH - (p.ptY * Scl + OffY)))
    End Function
End Class

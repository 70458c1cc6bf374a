''' <summary>
''' Review window for the wall lines. TextWork.TextOut sends the lines batch by batch, shows the
''' window modally, and then takes the held lines back through Dnstr.
''' </summary>
Public Class Form1
    Inherits Form

    ''' <summary>
    ''' One held line in drawing units. A slot with all four values 0 is empty.
    ''' </summary>
    Private Structure HeldLine
        Public X1 As Double
        Public Y1 As Double
        Public X2 As Double
        Public Y2 As Double
    End Structure

    ''' <summary>
    ''' All held lines. Slots are never removed; LineBoundary and DnLine only grow the array.
    ''' </summary>
    Private Lns As HeldLine() = New HeldLine() {}
    ''' <summary>
    ''' First slot of the current batch. Only OldNumAdd moves it.
    ''' </summary>
    Private OldNum As Integer = 0

    Private WithEvents PictureBox1 As PictureBox
    Private WithEvents Button1 As Button

    ''' <summary>
    ''' True makes Dnstr return the held lines; False makes it return Nothing.
    ''' </summary>
    Public Property WallMakeMode As Boolean
    ''' <summary>
    ''' Margin left around the drawing on every side, in drawing units.
    ''' </summary>
    Public Property MaxWallWidth As Double

    Public Sub New()
        PictureBox1 = New PictureBox()
        Button1 = New Button()
        Me.SuspendLayout()

        PictureBox1.Location = New Point(8, 8)
        PictureBox1.Size = New Size(624, 404)
        PictureBox1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PictureBox1.BackColor = Color.White
        PictureBox1.BorderStyle = BorderStyle.FixedSingle

        Button1.Location = New Point(532, 420)
        Button1.Size = New Size(100, 28)
        Button1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Button1.Text = "OK"
        Button1.DialogResult = DialogResult.OK

        Me.ClientSize = New Size(640, 456)
        Me.Controls.Add(PictureBox1)
        Me.Controls.Add(Button1)
        Me.AcceptButton = Button1
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "確認"
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Makes room for slots OldNum to OldNum + n. Lines already held are kept, and the array
    ''' never shrinks.
    ''' </summary>
    Public Sub LineBoundary(n As Integer)
        Dim Last As Integer = OldNum + n
        If Last > UBound(Lns) Then
            ReDim Preserve Lns(Last)
        End If
    End Sub

    ''' <summary>
    ''' Stores a line in slot OldNum + i, overwriting what the slot held. A slot past the end
    ''' grows the array, because TextOut's WorkMode 1 path can send right lines past the bound it
    ''' gave. The lines are already in drawing units and the drawing is fitted to the window, so
    ''' scale is not used.
    ''' </summary>
    Public Sub DnLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, scale As Double, i As Integer)
        Dim Slot As Integer = OldNum + i
        If Slot > UBound(Lns) Then
            ReDim Preserve Lns(Slot)
        End If
        Lns(Slot).X1 = x1
        Lns(Slot).Y1 = y1
        Lns(Slot).X2 = x2
        Lns(Slot).Y2 = y2
    End Sub

    ''' <summary>
    ''' Moves OldNum on by the count of the batch just sent, so the next batch starts after it.
    ''' </summary>
    Public Sub OldNumAdd(count As Integer)
        OldNum += count
    End Sub

    ''' <summary>
    ''' In WallMakeMode, returns one "x1 y1 x2 y2" line per held line in slot order, skipping empty
    ''' slots; the array is empty when no line is held. Otherwise returns Nothing.
    ''' </summary>
    Public Sub Dnstr(ByRef lines() As String)
        Dim i As Integer
        Dim Num As Integer = 0

        If WallMakeMode = False Then
            lines = Nothing
            Exit Sub
        End If

        ReDim lines(UBound(Lns))
        For i = 0 To UBound(Lns)
            If IsHeld(i) Then
                ' Same conversion as TextOut's own wall lines, so the host reads them alike.
                lines(Num) = Lns(i).X1 & " " & Lns(i).Y1 & " " & Lns(i).X2 & " " & Lns(i).Y2
                Num += 1
            End If
        Next
        ReDim Preserve lines(Num - 1)
    End Sub

    ''' <summary>
    ''' True when slot i holds a line, that is, when any of its four values is not 0.
    ''' </summary>
    Private Function IsHeld(i As Integer) As Boolean
        Return Not Lns(i).X1 = 0 Or Not Lns(i).Y1 = 0 Or Not Lns(i).X2 = 0 Or Not Lns(i).Y2 = 0
    End Function

    ''' <summary>
    ''' Draws every held line fitted into the picture box with y up, leaving MaxWallWidth of margin
    ''' around the drawing.
    ''' </summary>
    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        Dim i As Integer
        Dim Found As Boolean = False
        Dim MinX, MinY, MaxX, MaxY As Double

        For i = 0 To UBound(Lns)
            If IsHeld(i) Then
                If Found = False Then
                    MinX = Lns(i).X1 : MaxX = Lns(i).X1
                    MinY = Lns(i).Y1 : MaxY = Lns(i).Y1
                    Found = True
                End If
                MinX = Math.Min(MinX, Math.Min(Lns(i).X1, Lns(i).X2))
                MaxX = Math.Max(MaxX, Math.Max(Lns(i).X1, Lns(i).X2))
                MinY = Math.Min(MinY, Math.Min(Lns(i).Y1, Lns(i).Y2))
                MaxY = Math.Max(MaxY, Math.Max(Lns(i).Y1, Lns(i).Y2))
            End If
        Next
        If Found = False Then Exit Sub

        MinX -= MaxWallWidth : MaxX += MaxWallWidth
        MinY -= MaxWallWidth : MaxY += MaxWallWidth

        Dim Wid As Double = PictureBox1.ClientSize.Width - 1
        Dim Hgt As Double = PictureBox1.ClientSize.Height - 1
        If Wid <= 0 Or Hgt <= 0 Then Exit Sub

        ' The smaller of the two ratios fits both directions; a direction with no extent does not
        ' limit it.
        Dim Rate As Double = 0
        If MaxX > MinX Then Rate = Wid / (MaxX - MinX)
        If MaxY > MinY Then
            If Rate = 0 Or Hgt / (MaxY - MinY) < Rate Then Rate = Hgt / (MaxY - MinY)
        End If
        If Rate = 0 Then Rate = 1

        ' The drawing centre goes to the picture centre, and y is flipped so it points up.
        Dim CenX As Double = (MinX + MaxX) / 2
        Dim CenY As Double = (MinY + MaxY) / 2
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using Pn As New Pen(Color.Black, 1)
            For i = 0 To UBound(Lns)
                If IsHeld(i) Then
                    e.Graphics.DrawLine(Pn,
                        CSng(Wid / 2 + (Lns(i).X1 - CenX) * Rate), CSng(Hgt / 2 - (Lns(i).Y1 - CenY) * Rate),
                        CSng(Wid / 2 + (Lns(i).X2 - CenX) * Rate), CSng(Hgt / 2 - (Lns(i).Y2 - CenY) * Rate))
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Redraws the whole picture when the window is resized.
    ''' </summary>
    Private Sub PictureBox1_Resize(sender As Object, e As EventArgs) Handles PictureBox1.Resize
        PictureBox1.Invalidate()
    End Sub

End Class

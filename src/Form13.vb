' Lists each room in Hairetsu.stSitsu with its area in ㎡ and lets the user exclude or restore
' selected rooms. A room is excluded by negating its Area, so the sign acts as the flag and the
' original magnitude is kept for restoring. After each change the list is rebuilt from RowTexts
' and PictureBox1 is redrawn through NewPictureBoxDraw. Button2 then totals the non-negative areas
' into Hairetsu.TotalSq and closes the form.
Imports System.Drawing.Drawing2D

Public Class Form13
    Public NewPictureBoxDraw As PictureBoxDraw = New PictureBoxDraw
    Public Property Cancelflg As Integer
    ''' <summary>
    ''' Parallel to Hairetsu.stSitsu: entry i is the label for room i+1.
    ''' </summary>
    Dim RowTexts() As String
    Private Sub Form13_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim i As Integer
        ' An empty stSitsu gives UB = -1, so the loop is skipped and the list stays empty.
        Dim UB As Integer = UBound(Hairetsu.stSitsu)

        ReDim RowTexts(UB)
        'リストに登録する
        For i = 0 To UB
            ' Area is divided by 1000², so a value of 12,500,000 at index 0 becomes "1 : 12.5㎡".
            RowTexts(i) = ((i + 1).ToString + " : " _
                & Format(Hairetsu.stSitsu(i).Area / 1000 ^ 2, "#,##0.0") _
            + "㎡")
        Next
        ListBox1.Items.Clear()
        For Each Ary In RowTexts
            ListBox1.Items.Add(Ary)
        Next Ary
        'リスト描画
        NewPictureBoxDraw.RdctnMode = 2
        ' The picture box is bound before LineWrite so the drawing goes to this form's
        ' PictureBox1.
        NewPictureBoxDraw.MyPictureBox = PictureBox1
        NewPictureBoxDraw.LineWrite()
    End Sub


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim i As Integer
        Dim j As Integer

        Dim UB As Integer = UBound(Hairetsu.stSitsu)

        If ListBox1.SelectedItem <> Nothing Then
            For j = 0 To ListBox1.SelectedItems.Count - 1
                ' SelectedIndices index stSitsu directly, which holds only because the list is
                ' filled from RowTexts in array order.
                i = ListBox1.SelectedIndices(j)
                ' Only non-negative areas are negated, so excluding an already excluded room does
                ' not flip it back.
                If Hairetsu.stSitsu(i).Area >= 0 Then
                    Hairetsu.stSitsu(i).Area = Hairetsu.stSitsu(i).Area * -1
                    RowTexts(i) = ((i + 1).ToString + " : " + "0㎡")
                End If
            Next
            ' Rebuilding the list from RowTexts shows the new labels but also clears the current
            ' selection.
            ListBox1.Items.Clear()
            For Each Ary In RowTexts
                ListBox1.Items.Add(Ary)
            Next Ary
        ElseIf ListBox1.SelectedItem = Nothing Then
            MessageBox.Show("リストを選択して下さい。", "注意")
            Me.ActiveControl = ListBox1
        End If
        NewPictureBoxDraw.MyPictureBox = PictureBox1
        NewPictureBoxDraw.LineWrite()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim i As Integer
        Dim j As Integer

        Dim UB As Integer = UBound(Hairetsu.stSitsu)

        If ListBox1.SelectedItem <> Nothing Then
            For j = 0 To ListBox1.SelectedItems.Count - 1
                i = ListBox1.SelectedIndices(j)
                ' Flipping the sign back restores the original area, so the label is rebuilt from
                ' it again.
                If Hairetsu.stSitsu(i).Area < 0 Then
                    Hairetsu.stSitsu(i).Area = Hairetsu.stSitsu(i).Area * -1
                    RowTexts(i) = ((i + 1).ToString + " : " _
                                    & Format(Hairetsu.stSitsu(i).Area / 1000 ^ 2, "#,##0.0") _
                                    + "㎡")

                End If
            Next

            ListBox1.Items.Clear()
            For Each Ary In RowTexts
                ListBox1.Items.Add(Ary)
            Next Ary
        ElseIf ListBox1.SelectedItem = Nothing Then
            MessageBox.Show("リストを選択して下さい。", "注意")
            Me.ActiveControl = ListBox1
        End If
        NewPictureBoxDraw.MyPictureBox = PictureBox1
        NewPictureBoxDraw.LineWrite()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim i As Integer

        Dim SitsuSq As Double
        Dim UB As Integer = UBound(Hairetsu.stSitsu)
        Dim Sq As String
        SitsuSq = 0

        Hairetsu.TotalSq = 0
        For i = 0 To UB
            ' Excluded rooms count as zero toward the total.
            If Hairetsu.stSitsu(i).Area < 0 Then
                SitsuSq = 0
            Else
                SitsuSq = Hairetsu.stSitsu(i).Area
            End If
            Hairetsu.TotalSq = Hairetsu.TotalSq + SitsuSq
        Next
        ' Up to two decimals are kept, so a total of 12,345,678 gives "12.35".
        Sq = Format(Hairetsu.TotalSq / 1000 ^ 2, "#,##0.##")
        If Sq <> 0 Then MessageBox.Show("室面積の合計は " + Sq + "㎡です。")

        Me.Close()

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Closes without recomputing Hairetsu.TotalSq.
        MessageBox.Show("面積の書き出しは完了しています。", "通知")
        Me.Close()
    End Sub


    Private Sub Button1_ClientSizeChanged(sender As Object, e As EventArgs) Handles Button1.ClientSizeChanged

    End Sub
End Class

''' <summary>
''' The start. The host CAD runs the program with the path of its jwc_temp.txt, and draws what the
''' program writes back into that file. The settings come from WallMakeSetting.txt beside the exe.
''' </summary>
Public Module Program

    Public Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Dim FilePathJ As String = If(args.Length > 0, args(0), Path.Combine(Environment.CurrentDirectory, "jwc_temp.txt"))
        WallMake(FilePathJ, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WallMakeSetting.txt"))
    End Sub

    ''' <summary>
    ''' Reads the settings, reads FilePathJ, makes the walls and the parts the settings turn on,
    ''' and writes the result back into FilePathJ. With no wall the file is left as it was.
    ''' </summary>
    Public Sub WallMake(ByVal FilePathJ As String, ByVal SettingPath As String)
        ' One Name=Value a line. Hairetsu fields are set by their own names; TextWork's own
        ' settings go through its members of the same name.
        Dim Setting As New Dictionary(Of String, String)
        For Each s In File.ReadAllLines(SettingPath)
            If s.Contains("=") Then Setting(s.Split("="c)(0).Trim) = s.Substring(s.IndexOf("="c) + 1).Trim
        Next
        Dim NewTextWork As New TextWork(CBool(Setting("Intercept")))
        For Each Item In Setting
            Dim Field = GetType(Hairetsu).GetField(Item.Key)
            If Field IsNot Nothing Then
                Field.SetValue(Nothing, Convert.ChangeType(Item.Value, Field.FieldType, Globalization.CultureInfo.InvariantCulture))
            ElseIf GetType(TextWork).GetProperty(Item.Key) IsNot Nothing Then
                CallByName(NewTextWork, Item.Key, CallType.Let, Item.Value)
            ElseIf GetType(TextWork).GetMethod(Item.Key) IsNot Nothing Then
                CallByName(NewTextWork, Item.Key, CallType.Method, Item.Value)
            End If
        Next
        Hairetsu.sFilePathD = Path.GetFullPath(SettingPath)
        Hairetsu.sFilePathD6 = Path.Combine(Path.GetDirectoryName(Hairetsu.sFilePathD), "WallMakeColumn.txt")

        Dim Num As Integer
        NewTextWork.ReplaceFilePathJ(FilePathJ)
        NewTextWork.TextIn(Num)

        ' The segments read form one wall set of one thickness; stKaiko(i) belongs to stAxis(i).
        Dim WallWide As Double = Val(Setting("WallWide"))
        ReDim Hairetsu.stAxis(0)
        ReDim Hairetsu.stKaiko(0)
        Hairetsu.stKaiko(0).Center = New Line() {}
        Hairetsu.stKaiko(0).Axis = New Point() {}
        If WallWide > 0 AndAlso Not (Num = 0 AndAlso Hairetsu.iLine(0).Equals(New Line)) Then
            Hairetsu.stAxis(0).ItWall = Hairetsu.iLine
            Hairetsu.stAxis(0).WallWide = WallWide
        End If
        Hairetsu.LineSum = Num
        Hairetsu.ReadNum = 0

        Dim NewWLineWork As New WLineWork
        NewWLineWork.WallMake1D()
        If Hairetsu.stAxis(0).ItWall Is Nothing Then Exit Sub
        NewWLineWork.LineMaxVector()
        NewWLineWork.HoulakuInteglate()
        Dim NewSitsuWork As New SitsuWork
        NewSitsuWork.SitsuMake()
        ' KaikoMake searches the centre lines, cut at their junctions, by LineMaxVector's groups X, Y, W and the rest.
        Hairetsu.XAxisSeg = (From e In NewSitsuWork.Pieces Where e.Cood = 0 Select e.ItWall).ToArray
        Hairetsu.YAxisSeg = (From e In NewSitsuWork.Pieces Where e.Cood = 1 Select e.ItWall).ToArray
        Hairetsu.WAxisSeg = (From e In NewSitsuWork.Pieces Where e.Cood = 2 Select e.ItWall).ToArray
        Hairetsu.NAxisSeg = (From e In NewSitsuWork.Pieces Where e.Cood > 2 Select e.ItWall).ToArray
        ' Columns and dimension chains run along the outline, which no room closed here.
        If Hairetsu.stWholeSum.PolyLine Is Nothing Then Hairetsu.HashiraFlag = False : Hairetsu.SunpoFlag = False

        ' Windows come before KaikoMake, which cuts every door and window out of the wall lines.
        Dim NewKaikoWork As New KaikoWork
        If Hairetsu.MadoFlag Then NewKaikoWork.GaisyuMake()
        NewKaikoWork.KaikoMake()
        ' ClmnDataIn keeps the saved wall axes in the instance, so both steps use one ColumnWork.
        If Hairetsu.HashiraFlag Then
            Dim NewColumnWork As New ColumnWork
            NewColumnWork.ClmnAxisMake()
            NewColumnWork.ClmnMake()
        End If
        If Hairetsu.SunpoFlag Then Call New SunpoWork().SunpoMake()

        NewTextWork.TextOut()
        ' Form13 lets the user leave rooms out of the total before TextOut2 writes it.
        If NewTextWork.TotalFlg = 1 AndAlso UBound(Hairetsu.stSitsu) > -1 Then
            Using NewForm13 As New Form13
                NewForm13.ShowDialog()
            End Using
        End If
        NewTextWork.TextOut2()
    End Sub

End Module

''' <summary>
''' Rebuilds a drawing data text file that is held line by line in sArrayJ. TextIn reads sFilePathJ
''' and gathers the layer, text type, scale table, straight-line records and horizontal and vertical
''' text records into shared arrays. TextOut keeps the lines up to the first '#' line and appends
''' wall, door and window line records, passing lines through the NewForm1 review dialog when
''' AdptFlag is set. TextOut2 appends area, room name, column, dimension and erase records, closes
''' with '#' and writes the file back. The calls must run in the order TextIn, TextOut, TextOut2,
''' because each reads state the one before it sets, such as iScale, iLyrNm and siTxtTypeH/W.
''' </summary>
Public Class TextWork

    ''' <summary>
    ''' Created once for each TextWork object and never reassigned, so repeated TextOut calls on the
    ''' same object hand their lines to the same form instance.
    ''' </summary>
    Public NewForm1 As New WindowsAppJwwDrawing.Form1
    ''' <summary>
    ''' Scale of the target layer group, set in TextOut from the same table as the source scale and
    ''' compared with iScale to decide whether to warn.
    ''' </summary>
    Private iCngScale As Double ' 変数を宣言
    ''' <summary>
    ''' Sixteen values taken from the file's 'hs' line, indexed by layer group number 0 to 15; the
    ''' reciprocal of an entry is that group's scale, so 100 gives 0.01.
    ''' </summary>
    Private iLyrNm(15) As Double
    ''' <summary>
    ''' When True, TextOut writes neither the target group and layer lines nor the wall lines; set
    ''' only through the constructor.
    ''' </summary>
    Private _Intercept As Boolean = False
    ''' <summary>
    ''' Chooses the wall source in TextOut: 1 uses the paired left and right lines in stWalls, 2
    ''' (the default) uses the segment lists in stWallSegs.
    ''' </summary>
    Private _WorkMode As Integer = 2
    Private _TotalFlg As Integer
    ''' <summary>
    ''' A value of 2 makes every area text end in 'ｍ^u2'; any other value, including the default 1,
    ''' uses '㎡'.
    ''' </summary>
    Private _Jww_u2Flg As Integer = 1

    ''' <summary>
    ''' Text width and height for the chosen text type, set by TextOut from the 'hcw' and 'hch'
    ''' lines and used by TextOut2 to size and centre every text it writes, so TextOut must run
    ''' first.
    ''' </summary>
    Private siTxtTypeH As Single
    Private siTxtTypeW As Single

    ''' <summary>
    ''' Intercept is fixed for the object's lifetime; WorkMode, TotalFlg and Jww_u2Flg keep their
    ''' defaults of 2, 0 and 1 until they are set.
    ''' </summary>
    Public Sub New(Intercept As Boolean)
        _Intercept = Intercept
    End Sub

    ''' <summary>ワークモード</summary>
    Public Property WorkMode() As Integer
        Get
            Return _WorkMode
        End Get
        Set(ByVal value As Integer)
            _WorkMode = value
        End Set
    End Property

    ''' <summary>
    ''' A value of 1 turns on the total floor area text in TextOut2; any other value leaves the
    ''' total out.
    ''' </summary>
    Public Property TotalFlg() As Integer
        Get
            Return _TotalFlg
        End Get
        Set(ByVal value As Integer)
            _TotalFlg = value
        End Set
    End Property

    Public Property Jww_u2Flg() As Integer
        Get
            Return _Jww_u2Flg
        End Get
        Set(value As Integer)
            _Jww_u2Flg = value
        End Set
    End Property

    ''' <summary>
    ''' Sets iDecimal, the number of decimal places TextOut2 uses for area text; 0 to 6 are honoured
    ''' and any other value falls back to six places.
    ''' </summary>
    Public Sub ReplaceDecimal(ByVal num As Integer)

        iDecimal = num

    End Sub
    ''' <summary>
    ''' Sets iCngTxtType. With 0 the file's own text type stays in force; a nonzero value replaces
    ''' the last 'cn' line in TextOut and picks which 'hcw' and 'hch' column sizes the text.
    ''' </summary>
    Public Sub ReplaceTxtType(ByVal num As Integer)

        iCngTxtType = num

    End Sub
    ''' <summary>
    ''' The path is read by TextIn and overwritten by TextOut2, so both methods work on the same
    ''' file.
    ''' </summary>
    Public Sub ReplaceFilePathJ(ByVal str As String)

        sFilePathJ = str
    End Sub
    ''' <summary>
    ''' SquareFlag turns floor-area text on, and TextOut2 also uses it as a number to move
    ''' effective-area text down one line when floor areas are drawn.
    ''' </summary>
    Public Sub ReplaceSquareFlag(ByVal flg As Boolean)

        SquareFlag = flg
    End Sub
    ''' <summary>
    ''' SitsuNameFlag turns room names on; when it is False, TextOut2 may re-emit the file's own
    ''' texts instead if DleatFlag is set.
    ''' </summary>
    Public Sub ReplaceSitsuNameFlag(ByVal flg As Boolean)

        SitsuNameFlag = flg
    End Sub
    ''' <summary>
    ''' When the flag is False, TextOut shows a warning if the target group's scale differs from the
    ''' source scale.
    ''' </summary>
    Public Sub ScaleChkFlag(ByVal flg As Boolean)

        ScaleChkFlg = flg
    End Sub
    ''' <summary>
    ''' Splits a line of the form 'hs v0 v1 … v15' into its sixteen values. The space positions are
    ''' found first, then each field is the text between neighbouring spaces. With the default line
    ''' 'hs 100 … 100 1' the first space is at index 2, fields 0 to 14 are '100' and field 15 is '
    ''' 1'. The line needs at least sixteen spaces after the prefix for every Substring call to get
    ''' a valid start and length.
    ''' </summary>
    Public Function LayerSep(ByVal sLayerScale As String) As String()

        '文字列を分割する
        '宣言
        Dim intLoop As Integer
        Dim sLength As Integer
        ' sYTksgi holds the 0-based positions of the sixteen spaces; sLyrScale receives the
        ' sixteen fields.
        Dim sYTksgi(15) As Integer
        Dim sLyrScale(15) As String

        '行(sLayerScale)の文字数を数える
        sLength = sLayerScale.Length
        intLoop = 0

        ' The search starts at index 2 so that the two-letter prefix is skipped and the first
        ' space found is the one right after it.
        sYTksgi(0) = sLayerScale.IndexOf(" ", 2)

        ' Each search starts one past the previous space, so consecutive spaces give consecutive
        ' entries even when a field is empty.
        For intLoop = 1 To 15
            sYTksgi(intLoop) = sLayerScale.IndexOf(" ", sYTksgi(intLoop - 1) + 1)
        Next

        ' Field n lies strictly between space n and space n+1, which is why one is added to the
        ' start and subtracted from the length.
        For intLoop = 0 To 14
            sLyrScale(intLoop) = sLayerScale.Substring(sYTksgi(intLoop) + 1,
                                                      sYTksgi(intLoop + 1) - sYTksgi(intLoop) - 1)
        Next
        intLoop = 15
        ' The last field runs from its space to the end of the line, so it keeps that leading
        ' space (' 1' in the default line); TextIn passes it through Val, which skips leading
        ' blanks.
        sLyrScale(intLoop) = sLayerScale.Substring(sYTksgi(intLoop))

        Return sLyrScale

    End Function

    ''' <summary>
    ''' Loads sFilePathJ into sArrayJ and fills the shared state that later calls depend on:
    ''' sLayerG, sLayerY, iTxtType, iLine, BscWght, iLyrNm, iScale, stEnterMojiH and stEnterMojiV.
    ''' Each settings pass scans the whole file and the last matching line wins, except BscWght,
    ''' which comes from the first 'lc' line. On return num holds UBound(iLine), so it is 0 both
    ''' when there is one line record and when there are none.
    ''' </summary>
    Public Sub TextIn(ByRef num As Integer)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim Num1 As Integer
        Dim Num2 As Integer
        Dim Num3 As Integer
        Dim Num4 As Integer
        Dim Num5 As Integer
        Dim LineArray As Double()
        LineArray = New Double(3) {}
        Dim Str As String
        Dim iMoji As Integer
        Dim iYTksgi(5) As Integer

        Dim text(4) As String
        Dim sEchLayerG As String = "0"
        Dim sEchLayerY As String = "0"
        Dim Echcn As Integer
        Dim LyrNum As Integer
        Dim sEchHlength As Integer
        Dim sEchVlength As Integer
        Dim sEchM As String
        Dim GetMoji As Object
        Dim iText(4) As String
        Dim jText(8) As String

        ' Read with the system default code page; TextOut2 writes the file back with the same
        ' encoding, so non-ASCII text such as room names keeps its bytes across the round trip.
        sArrayJ = System.IO.File.ReadAllLines(sFilePathJ, System.Text.Encoding.Default)


        Num1 = UBound(sArrayJ) '書き込み前の元図データの行数を取得

        Num1 = UBound(sArrayJ) '書き込み前の元図データの行数を取得

        ' Each of these three passes keeps only the last matching line and only its last
        ' character, so 'lgA' gives 'A', and a file with no such line leaves the shared value as
        ' it was before the call.
        For i = 0 To Num1
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 2) = "lg" Then
                sLayerG = Microsoft.VisualBasic.Right(Str, 1)
            End If
        Next

        For i = 0 To Num1
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 2) = "ly" Then
                sLayerY = Microsoft.VisualBasic.Right(Str, 1)
            End If
        Next

        ' For a 'cn' line in the four-number form, the last character is the final digit of its
        ' last number rather than a single type code.
        For i = 0 To Num1
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 2) = "cn" Then
                iTxtType = Microsoft.VisualBasic.Right(Str, 1)
            End If
        Next

        Num1 = UBound(sArrayJ) '書き込み前の元図データの行数を取得
        Num3 = 0
        ' Counts straight-line records, which are lines beginning with a space; the second test
        ' only rules out a line that is exactly one space, because Left of any longer line returns
        ' two characters.
        For i = 0 To Num1
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 1) = " " And Microsoft.VisualBasic.Left(Str, 2) <> " " Then
                Num3 += 1
            End If
        Next

        ' With no records iLine still gets one element, so UBound(iLine) is 0 and index 0 can be
        ' read, holding default values.
        If Not Num3 = 0 Then
            ReDim iLine(Num3 - 1)
        Else
            ReDim iLine(0)
        End If

        Num2 = 0
        Num5 = 0
        ' Parses each record with 1-based InStr positions. Because the line starts with a space
        ' the first position is 1, and fields 1 to 3 keep a trailing space that Val ignores.
        ' Example: ' 0 0 100 50' has length 11 and spaces at 1, 3, 5 and 9, giving '0 ', '0 ',
        ' '100 ' and Right(…, 2) = '50', so the segment runs from (0,0) to (100,50).
        For i = 0 To Num1
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 1) = " " And Microsoft.VisualBasic.Left(Str, 2) <> " " Then
                iMoji = Microsoft.VisualBasic.Len(Str)
                j = 0
                iYTksgi(j) = Microsoft.VisualBasic.InStr(1, Str, " ", CompareMethod.Text)
                For j = 1 To 3
                    iYTksgi(j) = Microsoft.VisualBasic.InStr(iYTksgi(j - 1) + 1, Str, " ", CompareMethod.Text)
                Next

                j = 0
                text(0) = Microsoft.VisualBasic.Left(Str, iYTksgi(0))
                For j = 1 To 3
                    text(j) = Microsoft.VisualBasic.Mid(Str, iYTksgi(j - 1) + 1, iYTksgi(j) - iYTksgi(j - 1))
                Next
                j = 4
                text(4) = Microsoft.VisualBasic.Right(Str, iMoji - iYTksgi(j - 1))

                ' iLine gets one entry per record in file order; Num2 ends at the count from the
                ' first pass because both passes use the same test.
                iLine(Num2).StPoint.ptX = Microsoft.VisualBasic.Val(text(1))
                iLine(Num2).StPoint.ptY = Microsoft.VisualBasic.Val(text(2))
                iLine(Num2).EnPoint.ptX = Microsoft.VisualBasic.Val(text(3))
                iLine(Num2).EnPoint.ptY = Microsoft.VisualBasic.Val(text(4))
                Num2 += 1
            End If
            ' Only the first 'lc' line sets BscWght. If the third character from the end is '1'
            ' the last three characters are kept, otherwise only the last one: 'lc101' gives '101'
            ' and 'lc5' gives '5'.
            If Num5 = 0 Then
                If Microsoft.VisualBasic.Left(Str, 2) = "lc" Then
                    If Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(Str, 3), 1) = "1" Then
                        BscWght = Microsoft.VisualBasic.Right(Str, 3)
                    Else
                        BscWght = Microsoft.VisualBasic.Right(Str, 1)
                    End If
                    Num5 += 1
                End If
            End If
        Next


        ' Layer group letters a to f, in either case, map to 10 to 15; any other character goes
        ' through Val, so a digit gives 0 to 9 and a non-digit gives 0. The result indexes iLyrNm,
        ' whose sixteen slots cover 0 to 15.
        If sLayerG = "a" Or sLayerG = "A" Then
            LyrNum = 10
        ElseIf sLayerG = "b" Or sLayerG = "B" Then
            LyrNum = 11
        ElseIf sLayerG = "c" Or sLayerG = "C" Then
            LyrNum = 12
        ElseIf sLayerG = "d" Or sLayerG = "D" Then
            LyrNum = 13
        ElseIf sLayerG = "e" Or sLayerG = "E" Then
            LyrNum = 14
        ElseIf sLayerG = "f" Or sLayerG = "F" Then
            LyrNum = 15
        Else
            LyrNum = Microsoft.VisualBasic.Val(sLayerG)
        End If

        ' Used when the file has no 'hs' line: fifteen values of 100 and a final 1. Otherwise the
        ' last 'hs' line in the file replaces it.
        sEchM = "hs 100 100 100 100 100 100 100 100 100 100 100 100 100 100 100 1"

        For i = 0 To Num1 '書き込み前の元図データの行数を取得
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 2) = "hs" Then
                sEchM = Str
            End If
        Next

        j = 0
        ' Copies the sixteen fields into iLyrNm in order; LayerSep always returns sixteen entries,
        ' which matches iLyrNm(15).
        For Each GetMoji In LayerSep(sEchM)

            iLyrNm(j) = Microsoft.VisualBasic.Val(GetMoji)
            j += 1

        Next

        ' The scale is the reciprocal of the group's table value: an entry of 100 gives 0.01 and
        ' an entry of 50 gives 0.02. A zero entry gives Double infinity rather than an exception.
        ' TextOut compares this value with the target group's scale, and TextOut2 divides text
        ' sizes by it.
        iScale = 1 / iLyrNm(LyrNum)
        num = UBound(iLine)

        Num5 = 0

        Num1 = UBound(sArrayJ)

        ' Num3 starts at -1 so that, with no 'ch' lines, the ReDim below makes an empty array
        ' rather than one holding a blank entry; Num5 records whether any were found.
        Num3 = -1
        For i = 0 To Num1 '書き込み前の元図データの行数を取得
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 2) = "ch" Then
                Num3 += 1
                Num5 = 1
            End If
        Next

        ' Sized to the exact number of 'ch' lines, so every slot filled below has an index within
        ' bounds.
        ReDim stEnterMojiH(Num3)
        If Num5 = 1 Then
            Num2 = 0
            ' Walks the file in order, tracking the group, layer and text type most recently set
            ' before each text line, so each stored text keeps the settings in force where it
            ' appeared. sEchLayerG and sEchLayerY start as '0' when no 'lg' or 'ly' line comes
            ' before the text.
            For i = 0 To Num1 '書き込み前の元図データの行数を取得
                Str = sArrayJ(i)
                If Microsoft.VisualBasic.Left(Str, 2) = "lg" Then
                    sEchLayerG = Microsoft.VisualBasic.Right(Str, 1)
                End If

                ' The group is remapped on every line, not only on 'lg' lines, so LyrNum always
                ' matches the current sEchLayerG when a text line is reached.
                If sEchLayerG = "a" Or sEchLayerG = "A" Then
                    LyrNum = 10
                ElseIf sEchLayerG = "b" Or sEchLayerG = "B" Then
                    LyrNum = 11
                ElseIf sEchLayerG = "c" Or sEchLayerG = "C" Then
                    LyrNum = 12
                ElseIf sEchLayerG = "d" Or sEchLayerG = "D" Then
                    LyrNum = 13
                ElseIf sEchLayerG = "e" Or sEchLayerG = "E" Then
                    LyrNum = 14
                ElseIf sEchLayerG = "f" Or sEchLayerG = "F" Then
                    LyrNum = 15
                Else
                    LyrNum = Microsoft.VisualBasic.Val(sEchLayerG)
                End If

                ' This declaration inside the loop hides the shared iScale within the loop body,
                ' so the scale stored with each text belongs to its own group and the overall
                ' value set above stays unchanged.
                Dim iScale As Double = 1 / iLyrNm(LyrNum)

                If Microsoft.VisualBasic.Left(Str, 2) = "ly" Then
                    sEchLayerY = Microsoft.VisualBasic.Right(Str, 1)
                End If

                ' A 'cn' line with exactly four spaces carries four numbers instead of a single
                ' type; they are kept in iText for the next text line and Echcn becomes 0 to mark
                ' that form. Otherwise the last character is the type, unless the fourth character
                ' is '$', in which case Echcn keeps its previous value.
                If Microsoft.VisualBasic.Left(Str, 2) = "cn" Then
                    If Str.Where(Function(c As Char) c = " ").Count = 4 Then
                        '文字数増加
                        iMoji = Microsoft.VisualBasic.Len(Str)
                        j = 0
                        iYTksgi(j) = Microsoft.VisualBasic.InStr(1, Str, " ", CompareMethod.Text)
                        For j = 1 To 3
                            iYTksgi(j) = Microsoft.VisualBasic.InStr(iYTksgi(j - 1) + 1, Str, " ", CompareMethod.Text)
                        Next

                        For j = 1 To 3
                            iText(j) = Microsoft.VisualBasic.Mid(Str, iYTksgi(j - 1) + 1, iYTksgi(j) - iYTksgi(j - 1))
                        Next

                        j = 4
                        Echcn = 0
                        iText(j) = Microsoft.VisualBasic.Right(Str, iMoji - iYTksgi(j - 1))
                        ' Clears the type of the slot the next text line will fill; the guard
                        ' matters because a 'cn' line after the last text line would point one
                        ' past the end.
                        If Num2 <= UBound(stEnterMojiH) Then stEnterMojiH(Num2).cn = 0

                    Else
                        '通常の「cn○」の場合
                        If Not Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(Str, 4), 1) = "$" Then
                            Echcn = Microsoft.VisualBasic.Right(Str, 1)
                        End If
                    End If
                End If

                ' Finds the first five spaces. The numbers in jText(1) to jText(4) keep a trailing
                ' space that Val ignores, and the text is everything after the fifth space except
                ' the first character after it. Example: 'ch 10 20 1 0 "ABC' has length 17 and
                ' spaces at 3, 6, 9, 11 and 13, so the text is Right(…, 3) = 'ABC'. Spaces inside
                ' the text are kept because only five spaces are located.
                If Microsoft.VisualBasic.Left(Str, 2) = "ch" Then
                    iMoji = Microsoft.VisualBasic.Len(Str)
                    j = 0
                    iYTksgi(j) = Microsoft.VisualBasic.InStr(1, Str, " ", CompareMethod.Text)
                    For j = 1 To 4
                        iYTksgi(j) = Microsoft.VisualBasic.InStr(iYTksgi(j - 1) + 1, Str, " ", CompareMethod.Text)
                    Next

                    For j = 1 To 4
                        jText(j) = Microsoft.VisualBasic.Mid(Str, iYTksgi(j - 1) + 1, iYTksgi(j) - iYTksgi(j - 1))
                    Next
                    j = 5
                    jText(j) = Microsoft.VisualBasic.Right(Str, iMoji - iYTksgi(j - 1) - 1)

                    ' The third and fourth numbers are stored as angX and angY, and TextOut2
                    ' writes them back unchanged when it re-emits the text.
                    stEnterMojiH(Num2).Moji.ptX = Microsoft.VisualBasic.Val(jText(1))
                    stEnterMojiH(Num2).Moji.ptY = Microsoft.VisualBasic.Val(jText(2))
                    stEnterMojiH(Num2).Moji.angX = Microsoft.VisualBasic.Val(jText(3))
                    stEnterMojiH(Num2).Moji.angY = Microsoft.VisualBasic.Val(jText(4))
                    stEnterMojiH(Num2).Moji.EchMoji = jText(5)
                    stEnterMojiH(Num2).lg = sEchLayerG
                    stEnterMojiH(Num2).ly = sEchLayerY
                    stEnterMojiH(Num2).Scale = iScale
                    ' When the active 'cn' line was the four-number form, the four numbers go into
                    ' cn_f(1) to cn_f(4) with cn_f(0) set to 0; the values come from the most
                    ' recent such line, even when other lines have passed since.
                    If Echcn = 0 Then
                        ReDim stEnterMojiH(Num2).cn_f(4)
                        stEnterMojiH(Num2).cn = Echcn
                        stEnterMojiH(Num2).cn_f(0) = 0
                        stEnterMojiH(Num2).cn_f(1) = Microsoft.VisualBasic.Val(iText(1))
                        stEnterMojiH(Num2).cn_f(2) = Microsoft.VisualBasic.Val(iText(2))
                        stEnterMojiH(Num2).cn_f(3) = Microsoft.VisualBasic.Val(iText(3))
                        stEnterMojiH(Num2).cn_f(4) = Microsoft.VisualBasic.Val(iText(4))
                    Else
                        stEnterMojiH(Num2).cn = Echcn
                    End If

                    Num2 += 1
                End If
            Next
            ' Num2 equals the number of 'ch' lines here, so this keeps the array's size; it runs
            ' only when at least one was found, so Num2 - 1 is never below 0.
            ReDim Preserve stEnterMojiH(Num2 - 1)
        End If

        Num5 = 0

        Num1 = UBound(sArrayJ)

        ' Same count for 'cv' lines; the pass below repeats the horizontal one with stEnterMojiV
        ' as the target.
        Num3 = -1
        For i = 0 To Num1 '書き込み前の元図データの行数を取得
            Str = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str, 2) = "cv" Then
                Num3 += 1
                Num5 = 1
            End If
        Next

        ReDim stEnterMojiV(Num3)

        If Num5 = 1 Then
            Num2 = 0
            For i = 0 To Num1 '書き込み前の元図データの行数を取得
                Str = sArrayJ(i)
                If Microsoft.VisualBasic.Left(Str, 2) = "lg" Then
                    sEchLayerG = Microsoft.VisualBasic.Right(Str, 1)
                End If

                If sEchLayerG = "a" Or sEchLayerG = "A" Then
                    LyrNum = 10
                ElseIf sEchLayerG = "b" Or sEchLayerG = "B" Then
                    LyrNum = 11
                ElseIf sEchLayerG = "c" Or sEchLayerG = "C" Then
                    LyrNum = 12
                ElseIf sEchLayerG = "d" Or sEchLayerG = "D" Then
                    LyrNum = 13
                ElseIf sEchLayerG = "e" Or sEchLayerG = "E" Then
                    LyrNum = 14
                ElseIf sEchLayerG = "f" Or sEchLayerG = "F" Then
                    LyrNum = 15
                Else
                    LyrNum = Microsoft.VisualBasic.Val(sEchLayerG)
                End If

                Dim iScale As Double = 1 / iLyrNm(LyrNum)

                If Microsoft.VisualBasic.Left(Str, 2) = "ly" Then
                    sEchLayerY = Microsoft.VisualBasic.Right(Str, 1)
                End If

                If Microsoft.VisualBasic.Left(Str, 2) = "cn" Then
                    ' Unlike the horizontal pass, this branch does not clear the next slot's type;
                    ' each 'cv' line sets cn itself further down.
                    If Str.Where(Function(c As Char) c = " ").Count = 4 Then
                        '文字数増加
                        iMoji = Microsoft.VisualBasic.Len(Str)
                        j = 0
                        iYTksgi(j) = Microsoft.VisualBasic.InStr(1, Str, " ", CompareMethod.Text)
                        For j = 1 To 3
                            iYTksgi(j) = Microsoft.VisualBasic.InStr(iYTksgi(j - 1) + 1, Str, " ", CompareMethod.Text)
                        Next

                        For j = 1 To 3
                            iText(j) = Microsoft.VisualBasic.Mid(Str, iYTksgi(j - 1) + 1, iYTksgi(j) - iYTksgi(j - 1))
                        Next

                        j = 4
                        Echcn = 0
                        iText(j) = Microsoft.VisualBasic.Right(Str, iMoji - iYTksgi(j - 1))

                    Else
                        '通常の「cn○」の場合
                        If Not Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(Str, 4), 1) = "$" Then
                            Echcn = Microsoft.VisualBasic.Right(Str, 1)
                        End If
                    End If
                End If

                If Microsoft.VisualBasic.Left(Str, 2) = "cv" Then
                    iMoji = Microsoft.VisualBasic.Len(Str)
                    j = 0
                    iYTksgi(j) = Microsoft.VisualBasic.InStr(1, Str, " ", CompareMethod.Text)
                    For j = 1 To 4
                        iYTksgi(j) = Microsoft.VisualBasic.InStr(iYTksgi(j - 1) + 1, Str, " ", CompareMethod.Text)
                    Next

                    For j = 1 To 4
                        jText(j) = Microsoft.VisualBasic.Mid(Str, iYTksgi(j - 1) + 1, iYTksgi(j) - iYTksgi(j - 1))
                    Next
                    j = 5
                    jText(j) = Microsoft.VisualBasic.Right(Str, iMoji - iYTksgi(j - 1) - 1)

                    stEnterMojiV(Num2).Moji.ptX = Microsoft.VisualBasic.Val(jText(1))
                    stEnterMojiV(Num2).Moji.ptY = Microsoft.VisualBasic.Val(jText(2))
                    stEnterMojiV(Num2).Moji.angX = Microsoft.VisualBasic.Val(jText(3))
                    stEnterMojiV(Num2).Moji.angY = Microsoft.VisualBasic.Val(jText(4))
                    stEnterMojiV(Num2).Moji.EchMoji = jText(5)
                    stEnterMojiV(Num2).lg = sEchLayerG
                    stEnterMojiV(Num2).ly = sEchLayerY
                    stEnterMojiV(Num2).Scale = iScale
                    ' cn is stored as 0 here, and TextOut2 relies on that 0 to rebuild the
                    ' four-number 'cn' line from cn_f.
                    If Echcn = 0 Then
                        ReDim stEnterMojiV(Num2).cn_f(4)
                        stEnterMojiV(Num2).cn = 0
                        stEnterMojiV(Num2).cn_f(0) = 0
                        stEnterMojiV(Num2).cn_f(1) = Microsoft.VisualBasic.Val(iText(1))
                        stEnterMojiV(Num2).cn_f(2) = Microsoft.VisualBasic.Val(iText(2))
                        stEnterMojiV(Num2).cn_f(3) = Microsoft.VisualBasic.Val(iText(3))
                        stEnterMojiV(Num2).cn_f(4) = Microsoft.VisualBasic.Val(iText(4))
                    Else
                        stEnterMojiV(Num2).cn = Echcn
                    End If
                    Num2 += 1
                End If
            Next
            ReDim Preserve stEnterMojiV(Num2 - 1)
        End If
    End Sub

    ''' <summary>
    ''' Prepares sArrayJ for output and appends the geometry records. It works out the target scale
    ''' and the text width and height, removes the file's first line, applies the text type, cuts
    ''' the array after the first '#' line, then appends wall lines, fills the review form, appends
    ''' door and window lines and the lines the form returned, and ends with '#'. Every append
    ''' writes into the last slot and then grows the array by one, so the array always ends in one
    ''' free slot that the next record or the closing '#' fills.
    ''' </summary>
    Public Sub TextOut()

        Dim LyrScale(15) As Double
        Dim LineArray(3) As Double
        Dim Num2 As Integer
        Dim Num3 As Integer
        Dim Num4 As Integer
        Dim Num5 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim idx As Integer
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim x4 As Double
        Dim y4 As Double
        Dim iSitsuName As String
        Dim YsnSitsuArea As String
        Dim SitsuArea As Double
        Dim StAng As Double
        Dim EdAng As Double
        Dim MojiAngX As Double
        Dim MojiAngY As Double
        Dim LyrNum As Integer
        Dim k As Integer

        Dim w1 As Double
        Dim w2 As Double
        Dim w3 As Double
        Dim w4 As Double
        Dim w5 As Double
        Dim w6 As Double
        Dim w7 As Double
        Dim w8 As Double
        Dim w9 As Double
        Dim w10 As Double
        Dim w11 As Double
        Dim m As Integer
        Dim Str3 As String
        Dim ixSharp As Integer
        Dim itCenter As Double
        Dim YukouSitsuHead As String
        Dim YukouSitsuTrmr As String
        Dim SakiRd As Double
        Dim LineN As Integer
        Dim WallAreaHead As String
        Dim WallAreaTrmr As String
        Dim YSnWallArea As String
        Dim WallArea As Double
        Dim sArray(9) As String
        Dim sArrayH(9) As String
        Dim iYTksgi(9) As Integer
        Dim SitsuMojiNumH As Integer
        Dim SitsuMojiNumW As Integer
        Dim Echcn As Integer
        Dim EchMojiH As String
        Dim StTtgu As ENTER_TEN
        Dim EdTtgu As ENTER_TEN
        Dim sStTtgu As STR_TEN
        Dim sEdTtgu As STR_TEN
        Dim StSkr As ENTER_TEN
        Dim EdSkr As ENTER_TEN
        Dim sStSkr As STR_TEN
        Dim sEdSkr As STR_TEN
        Dim c1x As Double
        Dim c1y As Double
        Dim c2x As Double
        Dim c2y As Double
        Dim sStTtgu1 As String
        Dim sEdTtgu1 As String
        Dim sStTtgu2 As String
        Dim sEdTtgu2 As String
        Dim AbtPnt As Double
        Dim ClsPnt As Double
        Dim iThirT As Integer
        Dim s As String
        Dim Dis As Double
        Dim ExCp As Double
        Dim RvwLines As String()

        ' π computed as 4·atan(1), used for the swing-arc angles.
        Dim pai As Double = Math.Atan(1.0#) * 4

        Dim ctxt As String

        Num2 = UBound(sArrayJ) '書き込み前の元図データの行数を取得


        ' Same letter-to-number mapping as in TextIn, applied here to the target group sCngLayerG.
        If sCngLayerG = "a" Or sCngLayerG = "A" Then
            LyrNum = 10
        ElseIf sCngLayerG = "b" Or sCngLayerG = "B" Then
            LyrNum = 11
        ElseIf sCngLayerG = "c" Or sCngLayerG = "C" Then
            LyrNum = 12
        ElseIf sCngLayerG = "d" Or sCngLayerG = "D" Then
            LyrNum = 13
        ElseIf sCngLayerG = "e" Or sCngLayerG = "E" Then
            LyrNum = 14
        ElseIf sCngLayerG = "f" Or sCngLayerG = "F" Then
            LyrNum = 15
        Else
            LyrNum = Microsoft.VisualBasic.Val(sCngLayerG)
        End If

        ' Uses the table TextIn loaded, so TextIn must run first; with the default table every
        ' group gives 0.01.
        iCngScale = 1 / iLyrNm(LyrNum)

        ' Only a warning: the message box is shown when ScaleChkFlg is False and the scales
        ' differ, and output then continues with the source scale iScale for all text sizes.
        If ScaleChkFlg = False Then
            If Not iCngScale = iScale Then
                MessageBox.Show("レイヤグループの縮尺が異なるため正しく描画できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        ' Splits the 'hcw' line into ten values, searching from index 3 to skip the three-letter
        ' prefix; sArray(n) holds the value for text type n + 1. The last value keeps its leading
        ' space, and with several 'hcw' lines the last one wins.
        For i = 0 To Num2 '書き込み前の元図データの行数を取得
            Str3 = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str3, 3) = "hcw" Then
                ixSharp = Str3.Length
                j = 0
                iYTksgi(0) = Str3.IndexOf(" ", 3)
                For j = 1 To 9
                    iYTksgi(j) = Str3.IndexOf(" ", iYTksgi(j - 1) + 1)
                Next

                j = 0
                For j = 1 To 9
                    sArray(j - 1) = Str3.Substring(iYTksgi(j - 1) + 1, iYTksgi(j) - iYTksgi(j - 1) - 1)
                Next

                j = 10
                sArray(j - 1) = Str3.Substring(iYTksgi(j - 1))
            End If
        Next

        ' Same split for the 'hch' line into sArrayH, whose values become siTxtTypeH.
        For i = 0 To Num2 '書き込み前の元図データの行数を取得
            Str3 = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str3, 3) = "hch" Then
                ixSharp = Str3.Length
                j = 0
                iYTksgi(0) = Str3.IndexOf(" ", 3)
                For j = 1 To 9
                    iYTksgi(j) = Str3.IndexOf(" ", iYTksgi(j - 1) + 1)
                Next

                j = 0
                For j = 1 To 9
                    sArrayH(j - 1) = Str3.Substring(iYTksgi(j - 1) + 1, iYTksgi(j) - iYTksgi(j - 1) - 1)
                Next

                j = 10
                sArrayH(j - 1) = Str3.Substring(iYTksgi(j - 1))
            End If

        Next

        ' The forced type iCngTxtType wins when it is nonzero; otherwise the file's type from
        ' TextIn is used. Types 0 and 8 take no column and give width 0 and height 1. Example:
        ' iCngTxtType 3 selects sArray(2) and sArrayH(2), the third values after the prefix. A
        ' type above 10 would index past the ten columns.
        If iCngTxtType = 0 Then
            If iTxtType = 0 Or iTxtType = 8 Then
                siTxtTypeW = 0
            Else
                siTxtTypeW = sArray(iTxtType - 1)
            End If
        Else
            siTxtTypeW = sArray(iCngTxtType - 1)
        End If

        If iCngTxtType = 0 Then
            If iTxtType = 0 Or iTxtType = 8 Then
                siTxtTypeH = 1
            Else
                siTxtTypeH = sArrayH(iTxtType - 1)
            End If
        Else
            siTxtTypeH = sArrayH(iCngTxtType - 1)
        End If
        ReDim Preserve sArrayD(4)

        ' sArrayD is replaced by the whole content of sFilePathD, read with the default code page.
        sArrayD = System.IO.File.ReadAllLines(sFilePathD, System.Text.Encoding.Default)

        ' Drops the first line by shifting every later line down one place and then shrinking the
        ' array by one. Example: lines A, B, C, D become B, C, D.
        For i = 0 To Num2 - 1
            sArrayJ(i) = sArrayJ(i + 1)
        Next

        ReDim Preserve sArrayJ(Num2 - 1)

        Num2 = UBound(sArrayJ)

        Num5 = 0
        ' The last cn line wins. If there is none, Num5 stays 0 and the first remaining line is
        ' the one replaced. Type 0 keeps the line as the file has it.
        For i = 0 To Num2 '書き込み前の元図データの行数を取得
            Str3 = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str3, 2) = "cn" Then
                Num5 = i
            End If
        Next

        If iCngTxtType <> 0 Then sArrayJ(Num5) = "cn" & iCngTxtType

        ' Keeps everything up to and including the first line that starts with '#'. That '#' line
        ' is now the last slot, so the first append below overwrites it; if there is no '#' line,
        ' only the first remaining line is kept and is overwritten the same way.
        Num5 = 0
        Num2 = UBound(sArrayJ)
        For i = 0 To Num2
            Str3 = sArrayJ(i)
            If Microsoft.VisualBasic.Left(Str3, 1) = "#" Then
                Num5 = i
                Exit For
            End If
        Next

        ReDim Preserve sArrayJ(Num5)

        ' With _Intercept True, the target group and layer lines and the wall lines are not
        ' written, so any records that follow go to whatever layer the kept header last set.
        If _Intercept = False Then

            ' Append pattern used throughout: write into the last slot, then ReDim Preserve one
            ' larger, which leaves an empty slot for the next record.
            Num2 = UBound(sArrayJ)
            sArrayJ(Num2) = "lg" & sCngLayerG
            ReDim Preserve sArrayJ(Num2 + 1)

            Num2 = UBound(sArrayJ)
            sArrayJ(Num2) = "ly" & sCngLayerY
            ReDim Preserve sArrayJ(Num2 + 1)

            ' Wall lines are written only when CndMode_WLine is 0. The wall count comes from
            ' EachLine, and the same index is used into stWalls, stWallSegs, stAddEdgLines and
            ' stAddTrmLines, so each of those must have at least as many entries.
            If CndMode_WLine = 0 Then
                Num3 = UBound(EachLine)

                For i = 0 To Num3
                    ' WorkMode 1 writes each wall as exactly two line records, its left line and
                    ' then its right line.
                    If WorkMode = 1 Then
                        'i番目の壁を構成する線分が内壁（左右）線である
                        '壁左線の始終点を取得
                        x1 = stWalls(i).ItWallL.StPoint.ptX
                        y1 = stWalls(i).ItWallL.StPoint.ptY
                        x2 = stWalls(i).ItWallL.EnPoint.ptX
                        y2 = stWalls(i).ItWallL.EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        ' A line record is the four coordinates joined by single spaces, converted
                        ' with the current culture's number format.
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)

                        '壁右線を構成する始終点取得
                        x1 = stWalls(i).ItWallR.StPoint.ptX
                        y1 = stWalls(i).ItWallR.StPoint.ptY
                        x2 = stWalls(i).ItWallR.EnPoint.ptX
                        y2 = stWalls(i).ItWallR.EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)

                    ElseIf WorkMode = 2 Then
                        'i番目の壁を構成する線分がクラスになっている場合の処理（書出時には必ず結合する）
                        Num4 = UBound(stWallSegs(i).ItWallLClm.k)

                        For k = 0 To Num4
                            '壁左線（line1）の始終点を取得
                            x1 = stWallSegs(i).ItWallLClm.k(k).StPoint.ptX
                            y1 = stWallSegs(i).ItWallLClm.k(k).StPoint.ptY
                            x2 = stWallSegs(i).ItWallLClm.k(k).EnPoint.ptX
                            y2 = stWallSegs(i).ItWallLClm.k(k).EnPoint.ptY

                            j = 0
                            ' Runs exactly twice, for entries 0 and 1, so both edge-line entries
                            ' must exist. When a segment end lies within 0.001 of one end of an
                            ' edge line in both x and y, it moves to that edge line's other end.
                            ' Example: a segment ending at (100, 0) and an edge line from (100, 0)
                            ' to (100, 50) gives the segment a new end at (100, 50).
                            Do
                                '追加のＬ線（line1）の始終点を取得
                                x3 = stAddEdgLines(i).ItWallLClm.k(j).StPoint.ptX
                                y3 = stAddEdgLines(i).ItWallLClm.k(j).StPoint.ptY
                                x4 = stAddEdgLines(i).ItWallLClm.k(j).EnPoint.ptX
                                y4 = stAddEdgLines(i).ItWallLClm.k(j).EnPoint.ptY

                                If Math.Abs(x2 - x3) < 0.001 And Math.Abs(y2 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptX = x4
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptY = y4
                                ElseIf Math.Abs(x2 - x4) < 0.001 And Math.Abs(y2 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptX = x3
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptY = y3
                                End If

                                If Math.Abs(x1 - x3) < 0.001 And Math.Abs(y1 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptX = x4
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptY = y4
                                ElseIf Math.Abs(x1 - x4) < 0.001 And Math.Abs(y1 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptX = x3
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptY = y3
                                End If

                                j += 1
                            Loop Until j = 2

                            '追加のＲ線（line2）の始終点を取得
                            '線分結合の確認

                            j = 0
                            ' Same check against the right-side edge lines, still updating the
                            ' left segment.
                            Do
                                x3 = stAddEdgLines(i).ItWallRClm.k(j).StPoint.ptX
                                y3 = stAddEdgLines(i).ItWallRClm.k(j).StPoint.ptY
                                x4 = stAddEdgLines(i).ItWallRClm.k(j).EnPoint.ptX
                                y4 = stAddEdgLines(i).ItWallRClm.k(j).EnPoint.ptY


                                If Math.Abs(x2 - x3) < 0.001 And Math.Abs(y2 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptX = x4
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptY = y4
                                ElseIf Math.Abs(x2 - x4) < 0.001 And Math.Abs(y2 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptX = x3
                                    stWallSegs(i).ItWallLClm.k(k).EnPoint.ptY = y3
                                End If

                                If Math.Abs(x1 - x3) < 0.001 And Math.Abs(y1 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptX = x4
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptY = y4
                                ElseIf Math.Abs(x1 - x4) < 0.001 And Math.Abs(y1 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptX = x3
                                    stWallSegs(i).ItWallLClm.k(k).StPoint.ptY = y3
                                End If

                                j += 1
                            Loop Until j = 2

                        Next

                        ' The right segments get the same treatment against the edge lines of both
                        ' sides.
                        Num4 = UBound(stWallSegs(i).ItWallRClm.k)

                        ' 壁右線（line2）を構成する線分を取得
                        For k = 0 To Num4
                            '壁右線（line2）の始終点を取得
                            x1 = stWallSegs(i).ItWallRClm.k(k).StPoint.ptX
                            y1 = stWallSegs(i).ItWallRClm.k(k).StPoint.ptY
                            x2 = stWallSegs(i).ItWallRClm.k(k).EnPoint.ptX
                            y2 = stWallSegs(i).ItWallRClm.k(k).EnPoint.ptY

                            j = 0
                            '追加のＬ線（line1）の始終点を取得
                            Do
                                x3 = stAddEdgLines(i).ItWallLClm.k(j).StPoint.ptX
                                y3 = stAddEdgLines(i).ItWallLClm.k(j).StPoint.ptY
                                x4 = stAddEdgLines(i).ItWallLClm.k(j).EnPoint.ptX
                                y4 = stAddEdgLines(i).ItWallLClm.k(j).EnPoint.ptY

                                If Math.Abs(x2 - x3) < 0.001 And Math.Abs(y2 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptX = x4
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptY = y4
                                ElseIf Math.Abs(x2 - x4) < 0.001 And Math.Abs(y2 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptX = x3
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptY = y3
                                End If

                                If Math.Abs(x1 - x3) < 0.001 And Math.Abs(y1 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptX = x4
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptY = y4
                                ElseIf Math.Abs(x1 - x4) < 0.001 And Math.Abs(y1 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptX = x3
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptY = y3
                                End If

                                j += 1
                            Loop Until j = 2
                            j = 0

                            '追加のＲ線（line2）の始終点を取得
                            '線分結合の確認
                            Do
                                x3 = stAddEdgLines(i).ItWallRClm.k(j).StPoint.ptX
                                y3 = stAddEdgLines(i).ItWallRClm.k(j).StPoint.ptY
                                x4 = stAddEdgLines(i).ItWallRClm.k(j).EnPoint.ptX
                                y4 = stAddEdgLines(i).ItWallRClm.k(j).EnPoint.ptY

                                If Math.Abs(x2 - x3) < 0.001 And Math.Abs(y2 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptX = x4
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptY = y4
                                ElseIf Math.Abs(x2 - x4) < 0.001 And Math.Abs(y2 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptX = x3
                                    stWallSegs(i).ItWallRClm.k(k).EnPoint.ptY = y3
                                End If

                                If Math.Abs(x1 - x3) < 0.001 And Math.Abs(y1 - y3) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptX = x4
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptY = y4
                                ElseIf Math.Abs(x1 - x4) < 0.001 And Math.Abs(y1 - y4) < 0.001 Then
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptX = x3
                                    stWallSegs(i).ItWallRClm.k(k).StPoint.ptY = y3
                                End If

                                j += 1
                            Loop Until j = 2

                        Next
                        ' Writes the adjusted segments. A segment is skipped only when all four
                        ' coordinates are exactly 0, which is how unused entries appear; any
                        ' nonzero coordinate gets it written.
                        Num4 = UBound(stWallSegs(i).ItWallLClm.k)

                        For k = 0 To Num4
                            x1 = stWallSegs(i).ItWallLClm.k(k).StPoint.ptX
                            y1 = stWallSegs(i).ItWallLClm.k(k).StPoint.ptY
                            x2 = stWallSegs(i).ItWallLClm.k(k).EnPoint.ptX
                            y2 = stWallSegs(i).ItWallLClm.k(k).EnPoint.ptY
                            If Not x1 = 0 Or Not y1 = 0 Or Not x2 = 0 Or Not y2 = 0 Then
                                Num2 = UBound(sArrayJ)
                                sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                                ReDim Preserve sArrayJ(Num2 + 1)
                            End If
                        Next

                        Num4 = UBound(stWallSegs(i).ItWallRClm.k)
                        For k = 0 To Num4
                            x1 = stWallSegs(i).ItWallRClm.k(k).StPoint.ptX
                            y1 = stWallSegs(i).ItWallRClm.k(k).StPoint.ptY
                            x2 = stWallSegs(i).ItWallRClm.k(k).EnPoint.ptX
                            y2 = stWallSegs(i).ItWallRClm.k(k).EnPoint.ptY
                            If Not x1 = 0 Or Not y1 = 0 Or Not x2 = 0 Or Not y2 = 0 Then
                                Num2 = UBound(sArrayJ)
                                sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                                ReDim Preserve sArrayJ(Num2 + 1)
                            End If
                        Next

                        ' The two trim lines, entries 0 and 1, use the same all-zero skip.
                        x1 = stAddTrmLines(i).ItWallClm.k(0).StPoint.ptX
                        y1 = stAddTrmLines(i).ItWallClm.k(0).StPoint.ptY
                        x2 = stAddTrmLines(i).ItWallClm.k(0).EnPoint.ptX
                        y2 = stAddTrmLines(i).ItWallClm.k(0).EnPoint.ptY
                        If Not x1 = 0 Or Not y1 = 0 Or Not x2 = 0 Or Not y2 = 0 Then
                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                            ReDim Preserve sArrayJ(Num2 + 1)
                        End If
                        x1 = stAddTrmLines(i).ItWallClm.k(1).StPoint.ptX
                        y1 = stAddTrmLines(i).ItWallClm.k(1).StPoint.ptY
                        x2 = stAddTrmLines(i).ItWallClm.k(1).EnPoint.ptX
                        y2 = stAddTrmLines(i).ItWallClm.k(1).EnPoint.ptY
                        If Not x1 = 0 Or Not y1 = 0 Or Not x2 = 0 Or Not y2 = 0 Then
                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                            ReDim Preserve sArrayJ(Num2 + 1)
                        End If

                    End If
                Next
            End If
        End If
        ' The review window is filled batch by batch, walls first and then doors and windows, and
        ' is shown modally. When it closes, Dnstr fills RvwLines, and those lines are appended after
        ' the windows below.
        If AdptFlag = True Then
            ' Shown only as a notice when openings are on and automatic opening-width adjustment
            ' is off; processing carries on afterwards.
            If KaikoFlag = True Then
                If KaikWAdjstFlg = False Then
                    MessageBox.Show("開口幅自動調整モードがオフの際は、壁が適切に形成できない場合があります。",
                                    "注意")
                End If
            End If

            '壁返し用
            ' データリストをセット
            NewForm1.WallMakeMode = True
            NewForm1.MaxWallWidth = MaxWallWidth
            ' No wall lines go to the form when EachLine is empty, since UBound is then -1.
            Num3 = UBound(EachLine)
            If Num3 > -1 Then
                If WorkMode = 1 Then
                    Dim LastIdx As Integer = UBound(stWalls)
                    If LastIdx > -1 Then
                        ' Left lines take indices 0 to LastIdx and right lines continue from Num3 +
                        ' 1. When there are as many walls as EachLine entries, the two runs fill 0
                        ' to LastIdx*2+1 without a gap, matching the bound given here.
                        NewForm1.LineBoundary(LastIdx * 2 + 1)
                        For i = 0 To LastIdx
                            x1 = stWalls(i).ItWallL.StPoint.ptX
                            y1 = stWalls(i).ItWallL.StPoint.ptY
                            x2 = stWalls(i).ItWallL.EnPoint.ptX
                            y2 = stWalls(i).ItWallL.EnPoint.ptY
                            NewForm1.DnLine(x1, y1, x2, y2, iScale, i)
                        Next

                        For i = 0 To LastIdx
                            x1 = stWalls(i).ItWallR.StPoint.ptX
                            y1 = stWalls(i).ItWallR.StPoint.ptY
                            x2 = stWalls(i).ItWallR.EnPoint.ptX
                            y2 = stWalls(i).ItWallR.EnPoint.ptY
                            NewForm1.DnLine(x1, y1, x2, y2, iScale, i + Num3 + 1)
                        Next
                        NewForm1.OldNumAdd(LastIdx * 2 + 2)

                    End If
                ElseIf WorkMode = 2 Then
                    ' In WorkMode 2 each wall sends up to four separate batches: its left
                    ' segments, its right segments, and then each trim line on its own. Every
                    ' batch uses the same order of calls: LineBoundary with the highest index,
                    ' DnLine for each line numbered from 0, then OldNumAdd with the line count.
                    For idx = 0 To Num3
                        Dim LastIdx As Integer = -1
                        For i = 0 To UBound(stWallSegs(idx).ItWallLClm.k)
                            ' The first entry whose start is exactly (0,0) ends the list, so LastIdx
                            ' ends as the index of the last entry before it.
                            If stWallSegs(idx).ItWallLClm.k(i).StPoint.ptX = 0 And stWallSegs(idx).ItWallLClm.k(i).StPoint.ptY = 0 Then Exit For
                            LastIdx += 1
                        Next
                        ' A wall whose first left segment starts at (0,0) sends no left batch at
                        ' all.
                        If LastIdx > -1 Then
                            '0に対しNothingクラスを考慮した数　LastIdx
                            NewForm1.LineBoundary(LastIdx)
                            For i = 0 To LastIdx
                                x1 = stWallSegs(idx).ItWallLClm.k(i).StPoint.ptX
                                y1 = stWallSegs(idx).ItWallLClm.k(i).StPoint.ptY
                                x2 = stWallSegs(idx).ItWallLClm.k(i).EnPoint.ptX
                                y2 = stWallSegs(idx).ItWallLClm.k(i).EnPoint.ptY
                                NewForm1.DnLine(x1, y1, x2, y2, iScale, i)
                            Next
                            NewForm1.OldNumAdd(LastIdx + 1)
                        End If
                        LastIdx = -1
                        For i = 0 To UBound(stWallSegs(idx).ItWallRClm.k)
                            If stWallSegs(idx).ItWallRClm.k(i).StPoint.ptX = 0 And stWallSegs(idx).ItWallRClm.k(i).StPoint.ptY = 0 Then Exit For
                            LastIdx += 1
                        Next
                        If LastIdx > -1 Then
                            NewForm1.LineBoundary(LastIdx)
                            For i = 0 To LastIdx
                                x1 = stWallSegs(idx).ItWallRClm.k(i).StPoint.ptX
                                y1 = stWallSegs(idx).ItWallRClm.k(i).StPoint.ptY
                                x2 = stWallSegs(idx).ItWallRClm.k(i).EnPoint.ptX
                                y2 = stWallSegs(idx).ItWallRClm.k(i).EnPoint.ptY
                                NewForm1.DnLine(x1, y1, x2, y2, iScale, i)
                            Next
                            NewForm1.OldNumAdd(LastIdx + 1)
                        End If

                        ' A trim line is sent unless its start is exactly (0,0); unlike the file
                        ' output above, its end is not checked.
                        If Not (stAddTrmLines(idx).ItWallClm.k(0).StPoint.ptX = 0 And stAddTrmLines(idx).ItWallClm.k(0).StPoint.ptY = 0) Then
                            NewForm1.LineBoundary(0)

                            x1 = stAddTrmLines(idx).ItWallClm.k(0).StPoint.ptX
                            y1 = stAddTrmLines(idx).ItWallClm.k(0).StPoint.ptY
                            x2 = stAddTrmLines(idx).ItWallClm.k(0).EnPoint.ptX
                            y2 = stAddTrmLines(idx).ItWallClm.k(0).EnPoint.ptY

                            NewForm1.DnLine(x1, y1, x2, y2, iScale, 0)
                            NewForm1.OldNumAdd(1)
                        End If
                        If Not (stAddTrmLines(idx).ItWallClm.k(1).StPoint.ptX = 0 And stAddTrmLines(idx).ItWallClm.k(1).StPoint.ptY = 0) Then
                            NewForm1.LineBoundary(0)

                            x1 = stAddTrmLines(idx).ItWallClm.k(1).StPoint.ptX
                            y1 = stAddTrmLines(idx).ItWallClm.k(1).StPoint.ptY
                            x2 = stAddTrmLines(idx).ItWallClm.k(1).EnPoint.ptX
                            y2 = stAddTrmLines(idx).ItWallClm.k(1).EnPoint.ptY

                            NewForm1.DnLine(x1, y1, x2, y2, iScale, 0)
                            NewForm1.OldNumAdd(1)
                        End If
                    Next
                End If
            End If


            If KaikoFlag = True Then
                If Not stTategu Is Nothing Then
                    ' Doors send two batches, all left lines and then all right lines, each
                    ' numbered from 0 and counted as UBound + 1.
                    NewForm1.LineBoundary(UBound(stTategu))
                    For idx = 0 To UBound(stTategu)
                        ' 開始座標と終了座標
                        x1 = stTategu(idx).Left.StPoint.ptX
                        y1 = stTategu(idx).Left.StPoint.ptY
                        x2 = stTategu(idx).Left.EnPoint.ptX
                        y2 = stTategu(idx).Left.EnPoint.ptY

                        NewForm1.DnLine(x1, y1, x2, y2, iScale, idx)

                    Next
                    NewForm1.OldNumAdd(1 + UBound(stTategu))
                    NewForm1.LineBoundary(UBound(stTategu))

                    For idx = 0 To UBound(stTategu)
                        ' 開始座標と終了座標
                        x1 = stTategu(idx).Right.StPoint.ptX
                        y1 = stTategu(idx).Right.StPoint.ptY
                        x2 = stTategu(idx).Right.EnPoint.ptX
                        y2 = stTategu(idx).Right.EnPoint.ptY

                        NewForm1.DnLine(x1, y1, x2, y2, iScale, idx)

                    Next
                    NewForm1.OldNumAdd(1 + UBound(stTategu))
                    '開口戻し用ここまで

                End If
            End If
            ' Windows go to the form the same way as doors, a left batch followed by a right
            ' batch.
            If MadoFlag = True Then
                If Not stMado Is Nothing Then
                    NewForm1.LineBoundary(UBound(stMado))

                    For idx = 0 To UBound(stMado)
                        ' 開始座標と終了座標
                        x1 = stMado(idx).Left.StPoint.ptX
                        y1 = stMado(idx).Left.StPoint.ptY
                        x2 = stMado(idx).Left.EnPoint.ptX
                        y2 = stMado(idx).Left.EnPoint.ptY

                        NewForm1.DnLine(x1, y1, x2, y2, iScale, idx)

                    Next
                    NewForm1.OldNumAdd(1 + UBound(stMado))
                    NewForm1.LineBoundary(UBound(stMado))

                    For idx = 0 To UBound(stMado)
                        ' 開始座標と終了座標
                        x1 = stMado(idx).Right.StPoint.ptX
                        y1 = stMado(idx).Right.StPoint.ptY
                        x2 = stMado(idx).Right.EnPoint.ptX
                        y2 = stMado(idx).Right.EnPoint.ptY

                        NewForm1.DnLine(x1, y1, x2, y2, iScale, idx)

                    Next
                    NewForm1.OldNumAdd(1 + UBound(stMado))
                End If
            End If

            ' データリスト作成完了
            NewForm1.ShowDialog()
            ' データを文字列配列にセットする
            NewForm1.Dnstr(RvwLines)

        End If

        '分割せず、クラスのまま走らせる必要あり
        If CndMode_Kaiko = 0 Then
            If KaikoFlag Then
                If Not stTategu Is Nothing Then
                    For idx = 0 To UBound(stTategu)
                        ' 開始座標と終了座標
                        x1 = stTategu(idx).Left.StPoint.ptX
                        y1 = stTategu(idx).Left.StPoint.ptY
                        x2 = stTategu(idx).Left.EnPoint.ptX
                        y2 = stTategu(idx).Left.EnPoint.ptY
                        ' Each door adds its left line and then its right line before the next
                        ' door is handled.
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                        x1 = stTategu(idx).Right.StPoint.ptX
                        y1 = stTategu(idx).Right.StPoint.ptY
                        x2 = stTategu(idx).Right.EnPoint.ptX
                        y2 = stTategu(idx).Right.EnPoint.ptY
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                    Next
                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "lg" & sCngLayerGT
                    ReDim Preserve sArrayJ(Num2 + 1)

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "ly" & sCngLayerYT
                    ReDim Preserve sArrayJ(Num2 + 1)

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "lc" & iTtgLnType
                    ReDim Preserve sArrayJ(Num2 + 1)

                    For idx = 0 To UBound(stTategu)
                        ' The threshold line is written only when swing drawing is off, and the
                        ' center line only when KaikCntrLnFlag is set; both can be written for the
                        ' same door.
                        If KaikKisekiFlag = False Then
                            ' 開始座標と終了座標
                            x1 = stTategu(idx).Sikiri.StPoint.ptX
                            y1 = stTategu(idx).Sikiri.StPoint.ptY
                            x2 = stTategu(idx).Sikiri.EnPoint.ptX
                            y2 = stTategu(idx).Sikiri.EnPoint.ptY
                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                            ReDim Preserve sArrayJ(Num2 + 1)
                        End If
                        If KaikCntrLnFlag = True Then
                            x1 = stTategu(idx).Center.StPoint.ptX
                            y1 = stTategu(idx).Center.StPoint.ptY
                            x2 = stTategu(idx).Center.EnPoint.ptX
                            y2 = stTategu(idx).Center.EnPoint.ptY

                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                            ReDim Preserve sArrayJ(Num2 + 1)

                        End If
                        ' Swing output: KisekiLn1 is written, its start is taken as the arc center
                        ' with rds1 as the radius, and the arc spans the angles of KisekiLn1's end
                        ' and KisekiLn2's start as seen from that center.
                        If KaikKisekiFlag Then
                            Dim rd As Double

                            x1 = stTategu(idx).KisekiLn1.StPoint.ptX
                            y1 = stTategu(idx).KisekiLn1.StPoint.ptY
                            x2 = stTategu(idx).KisekiLn1.EnPoint.ptX
                            y2 = stTategu(idx).KisekiLn1.EnPoint.ptY

                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2

                            ReDim Preserve sArrayJ(Num2 + 1)

                            c1x = x1
                            c1y = y1
                            rd = stTategu(idx).rds1

                            x1 = stTategu(idx).KisekiLn1.EnPoint.ptX
                            y1 = stTategu(idx).KisekiLn1.EnPoint.ptY
                            x2 = stTategu(idx).KisekiLn2.StPoint.ptX
                            y2 = stTategu(idx).KisekiLn2.StPoint.ptY

                            ' The angles are computed only when the two points are more than 0.1
                            ' apart in x or y and neither is exactly (0,0). Otherwise StAng and
                            ' EdAng keep the values from the previous arc, since they are declared
                            ' for the whole method; for the first arc they start at 0.
                            If Not (Math.Abs(x1 - x2) < 0.1 And Math.Abs(y1 - y2) < 0.1 Or (x1 = 0 And y1 = 0) Or (x2 = 0 And y2 = 0)) Then
                                ' Angle of the point around the center in radians, from -π to π. A
                                ' point within 0.1 of the center's vertical or horizontal gets an
                                ' exact ±π/2, 0 or π; otherwise atan of the absolute slope is
                                ' moved into the right quadrant. Example: center (0,0) and point
                                ' (-100, 100) give atan(1) = π/4, and since x is left of the
                                ' center and y is not below it, StAng = π - π/4 = 3π/4.
                                If Math.Abs(x1 - c1x) < 0.1 Then
                                    If y1 > c1y Then
                                        StAng = pai * 0.5
                                    ElseIf y1 < c1y Then
                                        StAng = pai * -0.5
                                    End If
                                ElseIf Math.Abs(y1 - c1y) < 0.1 Then
                                    If x1 > c1x Then
                                        StAng = 0
                                    ElseIf x1 < c1x Then
                                        StAng = pai
                                    End If
                                Else
                                    StAng = Math.Abs(Math.Atan((y1 - c1y) / (x1 - c1x)))

                                    If (x1 - c1x < 0) And (y1 - c1y >= 0) Then
                                        StAng = pai - StAng
                                    ElseIf (x1 - c1x >= 0) And (y1 - c1y < 0) Then
                                        StAng *= -1
                                    ElseIf (x1 - c1x < 0) And (y1 - c1y < 0) Then
                                        StAng = StAng - pai
                                    End If
                                End If

                                ' Same angle rule for KisekiLn2's start, giving EdAng.
                                If Math.Abs(x2 - c1x) < 0.1 Then
                                    If y2 > c1y Then
                                        EdAng = pai * 0.5
                                    ElseIf y2 < c1y Then
                                        EdAng = pai * -0.5
                                    End If
                                ElseIf Math.Abs(y2 - c1y) < 0.1 Then
                                    If x2 > c1x Then
                                        EdAng = 0
                                    ElseIf x2 < c1x Then
                                        EdAng = pai
                                    End If
                                Else
                                    EdAng = Math.Abs(Math.Atan((y2 - c1y) / (x2 - c1x)))

                                    If (x2 - c1x < 0) And (y2 - c1y >= 0) Then
                                        EdAng = pai - EdAng
                                    ElseIf (x2 - c1x >= 0) And (y2 - c1y < 0) Then
                                        EdAng *= -1
                                    ElseIf (x2 - c1x < 0) And (y2 - c1y < 0) Then
                                        EdAng = EdAng - pai
                                    End If

                                End If
                            End If

                            ' The pair is kept when EdAng lies a quarter turn counterclockwise of
                            ' StAng, directly or after adding 2π to EdAng; otherwise the arc
                            ' becomes a quarter turn starting at EdAng. Example: StAng 0 and EdAng
                            ' π/2 are kept, while StAng π/2 and EdAng 0 become 0 and π/2.
                            If Math.Abs(StAng + pai * 0.5 - EdAng) < 0.1 Then

                            ElseIf Math.Abs(StAng + pai * 0.5 - (EdAng + pai * 2)) < 0.1 Then

                            Else
                                StAng = EdAng
                                EdAng = StAng + (pai * 0.5)
                            End If
                            ' Both angles go through MyCal.RadToDeg before the record 'ci center-x
                            ' center-y radius start end' is written.
                            SakiRd = MyCal.RadToDeg(StAng)
                            ClsPnt = MyCal.RadToDeg(EdAng)
                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = "ci " & c1x & " " & c1y & " " & rd & " " & SakiRd & " " & ClsPnt
                            ReDim Preserve sArrayJ(Num2 + 1)
                            iThirT += 1

                            ' Types 1 and 2 have a second leaf: KisekiLn2 is written, its start
                            ' becomes the new center with radius rds2, and the arc is taken from
                            ' KisekiLn2's end toward KisekiLn1's start with the same angle rules.
                            If stTategu(idx).Type = 1 Or stTategu(idx).Type = 2 Then
                                x1 = stTategu(idx).KisekiLn2.StPoint.ptX
                                y1 = stTategu(idx).KisekiLn2.StPoint.ptY
                                x2 = stTategu(idx).KisekiLn2.EnPoint.ptX
                                y2 = stTategu(idx).KisekiLn2.EnPoint.ptY

                                Num2 = UBound(sArrayJ)
                                sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                                ReDim Preserve sArrayJ(Num2 + 1)

                                c1x = x1
                                c1y = y1
                                rd = stTategu(idx).rds2

                                x1 = stTategu(idx).KisekiLn2.EnPoint.ptX
                                y1 = stTategu(idx).KisekiLn2.EnPoint.ptY
                                x2 = stTategu(idx).KisekiLn1.StPoint.ptX
                                y2 = stTategu(idx).KisekiLn1.StPoint.ptY

                                If Not (Math.Abs(x1 - x2) < 0.1 And Math.Abs(y1 - y2) < 0.1 Or (x1 = 0 And y1 = 0) Or (x2 = 0 And y2 = 0)) Then
                                    If Math.Abs(x1 - c1x) < 0.1 Then
                                        If y1 > c1y Then
                                            StAng = pai * 0.5
                                        ElseIf y1 < c1y Then
                                            StAng = pai * -0.5
                                        End If
                                    ElseIf Math.Abs(y1 - c1y) < 0.1 Then
                                        If x1 > c1x Then
                                            StAng = 0
                                        ElseIf x1 < c1x Then
                                            StAng = pai
                                        End If
                                    Else
                                        StAng = Math.Abs(Math.Atan((y1 - c1y) / (x1 - c1x)))

                                        If x1 - c1x < 0 And y1 - c1y >= 0 Then
                                            StAng = pai - StAng
                                        ElseIf (x1 - c1x >= 0) And (y1 - c1y < 0) Then
                                            StAng *= -1
                                        ElseIf (x1 - c1x < 0) And (y1 - c1y < 0) Then
                                            StAng = StAng - pai
                                        End If

                                    End If

                                    If Math.Abs(x2 - c1x) < 0.1 Then
                                        If y2 > c1y Then
                                            EdAng = pai * 0.5
                                        ElseIf y2 < c1y Then
                                            EdAng = pai * -0.5
                                        End If
                                    ElseIf Math.Abs(y2 - c1y) < 0.1 Then
                                        If x2 > c1x Then
                                            EdAng = 0
                                        ElseIf x2 < c1x Then
                                            EdAng = pai
                                        End If
                                    Else
                                        EdAng = Math.Abs(Math.Atan((y2 - c1y) / (x2 - c1x)))

                                        If (x2 - c1x < 0) And (y2 - c1y >= 0) Then
                                            EdAng = pai - EdAng
                                        ElseIf x2 - c1x >= 0 And y2 - c1y < 0 Then
                                            EdAng *= -1
                                        ElseIf (x2 - c1x < 0) And (y2 - c1y < 0) Then
                                            EdAng = EdAng - pai
                                        End If
                                    End If
                                End If

                                If Math.Abs(StAng + pai * 0.5 - EdAng) < 0.1 Then

                                ElseIf Math.Abs(StAng + pai * 0.5 - (EdAng + pai * 2)) < 0.1 Then

                                Else
                                    StAng = EdAng
                                    EdAng = StAng + (pai * 0.5)
                                End If
                                SakiRd = MyCal.RadToDeg(StAng)
                                ClsPnt = MyCal.RadToDeg(EdAng)
                                Num2 = UBound(sArrayJ)
                                sArrayJ(Num2) = "ci " & c1x & " " & c1y & " " & rd & " " & SakiRd & " " & ClsPnt
                                ReDim Preserve sArrayJ(Num2 + 1)
                                iThirT += 1
                            End If
                        End If
                    Next

                End If

            End If
        End If

        ' Window lines are written only when CndMode_Mado is 0 and windows are on. Each window's
        ' threshold and the lines joining its sides are written with the door settings; the target
        ' group, layer and the BscWght line type are then restored before the left and right lines
        ' of every window.
        If CndMode_Mado = 0 Then
            If MadoFlag Then
                If Not stMado Is Nothing Then
                    Num3 = UBound(stMado)
                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "lg" & sCngLayerGT
                    ReDim Preserve sArrayJ(Num2 + 1)
                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "ly" & sCngLayerYT
                    ReDim Preserve sArrayJ(Num2 + 1)
                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "lc" & iTtgLnType
                    ReDim Preserve sArrayJ(Num2 + 1)

                    For idx = 0 To Num3
                        x1 = stMado(idx).Sikiri.StPoint.ptX
                        y1 = stMado(idx).Sikiri.StPoint.ptY
                        x2 = stMado(idx).Sikiri.EnPoint.ptX
                        y2 = stMado(idx).Sikiri.EnPoint.ptY
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)

                        x1 = stMado(idx).Left.StPoint.ptX
                        y1 = stMado(idx).Left.StPoint.ptY
                        x2 = stMado(idx).Right.StPoint.ptX
                        ' Joins the starts of the left and right lines, and the next record joins
                        ' their ends, so each window's two sides are linked at both ends.
                        y2 = stMado(idx).Right.StPoint.ptY
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                        x1 = stMado(idx).Left.EnPoint.ptX
                        y1 = stMado(idx).Left.EnPoint.ptY
                        x2 = stMado(idx).Right.EnPoint.ptX
                        y2 = stMado(idx).Right.EnPoint.ptY
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)

                    Next

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "lg" & sCngLayerG
                    ReDim Preserve sArrayJ(Num2 + 1)

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "ly" & sCngLayerY
                    ReDim Preserve sArrayJ(Num2 + 1)

                    Num2 = UBound(sArrayJ)
                    ' BscWght is the value TextIn took from the file's first 'lc' line, so the
                    ' window sides share the line type of the source file.
                    sArrayJ(Num2) = "lc" & BscWght
                    ReDim Preserve sArrayJ(Num2 + 1)

                    For idx = 0 To Num3
                        x1 = stMado(idx).Left.StPoint.ptX
                        y1 = stMado(idx).Left.StPoint.ptY
                        x2 = stMado(idx).Left.EnPoint.ptX
                        y2 = stMado(idx).Left.EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)

                        x1 = stMado(idx).Right.StPoint.ptX
                        y1 = stMado(idx).Right.StPoint.ptY
                        x2 = stMado(idx).Right.EnPoint.ptX
                        y2 = stMado(idx).Right.EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                    Next
                End If

            End If
        End If

        ' The lines returned by the review form come last, with empty strings skipped; the Nothing
        ' and UBound checks leave the array unchanged when the form hands back no lines.
        If AdptFlag = True Then
            If Not RvwLines Is Nothing Then
                If UBound(RvwLines) > -1 Then
                    For idx = 0 To UBound(RvwLines)
                        If RvwLines(idx) <> "" Then
                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = RvwLines(idx)
                            ReDim Preserve sArrayJ(Num2 + 1)
                        End If
                    Next
                End If
            End If
        End If


        ' Fills the free slot left by the last append, so the array ends with '#' and has no empty
        ' element. When nothing was appended, this slot is the kept '#' line itself, or the first
        ' remaining line if there was none. TextOut2 starts appending at this same slot.
        Num2 = UBound(sArrayJ)
        sArrayJ(Num2) = "#"

    End Sub
    ''' <summary>
    ''' Appends the text and symbol records to the array TextOut built: floor areas and their total,
    ''' effective areas, room names or shifted copies of the file's own texts, column outlines,
    ''' dimension lines with labels, and an optional erase record. It begins by overwriting
    ''' TextOut's closing '#', ends with a new '#', and writes sArrayJ to sFilePathJ. Every text
    ''' size is siTxtTypeH or siTxtTypeW from TextOut divided by the source scale iScale.
    ''' </summary>
    Public Sub TextOut2()

        Dim LyrScale(15) As Double
        Dim StsNm As String
        Dim OyaSqW As Double
        Dim gLyr_Y As Integer
        Dim YsnSqW As String
        Dim SituW As Double
        Dim Num2 As Integer
        Dim Num3 As Integer
        Dim Num4 As Integer
        Dim Num5 As Integer
        Dim idx As Integer
        Dim idx2 As Integer
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim x4 As Double
        Dim y4 As Double
        Dim iSitsuName As String
        Dim YsnSitsuArea As String
        Dim SitsuArea As Double
        Dim XPoint As Double
        Dim YPoint As Double
        Dim MojiAngX As Double
        Dim MojiAngY As Double
        Dim LyrNum As Integer
        Dim NewSitsu As Integer
        Dim NewSitsuA As Integer
        Dim k As Integer

        Dim SitsuYukouArea As Double
        Dim w1 As Double
        Dim w2 As Double
        Dim w3 As Double
        Dim w4 As Double
        Dim w5 As Double
        Dim w6 As Double
        Dim w7 As Double
        Dim w8 As Double
        Dim w9 As Double
        Dim w10 As Double
        Dim w11 As Double
        Dim c1x As Double
        Dim c1y As Double
        Dim m As Integer
        Dim Str3 As String
        Dim ixSharp As Integer
        Dim itCenter As Double
        Dim YukouSitsuHead As String
        Dim YukouSitsuTrmr As String
        Dim SakiRd As Double
        Dim LineN As Integer
        Dim WallAreaHead As String
        Dim WallAreaTrmr As String
        Dim YSnWallArea As String
        Dim WallArea As Double
        Dim sArray(9) As String
        Dim sArrayH(9) As String
        Dim NumArrayHc(9) As Integer
        Dim SitsuMojiNumH As Double
        Dim SitsuMojiNumW As Double
        Dim Echcn As Integer
        Dim EchMojiH As String
        Dim StTtgu As ENTER_TEN
        Dim EdTtgu As ENTER_TEN
        Dim sStTtgu As STR_TEN
        Dim sEdTtgu As STR_TEN
        Dim StSkr As ENTER_TEN
        Dim EdSkr As ENTER_TEN
        Dim sStSkr As STR_TEN
        Dim sEdSkr As STR_TEN
        Dim BfrRd As Double
        Dim BfrMin As Double
        Dim sBfrRd As Double
        Dim CngX As Double
        Dim CngY As Double
        Dim sCngX As Double
        Dim sCngY As Double
        Dim c2x As Double
        Dim c2y As Double
        Dim s2x As Double
        Dim s2y As Double
        Dim sStTtgu1 As String
        Dim sEdTtgu1 As String
        Dim sStTtgu2 As String
        Dim sEdTtgu2 As String
        Dim AbtPnt As Double
        Dim ClsPnt As Double
        Dim iThirT As Integer
        Dim s As String
        Dim MojiScale As Double
        Dim Dis As Double
        Dim iDis As Double
        Dim ExCp As Double
        Dim sKisekiP1xy As String
        Dim sKisekiP2xy As String
        Dim ctxt As String
        Dim nm1 As Integer
        Dim YukouNum As Integer()
        Dim WAxisNum As Integer
        Dim aw As Double
        Dim siClm As Integer
        Dim dy(3) As Double
        Dim fromX As Double
        Dim fromY As Double
        Dim toX As Double
        Dim toY As Double
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim NumFromX As Integer
        Dim NumFromY As Integer
        Dim NumToX As Integer
        Dim NumToY As Integer
        Dim Cntr As Integer
        Dim moji As String
        Dim newCntr As Integer
        Dim oldFrX As Double
        Dim oldToX As Double
        Dim oldFrY As Double
        Dim oldToY As Double
        ' Horizontal shift for the re-emitted texts, divided by each text's own scale: with scale
        ' 0.01 a text moves 10000 / 0.01 = 1,000,000 units to the right.
        Dim sngValX As Single = 10000.0F
        ' Line spacing factor: stacked texts are placed 1.1 text heights apart.
        Dim sgSitsuH As Single = 1.1F
        ' Becomes 1 when room names are drawn without effective areas; it then adds half a spaced
        ' line, 1.1·height/scale/2, to the floor-area and name offsets.
        Dim sgSitsuV As Single = 0.0F

        If SitsuNameFlag = True Then
            If YukouFlag = False Then
                '床面積あり、有効面積なし
                sgSitsuV = 1.0F
            End If
        End If

        ' Floor areas are written only when CndMode_Square is 0 and SquareFlag is set. Rooms with
        ' zero area are skipped; the area is divided by 1,000,000 and formatted with iDecimal
        ' places. Example: 12,345,678 with two places gives '12.35'.
        If CndMode_Square = 0 Then
            If SquareFlag = True Then
                Dim Numx As Integer
                Dim XsnSq As String
                Dim XsnSitsuName As String

                Numx = UBound(stSitsu)
                For idx = 0 To Numx
                    Dim stSitsuArea As Double
                    If Not stSitsu(idx).Area = 0 Then
                        '床面積
                        stSitsuArea = stSitsu(idx).Area / 1000000.0#
                        Select Case iDecimal
                            Case 0
                                XsnSq = Format(stSitsuArea, "#,##0")
                            Case 1
                                XsnSq = Format(stSitsuArea, "#,##0.0")
                            Case 2
                                XsnSq = Format(stSitsuArea, "#,##0.00")
                            Case 3
                                XsnSq = Format(stSitsuArea, "#,##0.000")
                            Case 4
                                XsnSq = Format(stSitsuArea, "#,##0.0000")
                            Case 5
                                XsnSq = Format(stSitsuArea, "#,##0.00000")
                            Case 6
                                XsnSq = Format(stSitsuArea, "#,##0.000000")
                            Case Else
                                XsnSq = Format(stSitsuArea, "#,##0.000000")
                        End Select
                        ' A negative area is written as '0' followed by the unit; Jww_u2Flg 2
                        ' selects the 'ｍ^u2' suffix and any other value '㎡'.
                        If stSitsuArea < 0 Then
                            If Jww_u2Flg = 2 Then
                                XsnSq = "0" & "ｍ^u2"
                            Else
                                XsnSq = "0" & "㎡"
                            End If
                        Else
                            If Jww_u2Flg = 2 Then
                                XsnSq = XsnSq & "ｍ^u2"
                            Else
                                XsnSq = XsnSq & "㎡"
                            End If
                        End If
                        ' Three placements: centered at FocusPnt when the room has no name or
                        ' names are being drawn; when Iland is 0, at StsNmPnt lowered by 1.25 text
                        ' heights with no centering; otherwise centered at FocusPnt again. In the
                        ' centered cases Iland 1 lowers the point by 1.25 text heights.
                        If stSitsu(idx).SitsuName = "" Or SitsuNameFlag = True Then
                            ' Half the text width, counting each character as half the width
                            ' value: '12.35㎡' has 6 characters, so with width 3 and scale 0.01
                            ' this is 6·3/2 = 9, /0.01 = 900, /2 = 450. The height offset is half
                            ' a text height, 200 for height 4, plus 220 when sgSitsuV is 1.
                            SitsuMojiNumW = (Microsoft.VisualBasic.Len(XsnSq) * siTxtTypeW / 2) / iScale / 2

                            SitsuMojiNumH = (siTxtTypeH / iScale / 2) + sgSitsuV * ((siTxtTypeH / iScale) * sgSitsuH) / 2
                            If stSitsu(idx).Iland = 1 Then
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY - (siTxtTypeH / iScale) * 1.25
                            Else
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY
                            End If

                        ElseIf stSitsu(idx).Iland = 0 Then
                            SitsuMojiNumW = 0
                            SitsuMojiNumH = 0
                            XPoint = stSitsu(idx).StsNmPnt.ptX
                            YPoint = stSitsu(idx).StsNmPnt.ptY - (siTxtTypeH / iScale) * 1.25
                        Else
                            SitsuMojiNumW = Microsoft.VisualBasic.Len(XsnSq) * siTxtTypeW / 2 / iScale / 2

                            SitsuMojiNumH = (siTxtTypeH / iScale / 2) + sgSitsuV * ((siTxtTypeH / iScale) * sgSitsuH) / 2
                            If stSitsu(idx).Iland = 1 Then
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY - (siTxtTypeH / iScale) * 1.25
                            Else
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY
                            End If
                        End If
                        Num2 = UBound(sArrayJ)
                        ' Text record: the position, then 1 and 0 as the two direction numbers,
                        ' then a double quote and the text, the same shape TextIn parses.
                        sArrayJ(Num2) = "ch " & XPoint - SitsuMojiNumW & " " & YPoint - SitsuMojiNumH & " " & 1 & " " & 0 & " " & Chr(34) & XsnSq
                        ReDim Preserve sArrayJ(Num2 + 1)

                    End If
                Next

                ' The total is written only when TotalSq is nonzero and TotalFlg is 1, with a
                ' label prefix, centered 2.5 text heights above stWholeSum's focus point. Unlike
                ' room areas, a negative total is formatted as it is.
                If Not TotalSq = 0 Then
                    If TotalFlg = 1 Then
                        Dim stSitsuArea As Double

                        '床面積
                        stSitsuArea = TotalSq / 1000000.0#
                        Select Case iDecimal
                            Case 0
                                XsnSq = Format(stSitsuArea, "#,##0")
                            Case 1
                                XsnSq = Format(stSitsuArea, "#,##0.0")
                            Case 2
                                XsnSq = Format(stSitsuArea, "#,##0.00")
                            Case 3
                                XsnSq = Format(stSitsuArea, "#,##0.000")
                            Case 4
                                XsnSq = Format(stSitsuArea, "#,##0.0000")
                            Case 5
                                XsnSq = Format(stSitsuArea, "#,##0.00000")
                            Case 6
                                XsnSq = Format(stSitsuArea, "#,##0.000000")
                            Case Else
                                XsnSq = Format(stSitsuArea, "#,##0.000000")
                        End Select
                        'uがマイナスになると0.00002になるので注意
                        If Jww_u2Flg = 2 Then
                            XsnSq = "床面積：" & XsnSq & "ｍ^u2"
                        Else
                            XsnSq = "床面積：" & XsnSq & "㎡"
                        End If

                        SitsuMojiNumW = Microsoft.VisualBasic.Len(XsnSq) * siTxtTypeW / 2 / iScale / 2

                        SitsuMojiNumH = (siTxtTypeH / iScale / 2)
                        XPoint = stWholeSum.FocusPnt.ptX
                        YPoint = stWholeSum.FocusPnt.ptY + (siTxtTypeH / iScale) * 2.5

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = "ch " & XPoint - SitsuMojiNumW & " " & YPoint - SitsuMojiNumH & " " & 1 & " " & 0 & " " & Chr(34) & XsnSq
                        ReDim Preserve sArrayJ(Num2 + 1)
                    End If
                End If

            End If
        End If

        ' Effective areas are written only when CndMode_Yukou is 0 and YukouFlag is set. First,
        ' stYukou entries whose focus points lie closer than the widest wall in both x and y are
        ' paired, and the larger area of each pair is set to 0.
        If CndMode_Yukou = 0 Then
            If YukouFlag = True Then

                Dim wlWd As Double

                '壁芯で床（有効面積）が壁をまたいでいる時の処理
                'stAxis＝壁芯データの一次元リスト
                'stYukou＝有効面積データの一次元リスト
                ' StAxis(num).WallWideから壁厚を取得
                wlWd = 0

                ' With no axes the loop does not run and wlWd stays 0, so no pair can match, since
                ' the test needs a distance below it.
                For idx = 0 To UBound(stAxis)
                    '壁幅の最大値を判定　主に下屋で起こる
                    If stAxis(idx).WallWide > wlWd Then wlWd = stAxis(idx).WallWide
                Next
                Dim chNm(UBound(stYukou)) As Integer

                For idx = 0 To UBound(stYukou)
                    Dim ss1 As Double
                    Dim ss2 As Double

                    ss1 = stYukou(idx).FocusPnt.ptX
                    ss2 = stYukou(idx).FocusPnt.ptY
                    ' chNm(idx) ends as the first other entry with a nonzero area lying within
                    ' wlWd of idx in both x and y, or -1 when there is none; each miss writes -1
                    ' and the first hit stops the scan.
                    For idx2 = 0 To UBound(stYukou)
                        '面積0は問題外のため省く
                        '同じIndexを除外するが、AddListは除外できない
                        XPoint = stYukou(idx2).FocusPnt.ptX
                        YPoint = stYukou(idx2).FocusPnt.ptY

                        If (idx <> idx2 AndAlso Not stYukou(idx2).Area = 0) And Math.Abs(ss1 - XPoint) < wlWd And Math.Abs(ss2 - YPoint) < wlWd Then
                            chNm(idx) = idx2
                            Exit For
                        Else
                            chNm(idx) = -1
                        End If
                    Next
                Next

                'chkmin=面積・chkmin2=面積
                For idx = 0 To UBound(stYukou)
                    ' Of a matched pair, the entry with the larger area is zeroed. Example: areas
                    ' 10 and 8 within range of each other leave 8 and set 10 to 0. Equal areas are
                    ' both kept, and an entry whose partner is already 0 is left alone.
                    If Not chNm(idx) = -1 Then
                        Dim chkmin As Double = stYukou(idx).Area
                        Dim chkmin2 As Double = stYukou(chNm(idx)).Area
                        If Not chkmin2 = 0 And chkmin > chkmin2 Then
                            stYukou(idx).Area = 0
                        End If
                    End If
                Next

                Dim Numx As Integer
                Dim XsnSq As String
                Dim XsnYukouSq As String
                Dim XsnSitsuName As String

                Numx = UBound(stSitsu)
                For idx = 0 To Numx
                    Dim stSitsuArea As Double
                    '有効面積
                    If Not stSitsu(idx).YukouArea = 0 Then
                        stSitsuArea = stSitsu(idx).YukouArea / 1000000.0#
                        Select Case iDecimal
                            Case 0
                                XsnYukouSq = Format(stSitsuArea, "#,###")
                            Case 1
                                XsnYukouSq = Format(stSitsuArea, "#,###.0")
                            Case 2
                                XsnYukouSq = Format(stSitsuArea, "#,###.00")
                            Case 3
                                XsnYukouSq = Format(stSitsuArea, "#,###.000")
                            Case 4
                                XsnYukouSq = Format(stSitsuArea, "#,###.0000")
                            Case 5
                                XsnYukouSq = Format(stSitsuArea, "#,###.00000")
                            Case 6
                                XsnYukouSq = Format(stSitsuArea, "#,###.000000")
                            Case Else
                                XsnYukouSq = Format(stSitsuArea, "#,###.000000")
                        End Select
                        '有効面積
                        If Jww_u2Flg = 2 Then XsnYukouSq = "(" & XsnYukouSq & "ｍ^u2)" Else XsnYukouSq = "(" & XsnYukouSq & "㎡)"
                        If stSitsu(idx).SitsuName = "" Or SitsuNameFlag = True Then
                            SitsuMojiNumW = (Microsoft.VisualBasic.Len(XsnYukouSq) * siTxtTypeW / 2) / iScale / 2
                            ' SquareFlag is a Boolean used as a number, and True is -1 in Visual
                            ' Basic, so when floor areas are drawn this subtracts minus one spaced
                            ' line and lowers the text by 1.1 text heights. Example: height 4 and
                            ' scale 0.01 give 200 without floor areas and 200 + 440 = 640 with
                            ' them.
                            SitsuMojiNumH = siTxtTypeH / iScale / 2 - SquareFlag * (siTxtTypeH / iScale) * sgSitsuH
                            If stSitsu(idx).Iland = 1 Then
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY - (siTxtTypeH / iScale) * 1.25
                            Else
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY
                            End If
                        ElseIf stSitsu(idx).Iland = 0 Then
                            ' For Iland 0 the x offset is half of one character's half width,
                            ' whatever the text length, and the same Boolean term subtracts one
                            ' spaced line from y when floor areas are drawn.
                            SitsuMojiNumW = siTxtTypeW / 2 / iScale / 2
                            SitsuMojiNumH = 0
                            XPoint = stSitsu(idx).StsNmPnt.ptX
                            YPoint = stSitsu(idx).StsNmPnt.ptY - (siTxtTypeH / iScale) * 1.25 + SquareFlag * (siTxtTypeH / iScale) * sgSitsuH
                        Else
                            SitsuMojiNumW = Microsoft.VisualBasic.Len(XsnYukouSq) * siTxtTypeW / 2 / iScale / 2
                            SitsuMojiNumH = siTxtTypeH / iScale / 2 - SquareFlag * (siTxtTypeH / iScale) * sgSitsuH
                            If stSitsu(idx).Iland = 1 Then
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY - (siTxtTypeH / iScale) * 1.25
                            Else
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY
                            End If
                        End If

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = "ch " & XPoint - SitsuMojiNumW & " " & YPoint - SitsuMojiNumH & " " & 1 & " " & 0 & " " & Chr(34) & XsnYukouSq
                        ReDim Preserve sArrayJ(Num2 + 1)

                    End If
                Next
            End If
        End If

        ' Room names are written only when CndMode_SitsuName is 0 and SitsuNameFlag is set: from
        ' stSitsu when it exists and SituJWNameFlg is 1, and from stSitsuName only when stSitsu is
        ' Nothing. When names are off, DleatFlag instead re-emits the texts TextIn collected.
        If CndMode_SitsuName = 0 Then
            If SitsuNameFlag = True Then
                If Not stSitsu Is Nothing Then
                    If SituJWNameFlg = 1 Then
                        Num3 = UBound(stSitsu)
                        For idx = 0 To Num3
                            StsNm = stSitsu(idx).SitsuName
                            ' Names count each character at the full width value, unlike area
                            ' text. The height offset is half a text height minus one spaced line,
                            ' which places the name above the point: for height 4 and scale 0.01
                            ' it is 200 - 440 = -240, so y rises by 240; with sgSitsuV 1 it
                            ' becomes -20.
                            SitsuMojiNumW = (Microsoft.VisualBasic.Len(StsNm) * siTxtTypeW / iScale) / 2
                            SitsuMojiNumH = (siTxtTypeH / iScale) / 2 - ((siTxtTypeH / iScale) * sgSitsuH) + (sgSitsuV * ((siTxtTypeH / iScale) * sgSitsuH) / 2)
                            If stSitsu(idx).Iland = 1 Then
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY - (siTxtTypeH / iScale) * 1.25
                            Else
                                XPoint = stSitsu(idx).FocusPnt.ptX
                                YPoint = stSitsu(idx).FocusPnt.ptY
                            End If

                            Num4 = UBound(sArrayJ)
                            sArrayJ(Num4) = "ch " & XPoint - SitsuMojiNumW & " " & YPoint - SitsuMojiNumH & " " & 1 & " " & 0 & " " & Chr(34) & StsNm
                            ReDim Preserve sArrayJ(Num4 + 1)

                        Next
                    End If
                ElseIf Not stSitsuName Is Nothing Then
                    ' Names from stSitsuName are sized and placed the same way, using each entry's
                    ' Position in place of FocusPnt.
                    Num3 = UBound(stSitsuName)
                    For idx = 0 To Num3
                        StsNm = stSitsuName(idx).Name
                        SitsuMojiNumW = (Microsoft.VisualBasic.Len(StsNm) * siTxtTypeW / iScale) / 2
                        SitsuMojiNumH = (siTxtTypeH / iScale) / 2 - ((siTxtTypeH / iScale) * sgSitsuH) + (sgSitsuV * ((siTxtTypeH / iScale) * sgSitsuH) / 2)
                        If stSitsuName(idx).Iland = 1 Then
                            XPoint = stSitsuName(idx).Position.ptX
                            YPoint = stSitsuName(idx).Position.ptY - (siTxtTypeH / iScale) * 1.25
                        Else
                            XPoint = stSitsuName(idx).Position.ptX
                            YPoint = stSitsuName(idx).Position.ptY
                        End If

                        Num4 = UBound(sArrayJ)
                        sArrayJ(Num4) = "ch " & XPoint - SitsuMojiNumW & " " & YPoint - SitsuMojiNumH & " " & 1 & " " & 0 & " " & Chr(34) & StsNm
                        ReDim Preserve sArrayJ(Num4 + 1)

                    Next
                End If
            ElseIf DleatFlag = True Then
                If Not stEnterMojiH Is Nothing Then
                    Num5 = UBound(stEnterMojiH)
                    For idx = 0 To Num5
                        MojiScale = stEnterMojiH(idx).Scale
                        'もし左側ならば-→＋
                        XPoint = stEnterMojiH(idx).Moji.ptX + sngValX / MojiScale
                        YPoint = stEnterMojiH(idx).Moji.ptY
                        MojiAngX = stEnterMojiH(idx).Moji.angX
                        MojiAngY = stEnterMojiH(idx).Moji.angY
                        ctxt = stEnterMojiH(idx).Moji.EchMoji

                        Num4 = UBound(sArrayJ)
                        sArrayJ(Num4) = "lg" & stEnterMojiH(idx).lg
                        ReDim Preserve sArrayJ(Num4 + 1)

                        Num4 = UBound(sArrayJ)
                        sArrayJ(Num4) = "ly" & stEnterMojiH(idx).ly
                        ReDim Preserve sArrayJ(Num4 + 1)

                        If Not stEnterMojiH(idx).cn = 0 Then
                            Num4 = UBound(sArrayJ)
                            sArrayJ(Num4) = "cn" & stEnterMojiH(idx).cn
                            ReDim Preserve sArrayJ(Num4 + 1)
                        End If

                        Num4 = UBound(sArrayJ)
                        ' Direction numbers and text are written back as TextIn read them, with
                        ' the double quote restored in front of the text.
                        sArrayJ(Num4) = "ch " & XPoint & " " & YPoint & " " & MojiAngX & " " & MojiAngY & " " & Chr(34) & ctxt
                        ReDim Preserve sArrayJ(Num4 + 1)

                    Next
                End If
                ' Vertical texts follow the same pattern, except that a cn of 0 writes the
                ' four-number 'cn' line back from cn_f, and the record starts with 'cv'.
                If Not stEnterMojiV Is Nothing Then
                    Num5 = UBound(stEnterMojiV)
                    '縦文字
                    For idx = 0 To Num5
                        MojiScale = stEnterMojiV(idx).Scale
                        'もし左側ならば-→＋
                        XPoint = stEnterMojiV(idx).Moji.ptX + sngValX / MojiScale
                        YPoint = stEnterMojiV(idx).Moji.ptY
                        MojiAngX = stEnterMojiV(idx).Moji.angX
                        MojiAngY = stEnterMojiV(idx).Moji.angY
                        ctxt = stEnterMojiV(idx).Moji.EchMoji

                        Num4 = UBound(sArrayJ)
                        sArrayJ(Num4) = "lg" & stEnterMojiV(idx).lg
                        ReDim Preserve sArrayJ(Num4 + 1)

                        Num4 = UBound(sArrayJ)
                        sArrayJ(Num4) = "ly" & stEnterMojiV(idx).ly
                        ReDim Preserve sArrayJ(Num4 + 1)

                        If stEnterMojiV(idx).cn = 0 Then
                            Num4 = UBound(sArrayJ)
                            ' Rebuilt as 'cn' followed by cn_f(0), which TextIn always sets to 0,
                            ' and the four stored numbers separated by spaces.
                            sArrayJ(Num4) = "cn" & stEnterMojiV(idx).cn_f(0) & " " & stEnterMojiV(idx).cn_f(1) & " " & stEnterMojiV(idx).cn_f(2) & " " & stEnterMojiV(idx).cn_f(3) & " " & stEnterMojiV(idx).cn_f(4)
                            ReDim Preserve sArrayJ(Num4 + 1)
                        Else
                            Num4 = UBound(sArrayJ)
                            sArrayJ(Num4) = "cn" & stEnterMojiV(idx).cn
                            ReDim Preserve sArrayJ(Num4 + 1)
                        End If

                        Num4 = UBound(sArrayJ)
                        sArrayJ(Num4) = "cv " & XPoint & " " & YPoint & " " & MojiAngX & " " & MojiAngY & " " & Chr(34) & ctxt
                        ReDim Preserve sArrayJ(Num4 + 1)

                    Next
                End If
            End If
        End If

        ' Columns: line type 5 is set, then each polygon in ClmPolyXY and ClmPolyWV is written as
        ' four lines, j(0) to j(1), j(1) to j(2), j(2) to j(3) and j(3) back to j(0), so every
        ' entry needs four points.
        If HashiraFlag Then
            Num2 = UBound(sArrayJ)
            sArrayJ(Num2) = "lc" & 5
            ReDim Preserve sArrayJ(Num2 + 1)
            If Not ClmPolyXY Is Nothing Then
                Num3 = UBound(ClmPolyXY)
                For idx = 0 To Num3
                    x1 = ClmPolyXY(idx).j(0).ptX
                    y1 = ClmPolyXY(idx).j(0).ptY
                    x2 = ClmPolyXY(idx).j(1).ptX
                    y2 = ClmPolyXY(idx).j(1).ptY
                    x3 = ClmPolyXY(idx).j(2).ptX
                    y3 = ClmPolyXY(idx).j(2).ptY
                    x4 = ClmPolyXY(idx).j(3).ptX
                    y4 = ClmPolyXY(idx).j(3).ptY

                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num4 + 1)
                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x2 & " " & y2 & " " & x3 & " " & y3
                    ReDim Preserve sArrayJ(Num4 + 1)
                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x3 & " " & y3 & " " & x4 & " " & y4
                    ReDim Preserve sArrayJ(Num4 + 1)
                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x4 & " " & y4 & " " & x1 & " " & y1
                    ReDim Preserve sArrayJ(Num4 + 1)

                Next

            End If
            If Not ClmPolyWV Is Nothing Then
                Num3 = UBound(ClmPolyWV)
                For idx = 0 To Num3
                    x1 = ClmPolyWV(idx).j(0).ptX
                    y1 = ClmPolyWV(idx).j(0).ptY
                    x2 = ClmPolyWV(idx).j(1).ptX
                    y2 = ClmPolyWV(idx).j(1).ptY
                    x3 = ClmPolyWV(idx).j(2).ptX
                    y3 = ClmPolyWV(idx).j(2).ptY
                    x4 = ClmPolyWV(idx).j(3).ptX
                    y4 = ClmPolyWV(idx).j(3).ptY

                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num4 + 1)
                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x2 & " " & y2 & " " & x3 & " " & y3
                    ReDim Preserve sArrayJ(Num4 + 1)
                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x3 & " " & y3 & " " & x4 & " " & y4
                    ReDim Preserve sArrayJ(Num4 + 1)
                    Num4 = UBound(sArrayJ)
                    sArrayJ(Num4) = x4 & " " & y4 & " " & x1 & " " & y1
                    ReDim Preserve sArrayJ(Num4 + 1)

                Next

            End If
        End If
        ' Dimensions are written under sCngLayerGS, sCngLayerYS and iSnpLnType. Each of the four
        ' axis groups XAxis, YAxis, WAxis and VAxis is written only when it has more than one
        ' entry, from stSunpoX, stSunpoY, stSunpoW and stSunpoV respectively, in the same way.
        If SunpoFlag = True Then
            '寸法デバッグ始まり
            Num2 = UBound(sArrayJ)
            sArrayJ(Num2) = "lg" & sCngLayerGS
            ReDim Preserve sArrayJ(Num2 + 1)

            Num2 = UBound(sArrayJ)
            sArrayJ(Num2) = "ly" & sCngLayerYS
            ReDim Preserve sArrayJ(Num2 + 1)

            Num2 = UBound(sArrayJ)
            sArrayJ(Num2) = "lc" & iSnpLnType
            ReDim Preserve sArrayJ(Num2 + 1)

            If Not XAxis Is Nothing Then
                If UBound(XAxis) > 0 Then
                    '内面寸法用
                    Dim rd As Double

                    ' rd is the radius of the full circle, 0 to 360, drawn at the start of every
                    ' EachPnt line.
                    rd = stSunpoX.EdgeCR

                    ' Main and Main2 are written first as plain line records.
                    x1 = stSunpoX.Main.StPoint.ptX
                    y1 = stSunpoX.Main.StPoint.ptY
                    x2 = stSunpoX.Main.EnPoint.ptX
                    y2 = stSunpoX.Main.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    x1 = stSunpoX.Main2.StPoint.ptX
                    y1 = stSunpoX.Main2.StPoint.ptY
                    x2 = stSunpoX.Main2.EnPoint.ptX
                    y2 = stSunpoX.Main2.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    For idx = 0 To UBound(stSunpoX.EachPnt)
                        ' 開始座標と終了座標
                        x1 = stSunpoX.EachPnt(idx).StPoint.ptX
                        y1 = stSunpoX.EachPnt(idx).StPoint.ptY
                        x2 = stSunpoX.EachPnt(idx).EnPoint.ptX
                        y2 = stSunpoX.EachPnt(idx).EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                        Num2 = UBound(sArrayJ)
                        ' Each EachPnt line is followed by its circle record 'ci x y radius 0 360'
                        ' centered on the line's start.
                        sArrayJ(Num2) = "ci " & x1 & " " & y1 & " " & rd & " " & 0 & " " & 360
                        ReDim Preserve sArrayJ(Num2 + 1)

                        ' A label goes between the starts of entries idx-1 and idx for every idx
                        ' except 0 and UBound - 1: with entries 0 to 3, labels are written for idx
                        ' 1 and 3. The label text is Dstns(idx) formatted to a whole number.
                        If Not idx = 0 And Not idx = UBound(stSunpoX.EachPnt) - 1 Then

                            x3 = stSunpoX.EachPnt(idx - 1).StPoint.ptX
                            y3 = stSunpoX.EachPnt(idx - 1).StPoint.ptY

                            x4 = (x1 + x3) / 2
                            y4 = (y1 + y3) / 2

                            moji = Format(stSunpoX.Dstns(idx), "0")
                            Dis = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                            iDis = Math.Round(Dis, 0)
                            'もし左側ならば-→＋
                            Dim cnX As Double
                            Dim cnY As Double

                            ' The label's direction numbers are the raw difference vector. It is
                            ' reversed when both parts are negative, when it points down-right
                            ' more steeply than 45 degrees, or up-left less steeply than 45
                            ' degrees, and cX and cY are reversed with it. Example: (-100, -50)
                            ' becomes (100, 50), while (-100, 0) stays as it is because the y
                            ' tests need a nonzero value.
                            cnX = x1 - x3
                            cnY = y1 - y3
                            Dim cX = MyCal.AxisToUnitC(x1, y1, x3, y3).amtX
                            Dim cY = MyCal.AxisToUnitC(x1, y1, x3, y3).amtY
                            If cnX < 0 And cnY < 0 Then
                                cnX *= -1
                                cnY *= -1
                                cX *= -1
                                cY *= -1
                            ElseIf cnX > 0 And cnY < 0 Then
                                If Math.Abs(cnY / cnX) > 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            ElseIf cnX < 0 And cnY > 0 Then
                                If Math.Abs(cnY / cnX) < 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            End If
                            ' The label moves from the midpoint along (cX, cY) by a quarter of its
                            ' character count times the width value over the scale: '1820' with
                            ' width 3 and scale 0.01 gives 4·3/0.01 = 1200, then /2/2 = 300.
                            x4 += cX * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2
                            y4 += cY * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2


                            Num2 = UBound(sArrayJ)
                            ' Dimension labels use the difference vector as their direction
                            ' numbers, so each label follows the direction of the segment it
                            ' measures.
                            sArrayJ(Num2) = "ch " & x4 & " " & y4 & " " & cnX & " " & cnY & " " & Chr(34) & moji

                            ReDim Preserve sArrayJ(Num2 + 1)

                        End If
                    Next
                End If

            End If

            ' Same output for the YAxis group, from stSunpoY.
            If Not YAxis Is Nothing Then
                If UBound(YAxis) > 0 Then
                    '内面寸法用
                    Dim rd As Double

                    rd = stSunpoY.EdgeCR

                    x1 = stSunpoY.Main.StPoint.ptX
                    y1 = stSunpoY.Main.StPoint.ptY
                    x2 = stSunpoY.Main.EnPoint.ptX
                    y2 = stSunpoY.Main.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    x1 = stSunpoY.Main2.StPoint.ptX
                    y1 = stSunpoY.Main2.StPoint.ptY
                    x2 = stSunpoY.Main2.EnPoint.ptX
                    y2 = stSunpoY.Main2.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    For idx = 0 To UBound(stSunpoY.EachPnt)
                        ' 開始座標と終了座標
                        x1 = stSunpoY.EachPnt(idx).StPoint.ptX
                        y1 = stSunpoY.EachPnt(idx).StPoint.ptY
                        x2 = stSunpoY.EachPnt(idx).EnPoint.ptX
                        y2 = stSunpoY.EachPnt(idx).EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = "ci " & x1 & " " & y1 & " " & rd & " " & 0 & " " & 360
                        ReDim Preserve sArrayJ(Num2 + 1)

                        If Not idx = 0 And Not idx = UBound(stSunpoY.EachPnt) - 1 Then

                            x3 = stSunpoY.EachPnt(idx - 1).StPoint.ptX
                            y3 = stSunpoY.EachPnt(idx - 1).StPoint.ptY

                            x4 = (x1 + x3) / 2
                            y4 = (y1 + y3) / 2

                            moji = Format(stSunpoY.Dstns(idx), "0")
                            Dis = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                            iDis = Math.Round(Dis, 0)
                            'もし左側ならば-→＋
                            Dim cnX As Double
                            Dim cnY As Double

                            cnX = x1 - x3
                            cnY = y1 - y3
                            Dim cX = MyCal.AxisToUnitC(x1, y1, x3, y3).amtX
                            Dim cY = MyCal.AxisToUnitC(x1, y1, x3, y3).amtY
                            If cnX < 0 And cnY < 0 Then
                                cnX *= -1
                                cnY *= -1
                                cX *= -1
                                cY *= -1
                            ElseIf cnX > 0 And cnY < 0 Then
                                If Math.Abs(cnY / cnX) > 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            ElseIf cnX < 0 And cnY > 0 Then
                                If Math.Abs(cnY / cnX) < 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            End If
                            x4 += cX * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2
                            y4 += cY * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2


                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = "ch " & x4 & " " & y4 & " " & cnX & " " & cnY & " " & Chr(34) & moji

                            ReDim Preserve sArrayJ(Num2 + 1)

                        End If
                    Next
                End If

            End If
            ' Same output for the WAxis group, from stSunpoW.
            If Not WAxis Is Nothing Then
                If UBound(WAxis) > 0 Then
                    '内面寸法用
                    Dim rd As Double

                    rd = stSunpoW.EdgeCR

                    x1 = stSunpoW.Main.StPoint.ptX
                    y1 = stSunpoW.Main.StPoint.ptY
                    x2 = stSunpoW.Main.EnPoint.ptX
                    y2 = stSunpoW.Main.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    x1 = stSunpoW.Main2.StPoint.ptX
                    y1 = stSunpoW.Main2.StPoint.ptY
                    x2 = stSunpoW.Main2.EnPoint.ptX
                    y2 = stSunpoW.Main2.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    For idx = 0 To UBound(stSunpoW.EachPnt)
                        ' 開始座標と終了座標
                        x1 = stSunpoW.EachPnt(idx).StPoint.ptX
                        y1 = stSunpoW.EachPnt(idx).StPoint.ptY
                        x2 = stSunpoW.EachPnt(idx).EnPoint.ptX
                        y2 = stSunpoW.EachPnt(idx).EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = "ci " & x1 & " " & y1 & " " & rd & " " & 0 & " " & 360
                        ReDim Preserve sArrayJ(Num2 + 1)

                        If Not idx = 0 And Not idx = UBound(stSunpoW.EachPnt) - 1 Then

                            x3 = stSunpoW.EachPnt(idx - 1).StPoint.ptX
                            y3 = stSunpoW.EachPnt(idx - 1).StPoint.ptY

                            x4 = (x1 + x3) / 2
                            y4 = (y1 + y3) / 2

                            moji = Format(stSunpoW.Dstns(idx), "0")
                            Dis = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                            iDis = Math.Round(Dis, 0)
                            'もし左側ならば-→＋
                            Dim cnX As Double
                            Dim cnY As Double

                            cnX = x1 - x3
                            cnY = y1 - y3
                            Dim cX = MyCal.AxisToUnitC(x1, y1, x3, y3).amtX
                            Dim cY = MyCal.AxisToUnitC(x1, y1, x3, y3).amtY
                            If cnX < 0 And cnY < 0 Then
                                cnX *= -1
                                cnY *= -1
                                cX *= -1
                                cY *= -1
                            ElseIf cnX > 0 And cnY < 0 Then
                                If Math.Abs(cnY / cnX) > 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            ElseIf cnX < 0 And cnY > 0 Then
                                If Math.Abs(cnY / cnX) < 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            End If
                            x4 += cX * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2
                            y4 += cY * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2


                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = "ch " & x4 & " " & y4 & " " & cnX & " " & cnY & " " & Chr(34) & moji

                            ReDim Preserve sArrayJ(Num2 + 1)

                        End If
                    Next
                End If

            End If
            ' Same output for the VAxis group, from stSunpoV.
            If Not VAxis Is Nothing Then
                If UBound(VAxis) > 0 Then
                    '内面寸法用
                    Dim rd As Double

                    rd = stSunpoV.EdgeCR

                    x1 = stSunpoV.Main.StPoint.ptX
                    y1 = stSunpoV.Main.StPoint.ptY
                    x2 = stSunpoV.Main.EnPoint.ptX
                    y2 = stSunpoV.Main.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    x1 = stSunpoV.Main2.StPoint.ptX
                    y1 = stSunpoV.Main2.StPoint.ptY
                    x2 = stSunpoV.Main2.EnPoint.ptX
                    y2 = stSunpoV.Main2.EnPoint.ptY

                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                    ReDim Preserve sArrayJ(Num2 + 1)

                    For idx = 0 To UBound(stSunpoV.EachPnt)
                        ' 開始座標と終了座標
                        x1 = stSunpoV.EachPnt(idx).StPoint.ptX
                        y1 = stSunpoV.EachPnt(idx).StPoint.ptY
                        x2 = stSunpoV.EachPnt(idx).EnPoint.ptX
                        y2 = stSunpoV.EachPnt(idx).EnPoint.ptY

                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = x1 & " " & y1 & " " & x2 & " " & y2
                        ReDim Preserve sArrayJ(Num2 + 1)
                        Num2 = UBound(sArrayJ)
                        sArrayJ(Num2) = "ci " & x1 & " " & y1 & " " & rd & " " & 0 & " " & 360
                        ReDim Preserve sArrayJ(Num2 + 1)

                        If Not idx = 0 And Not idx = UBound(stSunpoV.EachPnt) - 1 Then

                            x3 = stSunpoV.EachPnt(idx - 1).StPoint.ptX
                            y3 = stSunpoV.EachPnt(idx - 1).StPoint.ptY

                            x4 = (x1 + x3) / 2
                            y4 = (y1 + y3) / 2

                            moji = Format(stSunpoV.Dstns(idx), "0")
                            Dis = Math.Sqrt((x1 - x3) ^ 2 + (y1 - y3) ^ 2)
                            iDis = Math.Round(Dis, 0)
                            'もし左側ならば-→＋
                            Dim cnX As Double
                            Dim cnY As Double

                            cnX = x1 - x3
                            cnY = y1 - y3
                            Dim cX = MyCal.AxisToUnitC(x1, y1, x3, y3).amtX
                            Dim cY = MyCal.AxisToUnitC(x1, y1, x3, y3).amtY
                            If cnX < 0 And cnY < 0 Then
                                cnX *= -1
                                cnY *= -1
                                cX *= -1
                                cY *= -1
                            ElseIf cnX > 0 And cnY < 0 Then
                                If Math.Abs(cnY / cnX) > 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            ElseIf cnX < 0 And cnY > 0 Then
                                If Math.Abs(cnY / cnX) < 1 Then
                                    cnX *= -1
                                    cnY *= -1
                                    cX *= -1
                                    cY *= -1
                                End If
                            End If
                            x4 += cX * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2
                            y4 += cY * ((Microsoft.VisualBasic.Len(moji) * siTxtTypeW / iScale) / 2) / 2


                            Num2 = UBound(sArrayJ)
                            sArrayJ(Num2) = "ch " & x4 & " " & y4 & " " & cnX & " " & cnY & " " & Chr(34) & moji

                            ReDim Preserve sArrayJ(Num2 + 1)

                        End If
                    Next
                End If

            End If
        End If
        ' When DleatFlag is set the user must confirm the erase, and the message adds a note when
        ' ReadNum is above -1. Only Yes appends the 'hd' record; No leaves the array as it is.
        If DleatFlag = True Then
            Dim iReadNum As Integer
            Dim Dialog As DialogResult
            If ReadNum > -1 Then
                Dialog = MessageBox.Show("選択した元図を消去します。宜しいですか?" & vbNewLine & "（最後の壁セットが消去されます。）",
                                         "消去確認",
                                         MessageBoxButtons.YesNo,
                                         MessageBoxIcon.Question)
            Else
                Dialog = MessageBox.Show("選択した元図を消去します。宜しいですか?",
                                         "消去確認",
                                         MessageBoxButtons.YesNo,
                                         MessageBoxIcon.Question)
            End If

            'ここから削除
            Select Case Dialog
                Case System.Windows.Forms.DialogResult.Yes
                    Num2 = UBound(sArrayJ)
                    sArrayJ(Num2) = "hd"
                    ReDim Preserve sArrayJ(Num2 + 1)
            End Select
        End If

        ' Closing '#' goes into the free slot left by the last append, or over TextOut's '#' when
        ' nothing was added.
        Num2 = UBound(sArrayJ)
        sArrayJ(Num2) = "#"

        ' Overwrites sFilePathJ, the file TextIn read, using the default code page; nothing is
        ' written when an earlier step throws.
        System.IO.File.WriteAllLines(sFilePathJ, sArrayJ, System.Text.Encoding.Default)

    End Sub
End Class

' Lays out column grid lines over a building outline and turns their crossings into column
' rectangles. ClmnAxisMake drives the work. It may reload the saved grid through ClmnDataIn and
' move it by how far the first or last axis line has shifted. It then rebuilds stGaisyuLn from the
' outline polyline, fills XClmnAxis, YClmnAxis, WClmnAxis and VClmnAxis with ClimCalcEst or with
' two ClimCalc calls, and saves through ClmnDataOut. ClmnMake runs afterwards on those arrays. All
' data passes through shared module state, so stGaisyuLn and SmplFlg must be set before ClimCalc
' reads them.
Option Strict Off
Imports System.IO
''' <summary>
''' Holds the column-grid routines. Apart from XAxisPre and YAxisPre, every array these methods read
''' or write is declared outside this class and shared with the rest of the program.
''' </summary>
Public Class ColumnWork
    ''' <summary>
    ''' Axis lines saved with the last grid. ClmnDataIn fills this from the NX section, and
    ''' ClmnAxisMake compares its first and last lines with the current XAxis to find how far the
    ''' plan has moved.
    ''' </summary>
    Dim XAxisPre() As Line
    ''' <summary>
    ''' Same as XAxisPre, filled from the NY section and compared with YAxis; it is tried only when
    ''' the X comparison finds no match.
    ''' </summary>
    Dim YAxisPre() As Line
    ''' <summary>
    ''' Builds the column lines for one axis set. A sweep line starts from whichever end axis line
    ''' lies on the outline and steps toward the other end by LnCdtn. It drops a column line each
    ''' time it meets an existing axis line, and also when the gap since the last placed line
    ''' reaches a candidate span. With Num above 1 it tries Num spans around KjnSpan under four
    ''' shift patterns, scores each layout, and returns the best span in DtmnAdjstSpn and the best
    ''' pattern in AdjstDfnFlg. With Num 1 it builds the layout for KjnSpan and RtnFlg.
    ''' </summary>
    Public Sub ClimCalc(ByVal Axis As String, ByVal KjnSpan As Integer, ByVal Num As Integer, ByVal SpnFlg As Integer, ByRef DtmnAdjstSpn As Integer, ByRef AdjstDfnFlg As Integer, ByVal RtnFlg As Integer, ByRef ErrFlg As Integer)
        '柱軸線作成関数

        Dim i As Integer, ip As Integer, ik As Integer, j As Integer, PtnCnt As Integer
        Dim tpx As Double, tpy As Double, tqx As Double, tqy As Double
        Dim ikLxst As Double, ikLyst As Double, ikLxen As Double, ikLyen As Double
        Dim RSxst As Double, RSyst As Double, RSxen As Double, RSyen As Double
        Dim NrlPxst As Double, NrlPyST As Double, NrlPxDE As Double, NrlPyDE As Double, MTSXst As Double, MTSYst As Double
        Dim MXSXst As Double, MXSYst As Double, MXSXen As Double, MXSYen As Double
        Dim MXEXst As Double, MXEYst As Double, MXEXen As Double, MXEYen As Double
        Dim RXst As Double, RYst As Double, RXen As Double, RYen As Double
        Dim Pxst As Double, PyST As Double, PxDE As Double, PyDE As Double
        Dim Tpx2 As Double, Tpy2 As Double, Tqx2 As Double, Tqy2 As Double
        Dim PtCrsX As Double, PtCrsY As Double, CrsXen As Double, CrsYen As Double
        Dim ipLxst As Double, ipLyst As Double, ipLxen As Double, ipLyen As Double
        Dim iaLxst As Double, iaLyst As Double, iaLxen As Double, iaLyen As Double
        Dim PxL1 As Double, PyL1 As Double, PxL2 As Double, PyL2 As Double
        Dim xRng As Integer, Si As Integer, Sj As Integer, LLCnt As Integer
        Dim ipd As Integer
        Dim LxDst1 As Double, LxDst2 As Double, LxDst3 As Double, CrsDst As Double
        Dim TmpArray3(3) As Double
        Dim WLn As Line()
        ' KijunDist is the candidate span under test, LnSts the shift pattern, LnCdtn the sweep
        ' step, LnScnDst the current sweep offset from the base, and IsctLnWid the hit window.
        Dim LnIntrvl As Integer, KijunDist As Integer, LnSts As Integer, LnCdtn As Integer, IsctLnWid As Integer, LnScnDst As Integer
        Dim LnDst As Double, DsPst As Double
        Dim LineSts As Integer, LineStsLst As Integer, LnShftDrctn As Integer, ShftFlg As Integer
        Dim IsctLngth As Double
        ' TmpList holds the indices of axis lines already handled during one candidate's sweep, so
        ' each line is used at most once per candidate.
        Dim TmpList As List(Of Integer) = New List(Of Integer)
        Dim jVal As Integer
        Dim itmLnLth As Double, ilLineWitdh As Double, Score As Double, BestScore As Double
        Dim TmpLineAuto As Line()
        Dim TmpLine As Line()
        Dim ShftLen As Double
        Dim LnFlg As Integer, BrkLCnt As Integer
        ' cLineSts records what the last event was. 1 is an outline hit, 2 a placed line matched
        ' while closing a bay, 3 an interior hit, 4 a placed line matched for an interior or
        ' inserted line, and 5 nothing yet in this pattern.
        Dim cLineSts As Integer = 0

        ' ErrFlg is cleared on entry, so a caller that shares one variable across axes sees only
        ' this call's result.
        ErrFlg = 0
        ' Any Axis other than X, Y or W reads VAxis, but the result is stored at the end only for
        ' the exact letters X, Y, W and V.
        If Axis = "X" Then
            TmpLineAuto = XAxis
        ElseIf Axis = "Y" Then
            TmpLineAuto = YAxis
        ElseIf Axis = "W" Then
            TmpLineAuto = WAxis
        Else
            TmpLineAuto = VAxis
        End If
        ' LnIntrvl is the step between candidate spans. Example: KjnSpan 9000 is not above 9000,
        ' so a non-four-sided outline (SmplFlg -1) gets 200, while 9500 gets 400; a four-sided
        ' outline halves both. Num 1 tries only KjnSpan itself, so the step is 0.
        If Num = 1 Then
            LnIntrvl = 0
        Else
            If SmplFlg = 1 Then
                If KjnSpan > 9000 Then
                    LnIntrvl = 200
                Else
                    LnIntrvl = 100
                End If
            Else
                If KjnSpan > 9000 Then
                    LnIntrvl = 400
                Else
                    LnIntrvl = 200
                End If
            End If
        End If
        If Not TmpLineAuto Is Nothing Then
            ' xRng is the last index. A single axis line (xRng 0) is copied through unchanged, and
            ' an absent set stores nothing.
            xRng = UBound(TmpLineAuto)

            If xRng > 0 Then

                ' The first axis line runs from tp to tq and the last from ikLst to ikLen; the
                ' later sweep uses one of these two as its base.
                tpx = TmpLineAuto(0).StPoint.ptX
                tpy = TmpLineAuto(0).StPoint.ptY
                tqx = TmpLineAuto(0).EnPoint.ptX
                tqy = TmpLineAuto(0).EnPoint.ptY
                ikLxst = TmpLineAuto(xRng).StPoint.ptX
                ikLyst = TmpLineAuto(xRng).StPoint.ptY
                ikLxen = TmpLineAuto(xRng).EnPoint.ptX
                ikLyen = TmpLineAuto(xRng).EnPoint.ptY
                ' DsPst is the LineSegDst result from the first line's start to the last line. It
                ' bounds the sweep, sizes WLn, and decides between sweeping (above 3000) and the
                ' plain two-line layout.
                DsPst = MyCal.LineSegDst(tpx, tpy, ikLxst, ikLyst, ikLxen, ikLyen)
                ' Four foot points pair each end of one line with the other line. LineSts is the
                ' PntFrmVecDrctn side of the first line's direction on which the foot of tq (a
                ' point on the last line) lies. LineStsLst is the side of the last line's
                ' direction on which the first line lies. One of the two becomes the sweep
                ' direction.
                RSxst = MyCal.NormalPntToSegLineC(tqx, tqy, ikLxst, ikLyst, ikLxen, ikLyen).ptX
                RSyst = MyCal.NormalPntToSegLineC(tqx, tqy, ikLxst, ikLyst, ikLxen, ikLyen).ptY
                LineSts = MyCal.PntFrmVecDrctn(RSxst, RSyst, tpx, tpy, tqx, tqy)
                NrlPxst = MyCal.NormalPntToSegLineC(ikLxst, ikLyst, tpx, tpy, tqx, tqy).ptX
                NrlPyST = MyCal.NormalPntToSegLineC(ikLxst, ikLyst, tpx, tpy, tqx, tqy).ptY
                LineStsLst = MyCal.PntFrmVecDrctn(NrlPxst, NrlPyST, ikLxst, ikLyst, ikLxen, ikLyen)
                RSxen = MyCal.NormalPntToSegLineC(tpx, tpy, ikLxst, ikLyst, ikLxen, ikLyen).ptX
                RSyen = MyCal.NormalPntToSegLineC(tpx, tpy, ikLxst, ikLyst, ikLxen, ikLyen).ptY
                NrlPxDE = MyCal.NormalPntToSegLineC(ikLxen, ikLyen, tpx, tpy, tqx, tqy).ptX
                NrlPyDE = MyCal.NormalPntToSegLineC(ikLxen, ikLyen, tpx, tpy, tqx, tqy).ptY
                ' MTS repeats the NrlPxst foot, which is the last line's start dropped onto the
                ' first line.
                MTSXst = MyCal.NormalPntToSegLineC(ikLxst, ikLyst, tpx, tpy, tqx, tqy).ptX
                MTSYst = MyCal.NormalPntToSegLineC(ikLxst, ikLyst, tpx, tpy, tqx, tqy).ptY
                ' MXS pairs each foot with the foot from the opposite end; MXE pairs feet from the
                ' same end. Take NormalPntToSegLineC as the perpendicular foot. First (0,0)-(10,0)
                ' with last (0,5)-(10,5) gives MXS (10,2.5)-(0,2.5). With the last line reversed
                ' to (10,5)-(0,5), both MXS ends fall on (5,2.5), and MXE gives (10,2.5)-(0,2.5).
                MXSXst = (RSxst + NrlPxDE) / 2
                MXSYst = (RSyst + NrlPyDE) / 2
                MXSXen = (RSxen + MTSXst) / 2
                MXSYen = (RSyen + MTSYst) / 2
                MXEXst = (RSxst + MTSXst) / 2
                MXEYst = (RSyst + MTSYst) / 2
                MXEXen = (RSxen + NrlPxDE) / 2
                MXEYen = (RSyen + NrlPyDE) / 2
                ' An MXS that has collapsed to a point (both ends within 0.01), as in the reversed
                ' case traced above, is replaced by the MXE pair. For Axis V, as for W, the
                ' midline goes to SymmtrcLnW.
                If Math.Abs(MXSXst - MXSXen) < 0.01 And Math.Abs(MXSYst - MXSYen) < 0.01 Then
                    If Axis = "X" Then
                        ' SymmtrcLnX, SymmtrcLnY and SymmtrcLnW keep the midline after this call,
                        ' and later ClimCalc calls for the same axis overwrite it.
                        SymmtrcLnX.StPoint.ptX = MXEXst
                        SymmtrcLnX.StPoint.ptY = MXEYst
                        SymmtrcLnX.EnPoint.ptX = MXEXen
                        SymmtrcLnX.EnPoint.ptY = MXEYen
                    ElseIf Axis = "Y" Then
                        SymmtrcLnY.StPoint.ptX = MXEXst
                        SymmtrcLnY.StPoint.ptY = MXEYst
                        SymmtrcLnY.EnPoint.ptX = MXEXen
                        SymmtrcLnY.EnPoint.ptY = MXEYen
                    Else
                        SymmtrcLnW.StPoint.ptX = MXEXst
                        SymmtrcLnW.StPoint.ptY = MXEYst
                        SymmtrcLnW.EnPoint.ptX = MXEXen
                        SymmtrcLnW.EnPoint.ptY = MXEYen
                    End If
                Else
                    If Axis = "X" Then
                        SymmtrcLnX.StPoint.ptX = MXSXst
                        SymmtrcLnX.StPoint.ptY = MXSYst
                        SymmtrcLnX.EnPoint.ptX = MXSXen
                        SymmtrcLnX.EnPoint.ptY = MXSYen
                    ElseIf Axis = "Y" Then
                        SymmtrcLnY.StPoint.ptX = MXSXst
                        SymmtrcLnY.StPoint.ptY = MXSYst
                        SymmtrcLnY.EnPoint.ptX = MXSXen
                        SymmtrcLnY.EnPoint.ptY = MXSYen
                    Else
                        SymmtrcLnW.StPoint.ptX = MXSXst
                        SymmtrcLnW.StPoint.ptY = MXSYst
                        SymmtrcLnW.EnPoint.ptX = MXSXen
                        SymmtrcLnW.EnPoint.ptY = MXSYen
                    End If
                End If
                ' myRng sets TmpLine's capacity per axis line. MinDst and MinDst2 track the
                ' nearest candidate ends, LnShftAcc the shift taken since the last closed bay, and
                ' ExMaxDst the bonus total.
                Dim myRng As Integer
                Dim MinDst As Double, MinDst2 As Double, LnShftAcc As Double
                Dim ExMaxDst As Integer, TmpLineSts As Integer
                Dim SmmLn As Line
                ' SmmLn is the midline used for the ExMaxDst bonuses. Axis V also reads SymmtrcLnW
                ' here.
                If Axis = "X" Then
                    SmmLn = SymmtrcLnX
                ElseIf Axis = "Y" Then
                    SmmLn = SymmtrcLnY
                ElseIf Axis = "W" Then
                    SmmLn = SymmtrcLnW
                Else
                    SmmLn = SymmtrcLnW
                End If
                i = 0

                tpx = TmpLineAuto(0).StPoint.ptX
                tpy = TmpLineAuto(0).StPoint.ptY
                tqx = TmpLineAuto(0).EnPoint.ptX
                tqy = TmpLineAuto(0).EnPoint.ptY

                i = 0

                ' R is the last axis line, the other possible base for the sweep.
                RXst = TmpLineAuto(xRng).StPoint.ptX
                RYst = TmpLineAuto(xRng).StPoint.ptY
                RXen = TmpLineAuto(xRng).EnPoint.ptX
                RYen = TmpLineAuto(xRng).EnPoint.ptY
                '柱を表示する区間終点の決定値

                If SpnFlg = 1 Then
                    ' LnCdtn is both the sweep step and the smallest gap that counts as a bay. It
                    ' is 100 when SpnFlg is 1 or the outline is four-sided, otherwise 500.
                    ' ClmnAxisMake passes SpnFlg 2.
                    LnCdtn = 100   '第一スパン配置制限距離
                ElseIf SmplFlg = 1 Then
                    LnCdtn = 100   '第一スパン配置制限距離
                Else
                    LnCdtn = 500   '第一スパン配置制限距離
                End If

                ' WLn holds the base line plus one line per sweep pass. The sweep runs
                ' DsPst/LnCdtn + 2 passes; for example, DsPst 10000 with LnCdtn 500 writes WLn(1)
                ' to WLn(22) of 0 to 23.
                ReDim WLn(CInt(DsPst / LnCdtn) + 3)
                Dim LineWitdh As Integer
                '内法スパンの両端が外周線に含まれているか判断し含まれていれば左右のWktMdrkをTqP0,TqP1と平行線の交点から決定して呼ぶ
                BrkLCnt = 0
                ' Looks for an outline edge parallel to the first axis line and less than 1 unit
                ' from it. A match makes the first axis line the base for the scan. LnShftDrctn
                ' takes the side on which the last axis line lies, so the scan moves toward it.
                For i = 0 To UBound(stGaisyuLn)

                    ' An outline edge counts when it is parallel to the first axis line and its
                    ' LineSegDst result from that line's start is under 1, meaning the axis line
                    ' runs along the outline there.
                    ikLxst = stGaisyuLn(i).StPoint.ptX
                    ikLyst = stGaisyuLn(i).StPoint.ptY
                    ikLxen = stGaisyuLn(i).EnPoint.ptX
                    ikLyen = stGaisyuLn(i).EnPoint.ptY

                    If MyCal.JdgParallelL(tpx, tpy, tqx, tqy, ikLxst, ikLyst, ikLxen, ikLyen) Then
                        If Math.Abs(MyCal.LineSegDst(tpx, tpy, ikLxst, ikLyst, ikLxen, ikLyen)) < 1 Then
                            Pxst = tpx
                            PyST = tpy
                            PxDE = tqx
                            PyDE = tqy
                            BrkLCnt = BrkLCnt + 1
                            LnShftDrctn = LineSts
                            ' LnFlg records which end became the base: 1 for the first line, 2 for
                            ' the last. It picks the index seeded into TmpList, so the sweep does
                            ' not take its own base as a hit.
                            LnFlg = 1
                            Exit For
                        End If
                    End If
                Next
                ' The last axis line is checked the same way. If it also lies on the outline, it
                ' overwrites the choice and BrkLCnt reaches 2.
                For i = 0 To UBound(stGaisyuLn)
                    ikLxst = stGaisyuLn(i).StPoint.ptX
                    ikLyst = stGaisyuLn(i).StPoint.ptY
                    ikLxen = stGaisyuLn(i).EnPoint.ptX
                    ikLyen = stGaisyuLn(i).EnPoint.ptY
                    If MyCal.JdgParallelL(RXst, RYst, RXen, RYen, ikLxst, ikLyst, ikLxen, ikLyen) Then
                        If Math.Abs(MyCal.LineSegDst(RXst, RYst, ikLxst, ikLyst, ikLxen, ikLyen)) < 1 Then
                            Pxst = RXst
                            PyST = RYst
                            PxDE = RXen
                            PyDE = RYen
                            BrkLCnt = BrkLCnt + 1
                            LnShftDrctn = LineStsLst
                            LnFlg = 2
                            Exit For
                        End If
                    End If
                Next

                ' With neither end line on the outline there is no base. The method returns
                ' without storing, so the axis's column array and DtmnAdjstSpn keep their previous
                ' values.
                If BrkLCnt = 0 Then
                    GoTo lastLine
                ElseIf BrkLCnt = 2 Then  ''内法スパンが重複している場合短い方を採用
                    ' When both end lines lie on the outline, the shorter one becomes the base. On
                    ' equal lengths the last line, set by the second loop, stays. Example: lengths
                    ' 12000 and 15000 pick the first line.
                    LxDst1 = Math.Sqrt((tqx - tpx) ^ 2 + (tqy - tpy) ^ 2)
                    LxDst2 = Math.Sqrt((RXen - RXst) ^ 2 + (RYen - RYst) ^ 2)
                    If LxDst1 < LxDst2 Then
                        Pxst = tpx
                        PyST = tpy
                        PxDE = tqx
                        PyDE = tqy
                        LnShftDrctn = LineSts
                        LnFlg = 1
                    End If
                End If

                '柱の中心線が外周線に含まれていれば、外周線の両端点（中心線の外周線断面上）を求める
                j = 0
                ' The base is stretched by 1000000 at both ends, so every offset copy crosses all
                ' axis and outline lines. The two calls fill TmpArray3 slots 0–1 and 2–3.
                For Each itm As Double In MyCal.LineSegExtend(PxDE, PyDE, Pxst, PyST, 1000000)

                    TmpArray3(j) = itm
                    j = j + 1

                Next
                For Each itm As Double In MyCal.LineSegExtend(Pxst, PyST, PxDE, PyDE, 1000000)

                    TmpArray3(j) = itm
                    j = j + 1

                Next
                WLn(0).StPoint.ptX = TmpArray3(0)
                WLn(0).StPoint.ptY = TmpArray3(1)
                WLn(0).EnPoint.ptX = TmpArray3(2)
                WLn(0).EnPoint.ptY = TmpArray3(3)
                ' tp and tq now hold the stretched base; MakeLine reloads it as MyCal's current
                ' line at every sweep pass.
                tpx = WLn(0).StPoint.ptX
                tpy = WLn(0).StPoint.ptY
                tqx = WLn(0).EnPoint.ptX
                tqy = WLn(0).EnPoint.ptY

                ' Only end lines more than 3000 apart are swept; closer ones give the two-line
                ' layout in the Else branch.
                If DsPst > 3000 Then
                    ' BestScore starts at 1 for each call, so a layout must score above 1 to set
                    ' DtmnAdjstSpn and AdjstDfnFlg. Without one, the caller's values pass through
                    ' unchanged.
                    BestScore = 1
                    ' With Num 1 only pattern pass PtnCnt 0 runs; otherwise PtnCnt 0 to 3 tries
                    ' four patterns.
                    If Num = 1 Then
                        TmpLineSts = 0
                    Else
                        TmpLineSts = 3
                    End If

                    ' LineWitdh 500 is the overshoot past KijunDist at which the sweep inserts a
                    ' line on its own. It is also the width of the near-KjnSpan bonus window in
                    ' the score.
                    LineWitdh = 500    '内法スパン幅
                    For PtnCnt = 0 To TmpLineSts

                        ' RtnFlg 0 walks LnSts from 1 to 4 across PtnCnt. A nonzero RtnFlg, the
                        ' pattern chosen by an earlier call, fixes LnSts for the single pass. An
                        ' RtnFlg outside 1 to 4 leaves LnSts as it was, 0 on a fresh call.
                        If RtnFlg = 0 Then
                            If PtnCnt = 0 Then
                                LnSts = 1
                            ElseIf PtnCnt = 1 Then
                                LnSts = 2
                            ElseIf PtnCnt = 2 Then
                                LnSts = 3
                            Else
                                LnSts = 4
                            End If
                        Else
                            If RtnFlg = 1 Then
                                LnSts = 1
                            ElseIf RtnFlg = 2 Then
                                LnSts = 2
                            ElseIf RtnFlg = 3 Then
                                LnSts = 3
                            ElseIf RtnFlg = 4 Then
                                LnSts = 4
                            End If
                        End If
                        ' cLineSts is reset once per pattern, not per span, so the state left by
                        ' one candidate carries into the next.
                        cLineSts = 5
                        '柱が内外周線に重なった場合のあて方の処理
                        For jVal = 0 To Num - 1

                            ' These are per-candidate accumulators. LnDst is the sweep distance
                            ' since the last placed line, ilLineWitdh the smallest gap measured
                            ' (10000000 means none), and itmLnLth the longest bay stretched by a
                            ' shift.
                            LnShftAcc = 0
                            ExMaxDst = 0
                            LnDst = 0
                            ilLineWitdh = 10000000
                            ' itmLnLth starts at 1, so only a real shift can push it past
                            ' KijunDist + 2001 and trigger the 100 score.
                            itmLnLth = 1
                            Si = 1
                            Sj = 0
                            TmpList.Clear()
                            '既存した線分のリストを作成する
                            If LnFlg = 1 Then
                                TmpList.Add(0)
                            Else
                                TmpList.Add(xRng)
                            End If

                            ' TmpLine is allotted xRng*100 entries. The sweep stops with ErrFlg 1
                            ' once Sj passes half of that, e.g. 250 for xRng 5.
                            myRng = 100
                            ReDim TmpLine(xRng * myRng)
                            ' Entry 0 is the unstretched base line, so the layout starts with the
                            ' outline-aligned end line.
                            TmpLine(0).StPoint.ptX = Pxst
                            TmpLine(0).StPoint.ptY = PyST
                            TmpLine(0).EnPoint.ptX = PxDE
                            TmpLine(0).EnPoint.ptY = PyDE
                            Sj = Sj + 1
                            ' KijunDist is the candidate span for jVal. It starts below KjnSpan
                            ' and steps up by LnIntrvl. Example: KjnSpan 9000 with Num 24 gives
                            ' 7000 + 200*jVal, from 7000 to 11600. KjnSpan exactly 9000 takes this
                            ' ten-step start.
                            If Num = 1 Then
                                KijunDist = KjnSpan
                            Else
                                If KjnSpan >= 9000 Then
                                    ' The caps hold spans at 15000 for KjnSpan of 9000 or more and
                                    ' at 10000 below that. Example: KjnSpan 7000 on a
                                    ' non-four-sided outline gives 4600 + 200*jVal, so jVal 23
                                    ' gives 9200.
                                    KijunDist = KjnSpan - LnIntrvl * 10 + LnIntrvl * jVal
                                    If KijunDist > 15000 Then
                                        KijunDist = 15000
                                    End If
                                Else
                                    If SmplFlg = 1 Then
                                        KijunDist = KjnSpan - LnIntrvl * 25 + LnIntrvl * jVal
                                    Else
                                        KijunDist = KjnSpan - LnIntrvl * 12 + LnIntrvl * jVal
                                    End If
                                    If KijunDist > 10000 Then
                                        KijunDist = 10000
                                    End If
                                End If
                            End If


                            ' Each pass moves the sweep one LnCdtn further from the base, ending
                            ' one step past DsPst, so the far end line falls within the half-step
                            ' hit window.
                            For LnScnDst = 0 To DsPst + LnCdtn Step LnCdtn

                                ' Stops this candidate's sweep before TmpLine can overflow. The
                                ' candidate is still trimmed and scored with the lines built so
                                ' far.
                                If Sj > xRng * (myRng * 0.5) Then
                                    ErrFlg = 1
                                    Exit For
                                End If
                                '外周線より内側では、最も近い外周線に直交する
                                '点を求め、平行な柱芯線を引きそれより外側に配置スパンを決定する
                                MyCal.MakeLine(tpx, tpy, tqx, tqy)
                                ' A LnShftDrctn of 0 adds no line. WLn(Si - 1) is then still the
                                ' previous scan line, or the base line.
                                If LnShftDrctn = 1 Then
                                    ' LnShftDrctn 1 offsets the base to its right by LnScnDst and
                                    ' -1 to its left, toward the other end line.
                                    WLn(Si).StPoint.ptX = MyCal.VecParaMoveRightC(LnScnDst).StPoint.ptX
                                    WLn(Si).StPoint.ptY = MyCal.VecParaMoveRightC(LnScnDst).StPoint.ptY
                                    WLn(Si).EnPoint.ptX = MyCal.VecParaMoveRightC(LnScnDst).EnPoint.ptX
                                    WLn(Si).EnPoint.ptY = MyCal.VecParaMoveRightC(LnScnDst).EnPoint.ptY
                                    Si = Si + 1
                                ElseIf LnShftDrctn = -1 Then
                                    WLn(Si).StPoint.ptX = MyCal.VecParaMoveLeftC(LnScnDst).StPoint.ptX
                                    WLn(Si).StPoint.ptY = MyCal.VecParaMoveLeftC(LnScnDst).StPoint.ptY
                                    WLn(Si).EnPoint.ptX = MyCal.VecParaMoveLeftC(LnScnDst).EnPoint.ptX
                                    WLn(Si).EnPoint.ptY = MyCal.VecParaMoveLeftC(LnScnDst).EnPoint.ptY
                                    Si = Si + 1
                                End If

                                ' PtCrs to CrsEn is the sweep line for this pass; its two ends are
                                ' the reference points for choosing each new line's ends.
                                PtCrsX = WLn(Si - 1).StPoint.ptX
                                PtCrsY = WLn(Si - 1).StPoint.ptY
                                CrsXen = WLn(Si - 1).EnPoint.ptX
                                CrsYen = WLn(Si - 1).EnPoint.ptY
                                ' IsctLnWid, half a step, is how close an axis line must be to the
                                ' sweep to count as reached, e.g. 250 for LnCdtn 500 or 50 for
                                ' 100.
                                IsctLnWid = LnCdtn / 2
                                For ik = 0 To UBound(TmpLineAuto)
                                    '各線分環線の交点からの一定範囲外の距離をチェックし付近に他の外周線を計算中の配置線が存在するか判定
                                    If Not TmpList.Contains(ik) Then
                                        ' Axis lines already in TmpList are skipped; the others
                                        ' are tested by their LineSegDst result from the sweep
                                        ' line's start.
                                        ikLxst = TmpLineAuto(ik).StPoint.ptX
                                        ikLyst = TmpLineAuto(ik).StPoint.ptY
                                        ikLxen = TmpLineAuto(ik).EnPoint.ptX
                                        ikLyen = TmpLineAuto(ik).EnPoint.ptY
                                        ' IsctLngth is how far the hit lies from the sweep. The
                                        ' bay test below subtracts it so a hit just short of the
                                        ' span still closes the bay.
                                        IsctLngth = Math.Abs(MyCal.LineSegDst(PtCrsX, PtCrsY, ikLxst, ikLyst, ikLxen, ikLyen))
                                        If IsctLngth <= IsctLnWid Then
                                            '内法スパンが付近に存在した際の処理
                                            ipd = 0
                                            MinDst = 10000000.0#
                                            MinDst2 = 10000000.0#
                                            ' Every outline edge that contains the axis line
                                            ' offers its end points. The points nearest the sweep
                                            ' line's start and end become Tpx2/Tpy2 and Tqx2/Tqy2,
                                            ' the ends of the line added for this hit.
                                            For ip = 0 To UBound(stGaisyuLn)
                                                ipLxst = stGaisyuLn(ip).StPoint.ptX
                                                ipLyst = stGaisyuLn(ip).StPoint.ptY
                                                ipLxen = stGaisyuLn(ip).EnPoint.ptX
                                                ipLyen = stGaisyuLn(ip).EnPoint.ptY
                                                ' JdgLineIncruding is given the axis line and the
                                                ' outline edge; a true result marks the axis line as
                                                ' lying on the outline.
                                                If MyCal.JdgLineIncruding(ikLxst, ikLyst, ikLxen, ikLyen, ipLxst, ipLyst, ipLxen, ipLyen) Then
                                                    ipd = 1
                                                    'あて方のチェックリストに現在の芯線を登録する
                                                    TmpList.Add(ik)
                                                    LxDst1 = Math.Sqrt((PtCrsX - ipLxst) ^ 2 + (PtCrsY - ipLyst) ^ 2)
                                                    LxDst2 = Math.Sqrt((PtCrsX - ipLxen) ^ 2 + (PtCrsY - ipLyen) ^ 2)

                                                    ' A strict comparison means that among equally near
                                                    ' points the first one found keeps its place.
                                                    If MinDst > LxDst1 Then
                                                        MinDst = LxDst1
                                                        Tpx2 = ipLxst
                                                        Tpy2 = ipLyst
                                                    End If
                                                    If MinDst > LxDst2 Then
                                                        MinDst = LxDst2
                                                        Tpx2 = ipLxen
                                                        Tpy2 = ipLyen
                                                    End If

                                                    LxDst1 = Math.Sqrt((CrsXen - ipLxst) ^ 2 + (CrsYen - ipLyst) ^ 2)
                                                    LxDst2 = Math.Sqrt((CrsXen - ipLxen) ^ 2 + (CrsYen - ipLyen) ^ 2)
                                                    If MinDst2 > LxDst1 Then
                                                        MinDst2 = LxDst1
                                                        Tqx2 = ipLxst
                                                        Tqy2 = ipLyst
                                                    End If
                                                    If MinDst2 > LxDst2 Then
                                                        MinDst2 = LxDst2
                                                        Tqx2 = ipLxen
                                                        Tqy2 = ipLyen
                                                    End If
                                                    '内法線分が存在しない区画では距離を初期値とする。
                                                    If cLineSts > 1 Then
                                                        ' When an earlier event exists (cLineSts above 1,
                                                        ' including the initial 5), the gap swept since it,
                                                        ' LnDst, is a candidate for the smallest gap. A zero
                                                        ' gap is ignored.
                                                        If LnDst > 0 Then
                                                            If LnDst < ilLineWitdh Then
                                                                ilLineWitdh = LnDst
                                                            End If
                                                        End If
                                                    End If
                                                    ' cLineSts 1 marks an outline hit. A gap of at most
                                                    ' LnCdtn then adds nothing beyond the hit's own
                                                    ' line. A gap reaching KijunDist minus IsctLngth
                                                    ' closes the bay. A gap in between may be shortened
                                                    ' by ShftLen.
                                                    cLineSts = 1

                                                    If LnDst < LnCdtn + 1 Then
                                                    ElseIf LnDst >= KijunDist - IsctLngth Then
                                                        ' Closing a bay checks each placed line within LnDst
                                                        ' + IsctLngth + LnShftAcc + 10 of the sweep. That
                                                        ' line is copied by LxDst3, its distance from the
                                                        ' hit line's start, toward the side ShftFlg gives.
                                                        ' The copy's ends then compete with the outline ends
                                                        ' for Tpx2 and Tqx2.
                                                        For i = 0 To Sj - 1
                                                            iaLxst = TmpLine(i).StPoint.ptX
                                                            iaLyst = TmpLine(i).StPoint.ptY
                                                            iaLxen = TmpLine(i).EnPoint.ptX
                                                            iaLyen = TmpLine(i).EnPoint.ptY
                                                            ' CrsDst decides whether a placed line is within
                                                            ' reach; LxDst3 is the distance the copy is moved.
                                                            CrsDst = Math.Abs(MyCal.LineSegDst(PtCrsX, PtCrsY, iaLxst, iaLyst, iaLxen, iaLyen))
                                                            LxDst3 = Math.Abs(MyCal.LineSegDst(ikLxst, ikLyst, iaLxst, iaLyst, iaLxen, iaLyen))
                                                            '計算中線に対してかかる既存線の短い方を採用
                                                            If CrsDst < LnDst + IsctLngth + LnShftAcc + 10 Then
                                                                ' MakeLine makes the placed line MyCal's current
                                                                ' line so the offset is taken from it. The base is
                                                                ' restored at the next pass.
                                                                MyCal.MakeLine(iaLxst, iaLyst, iaLxen, iaLyen)
                                                                ' ShftFlg is the side of the placed line on which
                                                                ' the hit line's start lies; 0 means no side, and
                                                                ' that line offers no ends.
                                                                ShftFlg = MyCal.PntFrmVecDrctn(ikLxst, ikLyst, iaLxst, iaLyst, iaLxen, iaLyen)
                                                                '既存線と線分方向が違った時の対処
                                                                If ShftFlg <> 0 Then
                                                                    If ShftFlg = 1 Then
                                                                        PxL1 = MyCal.VecParaMoveRightC(LxDst3).StPoint.ptX
                                                                        PyL1 = MyCal.VecParaMoveRightC(LxDst3).StPoint.ptY
                                                                        PxL2 = MyCal.VecParaMoveRightC(LxDst3).EnPoint.ptX
                                                                        PyL2 = MyCal.VecParaMoveRightC(LxDst3).EnPoint.ptY
                                                                        LxDst1 = Math.Sqrt((PtCrsX - PxL1) ^ 2 + (PtCrsY - PyL1) ^ 2)
                                                                        LxDst2 = Math.Sqrt((PtCrsX - PxL2) ^ 2 + (PtCrsY - PyL2) ^ 2)
                                                                        If MinDst > LxDst1 Then
                                                                            MinDst = LxDst1
                                                                            Tpx2 = PxL1
                                                                            Tpy2 = PyL1
                                                                        End If
                                                                        If MinDst > LxDst2 Then
                                                                            MinDst = LxDst2
                                                                            Tpx2 = PxL2
                                                                            Tpy2 = PyL2
                                                                        End If
                                                                        LxDst1 = Math.Sqrt((CrsXen - PxL1) ^ 2 + (CrsYen - PyL1) ^ 2)
                                                                        LxDst2 = Math.Sqrt((CrsXen - PxL2) ^ 2 + (CrsYen - PyL2) ^ 2)
                                                                        If MinDst2 > LxDst1 Then
                                                                            MinDst2 = LxDst1
                                                                            Tqx2 = PxL1
                                                                            Tqy2 = PyL1
                                                                        End If
                                                                        If MinDst2 > LxDst2 Then
                                                                            MinDst2 = LxDst2
                                                                            Tqx2 = PxL2
                                                                            Tqy2 = PyL2
                                                                        End If
                                                                    ElseIf ShftFlg = -1 Then
                                                                        PxL1 = MyCal.VecParaMoveLeftC(LxDst3).StPoint.ptX
                                                                        PyL1 = MyCal.VecParaMoveLeftC(LxDst3).StPoint.ptY
                                                                        PxL2 = MyCal.VecParaMoveLeftC(LxDst3).EnPoint.ptX
                                                                        PyL2 = MyCal.VecParaMoveLeftC(LxDst3).EnPoint.ptY
                                                                        LxDst1 = Math.Sqrt((PtCrsX - PxL1) ^ 2 + (PtCrsY - PyL1) ^ 2)
                                                                        LxDst2 = Math.Sqrt((PtCrsX - PxL2) ^ 2 + (PtCrsY - PyL2) ^ 2)

                                                                        If MinDst > LxDst1 Then
                                                                            MinDst = LxDst1
                                                                            Tpx2 = PxL1
                                                                            Tpy2 = PyL1
                                                                        End If
                                                                        If MinDst > LxDst2 Then
                                                                            MinDst = LxDst2
                                                                            Tpx2 = PxL2
                                                                            Tpy2 = PyL2
                                                                        End If
                                                                        LxDst1 = Math.Sqrt((CrsXen - PxL1) ^ 2 + (CrsYen - PyL1) ^ 2)
                                                                        LxDst2 = Math.Sqrt((CrsXen - PxL2) ^ 2 + (CrsYen - PyL2) ^ 2)
                                                                        If MinDst2 > LxDst1 Then
                                                                            MinDst2 = LxDst1
                                                                            Tqx2 = PxL1
                                                                            Tqy2 = PyL1
                                                                        End If
                                                                        If MinDst2 > LxDst2 Then
                                                                            MinDst2 = LxDst2
                                                                            Tqx2 = PxL2
                                                                            Tqy2 = PyL2
                                                                        End If
                                                                    End If
                                                                End If
                                                                'もう一つの既存柱
                                                                cLineSts = 2
                                                                ' Each placed line that qualifies adds 200 to
                                                                ' ExMaxDst, which becomes 2000 in the score when the
                                                                ' bonus applies.
                                                                ExMaxDst = ExMaxDst + 200
                                                            End If
                                                        Next
                                                        ' The bay is closed, so the gap and shift restart
                                                        ' from this hit.
                                                        LnDst = 0
                                                        LnShftAcc = 0
                                                    Else
                                                        '既存線幅以内に既存線が挟まる場合の処理
                                                        If SpnFlg = 1 Then
                                                            ' SpnFlg 1 disables shifting. Otherwise ShftLen =
                                                            ' 3000 - (KijunDist - LnDst) - LnCdtn*m, with m 0,
                                                            ' 4, 8, 12 for LnSts 1 to 4. Example: KijunDist
                                                            ' 9000, LnDst 7000, LnCdtn 500. LnSts 1 gives 1000;
                                                            ' LnSts 2 gives -1000, which becomes 0.
                                                            ShftLen = 0
                                                        ElseIf LnSts = 0 Then
                                                            'あて方の拡張
                                                            If jVal Mod 2 = 0 Then
                                                                ' LnSts 0 alternates m between 2 and 8 by jVal
                                                                ' parity; only an RtnFlg outside 1 to 4 leaves LnSts
                                                                ' at 0.
                                                                ShftLen = 3000 - (KijunDist - LnDst) - LnCdtn * 2
                                                            Else
                                                                ShftLen = 3000 - (KijunDist - LnDst) - LnCdtn * 8
                                                            End If
                                                        ElseIf LnSts = 1 Then
                                                            ShftLen = 3000 - (KijunDist - LnDst) - LnCdtn * 0
                                                        ElseIf LnSts = 2 Then
                                                            ShftLen = 3000 - (KijunDist - LnDst) - LnCdtn * 4
                                                        ElseIf LnSts = 3 Then
                                                            ShftLen = 3000 - (KijunDist - LnDst) - LnCdtn * 8
                                                        ElseIf LnSts = 4 Then
                                                            ShftLen = 3000 - (KijunDist - LnDst) - LnCdtn * 12
                                                        End If
                                                        If ShftLen > 0 Then
                                                            ' A positive shift shortens the counted gap, so the
                                                            ' next bay closes later. In the example, LnDst drops
                                                            ' to 6000 and LnShftAcc rises by 1000.
                                                            LnDst -= ShftLen
                                                            If cLineSts = 1 Then
                                                                LxDst1 = KijunDist + ShftLen
                                                                ' Since cLineSts was just set to 1, the stretched
                                                                ' bay KijunDist + ShftLen, 10000 in the example, is
                                                                ' recorded in itmLnLth when it is the longest so
                                                                ' far.
                                                                If LxDst1 > itmLnLth Then
                                                                    itmLnLth = LxDst1
                                                                End If
                                                            End If
                                                        Else
                                                            ShftLen = 0
                                                        End If
                                                        ' LnShftAcc widens the reach used when matching
                                                        ' placed lines by the total shift taken since the
                                                        ' last closed bay.
                                                        LnShftAcc += ShftLen
                                                    End If
                                                End If
                                            Next
                                            '内法スパンの交点が外周線に含まれていれば最短の交点を始点終点として採用
                                            If ipd = 1 Then
                                                ' An outline hit adds a line whatever the gap, using
                                                ' the nearest ends gathered above.
                                                TmpLine(Sj).StPoint.ptX = Tpx2
                                                TmpLine(Sj).StPoint.ptY = Tpy2
                                                TmpLine(Sj).EnPoint.ptX = Tqx2
                                                TmpLine(Sj).EnPoint.ptY = Tqy2
                                                Sj = Sj + 1
                                            ElseIf ipd = 0 Then
                                                ' An interior axis line is used only once the gap
                                                ' reaches KijunDist. Before that it stays off
                                                ' TmpList and is tested again on the next pass.
                                                If LnDst >= KijunDist Then
                                                    ' An interior line lying on the midline SmmLn
                                                    ' (within 1) adds 2000 on a four-sided outline or
                                                    ' 1000 otherwise; any other interior line adds 200.
                                                    If Math.Abs(MyCal.LineSegDst(SmmLn.StPoint.ptX, SmmLn.StPoint.ptY, ikLxst, ikLyst, ikLxen, ikLyen)) < 1 Then
                                                        If SmplFlg = 1 Then
                                                            ExMaxDst = ExMaxDst + 2000
                                                        Else
                                                            ExMaxDst = ExMaxDst + 1000
                                                        End If
                                                    Else
                                                        ExMaxDst = ExMaxDst + 200
                                                    End If
                                                    ' The new line's ends start as the interior axis
                                                    ' line's own ends nearest the sweep line's ends.
                                                    ' Placed lines within reach may replace them below.
                                                    MinDst = 10000000.0#
                                                    MinDst2 = 10000000.0#
                                                    LxDst1 = Math.Sqrt((PtCrsX - ikLxst) ^ 2 + (PtCrsY - ikLyst) ^ 2)
                                                    LxDst2 = Math.Sqrt((PtCrsX - ikLxen) ^ 2 + (PtCrsY - ikLyen) ^ 2)
                                                    If MinDst > LxDst1 Then
                                                        MinDst = LxDst1
                                                        Tpx2 = ikLxst
                                                        Tpy2 = ikLyst
                                                    End If
                                                    If MinDst > LxDst2 Then
                                                        MinDst = LxDst2
                                                        Tpx2 = ikLxen
                                                        Tpy2 = ikLyen
                                                    End If
                                                    LxDst1 = Math.Sqrt((CrsXen - ikLxst) ^ 2 + (CrsYen - ikLyst) ^ 2)
                                                    LxDst2 = Math.Sqrt((CrsXen - ikLxen) ^ 2 + (CrsYen - ikLyen) ^ 2)
                                                    If MinDst2 > LxDst1 Then
                                                        MinDst2 = LxDst1
                                                        Tqx2 = ikLxst
                                                        Tqy2 = ikLyst
                                                    End If
                                                    If MinDst2 > LxDst2 Then
                                                        MinDst2 = LxDst2
                                                        Tqx2 = ikLxen
                                                        Tqy2 = ikLyen
                                                    End If

                                                    ' Registering the interior line now keeps it from
                                                    ' being counted again by later passes of this
                                                    ' candidate.
                                                    TmpList.Add(ik)

                                                    ' cLineSts 3 marks an interior hit; it turns to 4 at
                                                    ' the first placed line that matches.
                                                    cLineSts = 3
                                                    For i = 0 To Sj - 1

                                                        iaLxst = TmpLine(i).StPoint.ptX
                                                        iaLyst = TmpLine(i).StPoint.ptY
                                                        iaLxen = TmpLine(i).EnPoint.ptX
                                                        iaLyen = TmpLine(i).EnPoint.ptY

                                                        ' For an interior hit, reach is measured from the
                                                        ' axis line's start rather than the sweep line's,
                                                        ' with the same margin of 10.
                                                        LxDst3 = Math.Abs(MyCal.LineSegDst(ikLxst, ikLyst, iaLxst, iaLyst, iaLxen, iaLyen))

                                                        ' A placed line within reach offers a copy moved by
                                                        ' LxDst3 toward the interior line's side, as in the
                                                        ' outline case.
                                                        If LxDst3 < LnDst + IsctLngth + LnShftAcc + 10 Then
                                                            MyCal.MakeLine(iaLxst, iaLyst, iaLxen, iaLyen)
                                                            ShftFlg = MyCal.PntFrmVecDrctn(ikLxst, ikLyst, iaLxst, iaLyst, iaLxen, iaLyen)

                                                            If ShftFlg <> 0 Then
                                                                If ShftFlg = 1 Then
                                                                    PxL1 = MyCal.VecParaMoveRightC(LxDst3).StPoint.ptX
                                                                    PyL1 = MyCal.VecParaMoveRightC(LxDst3).StPoint.ptY
                                                                    PxL2 = MyCal.VecParaMoveRightC(LxDst3).EnPoint.ptX
                                                                    PyL2 = MyCal.VecParaMoveRightC(LxDst3).EnPoint.ptY
                                                                    LxDst1 = Math.Sqrt((PtCrsX - PxL1) ^ 2 + (PtCrsY - PyL1) ^ 2)
                                                                    LxDst2 = Math.Sqrt((PtCrsX - PxL2) ^ 2 + (PtCrsY - PyL2) ^ 2)
                                                                    If MinDst > LxDst1 Then
                                                                        MinDst = LxDst1
                                                                        Tpx2 = PxL1
                                                                        Tpy2 = PyL1
                                                                    End If
                                                                    If MinDst > LxDst2 Then
                                                                        MinDst = LxDst2
                                                                        Tpx2 = PxL2
                                                                        Tpy2 = PyL2
                                                                    End If
                                                                    LxDst1 = Math.Sqrt((CrsXen - PxL1) ^ 2 + (CrsYen - PyL1) ^ 2)
                                                                    LxDst2 = Math.Sqrt((CrsXen - PxL2) ^ 2 + (CrsYen - PyL2) ^ 2)
                                                                    If MinDst2 > LxDst1 Then
                                                                        MinDst2 = LxDst1
                                                                        Tqx2 = PxL1
                                                                        Tqy2 = PyL1
                                                                    End If
                                                                    If MinDst2 > LxDst2 Then
                                                                        MinDst2 = LxDst2
                                                                        Tqx2 = PxL2
                                                                        Tqy2 = PyL2
                                                                    End If
                                                                ElseIf ShftFlg = -1 Then
                                                                    PxL1 = MyCal.VecParaMoveLeftC(LxDst3).StPoint.ptX
                                                                    PyL1 = MyCal.VecParaMoveLeftC(LxDst3).StPoint.ptY
                                                                    PxL2 = MyCal.VecParaMoveLeftC(LxDst3).EnPoint.ptX
                                                                    PyL2 = MyCal.VecParaMoveLeftC(LxDst3).EnPoint.ptY
                                                                    LxDst1 = Math.Sqrt((PtCrsX - PxL1) ^ 2 + (PtCrsY - PyL1) ^ 2)
                                                                    LxDst2 = Math.Sqrt((PtCrsX - PxL2) ^ 2 + (PtCrsY - PyL2) ^ 2)
                                                                    If MinDst > LxDst1 Then
                                                                        MinDst = LxDst1
                                                                        Tpx2 = PxL1
                                                                        Tpy2 = PyL1
                                                                    End If
                                                                    If MinDst > LxDst2 Then
                                                                        MinDst = LxDst2
                                                                        Tpx2 = PxL2
                                                                        Tpy2 = PyL2
                                                                    End If
                                                                    LxDst1 = Math.Sqrt((CrsXen - PxL1) ^ 2 + (CrsYen - PyL1) ^ 2)
                                                                    LxDst2 = Math.Sqrt((CrsXen - PxL2) ^ 2 + (CrsYen - PyL2) ^ 2)
                                                                    If MinDst2 > LxDst1 Then
                                                                        MinDst2 = LxDst1
                                                                        Tqx2 = PxL1
                                                                        Tqy2 = PyL1
                                                                    End If
                                                                    If MinDst2 > LxDst2 Then
                                                                        MinDst2 = LxDst2
                                                                        Tqx2 = PxL2
                                                                        Tqy2 = PyL2
                                                                    End If
                                                                End If
                                                            End If
                                                            ' After state 4 is set, this placed line's LxDst3
                                                            ' and every later one in the loop count toward
                                                            ' ilLineWitdh.
                                                            cLineSts = 4
                                                        End If
                                                        ' Only states 1 and 4 feed the smallest-gap measure,
                                                        ' so distances seen before any match in an interior
                                                        ' check are left out.
                                                        If cLineSts = 1 Or cLineSts = 4 Then
                                                            If LxDst3 < ilLineWitdh Then
                                                                ilLineWitdh = LxDst3
                                                            End If
                                                        End If
                                                    Next
                                                    ' The bay closes at this interior line: its line is
                                                    ' added and the gap and shift restart.
                                                    TmpLine(Sj).StPoint.ptX = Tpx2
                                                    TmpLine(Sj).StPoint.ptY = Tpy2
                                                    TmpLine(Sj).EnPoint.ptX = Tqx2
                                                    TmpLine(Sj).EnPoint.ptY = Tqy2
                                                    Sj = Sj + 1
                                                    LnDst = 0
                                                    LnShftAcc = 0
                                                End If
                                            End If
                                        End If
                                    End If
                                Next


                                '外周線との内法スパンが成立した時の最後の処理
                                If LnDst >= KijunDist + LineWitdh Then
                                    ' No axis line met the sweep within KijunDist + 500, so a line
                                    ' is inserted at the sweep position; KijunDist 8000 inserts
                                    ' once LnDst reaches 8500. If the sweep lies on the midline,
                                    ' this adds 1000 on a four-sided outline or 500 otherwise.
                                    If Math.Abs(MyCal.LineSegDst(SmmLn.StPoint.ptX, SmmLn.StPoint.ptY, PtCrsX, PtCrsY, CrsXen, CrsYen)) < IsctLnWid + 1 Then
                                        If SmplFlg = 1 Then
                                            ExMaxDst = ExMaxDst + 1000
                                        Else
                                            ExMaxDst = ExMaxDst + 500
                                        End If
                                    End If
                                    ' The inserted line takes its ends from placed lines within
                                    ' LnDst + 2*LnCdtn + LnShftAcc. Each is copied by its distance
                                    ' onto the sweep line, so the new line spans as far as its
                                    ' neighbours.
                                    MinDst = 10000000
                                    MinDst2 = 10000000
                                    For i = 0 To Sj - 1
                                        iaLxst = TmpLine(i).StPoint.ptX
                                        iaLyst = TmpLine(i).StPoint.ptY
                                        iaLxen = TmpLine(i).EnPoint.ptX
                                        iaLyen = TmpLine(i).EnPoint.ptY
                                        LxDst3 = Math.Abs(MyCal.LineSegDst(PtCrsX, PtCrsY, iaLxst, iaLyst, iaLxen, iaLyen))

                                        ' The reach here allows two steps instead of the 10 margin
                                        ' used for hits.
                                        If LxDst3 < LnDst + LnCdtn * 2 + LnShftAcc Then
                                            MyCal.MakeLine(iaLxst, iaLyst, iaLxen, iaLyen)
                                            ShftFlg = MyCal.PntFrmVecDrctn(PtCrsX, PtCrsY, iaLxst, iaLyst, iaLxen, iaLyen)
                                            If ShftFlg <> 0 Then
                                                If ShftFlg = 1 Then
                                                    PxL1 = MyCal.VecParaMoveRightC(LxDst3).StPoint.ptX
                                                    PyL1 = MyCal.VecParaMoveRightC(LxDst3).StPoint.ptY
                                                    PxL2 = MyCal.VecParaMoveRightC(LxDst3).EnPoint.ptX
                                                    PyL2 = MyCal.VecParaMoveRightC(LxDst3).EnPoint.ptY
                                                    LxDst1 = Math.Sqrt((PtCrsX - PxL1) ^ 2 + (PtCrsY - PyL1) ^ 2)
                                                    LxDst2 = Math.Sqrt((PtCrsX - PxL2) ^ 2 + (PtCrsY - PyL2) ^ 2)

                                                    If MinDst > LxDst1 Then
                                                        MinDst = LxDst1
                                                        Tpx2 = PxL1
                                                        Tpy2 = PyL1
                                                    End If
                                                    If MinDst > LxDst2 Then
                                                        MinDst = LxDst2
                                                        Tpx2 = PxL2
                                                        Tpy2 = PyL2
                                                    End If
                                                    LxDst1 = Math.Sqrt((CrsXen - PxL1) ^ 2 + (CrsYen - PyL1) ^ 2)
                                                    LxDst2 = Math.Sqrt((CrsXen - PxL2) ^ 2 + (CrsYen - PyL2) ^ 2)

                                                    If MinDst2 > LxDst1 Then
                                                        MinDst2 = LxDst1
                                                        Tqx2 = PxL1
                                                        Tqy2 = PyL1
                                                    End If
                                                    If MinDst2 > LxDst2 Then
                                                        MinDst2 = LxDst2
                                                        Tqx2 = PxL2
                                                        Tqy2 = PyL2
                                                    End If
                                                ElseIf ShftFlg = -1 Then
                                                    PxL1 = MyCal.VecParaMoveLeftC(LxDst3).StPoint.ptX
                                                    PyL1 = MyCal.VecParaMoveLeftC(LxDst3).StPoint.ptY
                                                    PxL2 = MyCal.VecParaMoveLeftC(LxDst3).EnPoint.ptX
                                                    PyL2 = MyCal.VecParaMoveLeftC(LxDst3).EnPoint.ptY
                                                    LxDst1 = Math.Sqrt((PtCrsX - PxL1) ^ 2 + (PtCrsY - PyL1) ^ 2)
                                                    LxDst2 = Math.Sqrt((PtCrsX - PxL2) ^ 2 + (PtCrsY - PyL2) ^ 2)
                                                    If MinDst > LxDst1 Then
                                                        MinDst = LxDst1
                                                        Tpx2 = PxL1
                                                        Tpy2 = PyL1
                                                    End If
                                                    If MinDst > LxDst2 Then
                                                        MinDst = LxDst2
                                                        Tpx2 = PxL2
                                                        Tpy2 = PyL2
                                                    End If
                                                    LxDst1 = Math.Sqrt((CrsXen - PxL1) ^ 2 + (CrsYen - PyL1) ^ 2)
                                                    LxDst2 = Math.Sqrt((CrsXen - PxL2) ^ 2 + (CrsYen - PyL2) ^ 2)
                                                    If MinDst2 > LxDst1 Then
                                                        MinDst2 = LxDst1
                                                        Tqx2 = PxL1
                                                        Tqy2 = PyL1
                                                    End If
                                                    If MinDst2 > LxDst2 Then
                                                        MinDst2 = LxDst2
                                                        Tqx2 = PxL2
                                                        Tqy2 = PyL2
                                                    End If
                                                End If
                                            End If
                                            ' A matched neighbour sets state 4, so its distance
                                            ' and the later ones count toward the smallest gap.
                                            cLineSts = 4
                                        End If
                                        If cLineSts = 1 Or cLineSts = 4 Then
                                            If LxDst3 < ilLineWitdh Then
                                                ilLineWitdh = LxDst3
                                            End If
                                        End If
                                    Next
                                    TmpLine(Sj).StPoint.ptX = Tpx2
                                    TmpLine(Sj).StPoint.ptY = Tpy2
                                    TmpLine(Sj).EnPoint.ptX = Tqx2
                                    TmpLine(Sj).EnPoint.ptY = Tqy2
                                    Sj = Sj + 1
                                    LnDst = 0
                                    LnShftAcc = 0
                                End If

                                ' Cleanup each pass. A line equal to another within 0.1, in either
                                ' direction, is zeroed. A line that JdgLineIncrudingL relates to
                                ' line ik is merged into ik through LineConect and then zeroed.
                                For ik = 0 To Sj - 1

                                    ikLxst = TmpLine(ik).StPoint.ptX
                                    ikLyst = TmpLine(ik).StPoint.ptY
                                    ikLxen = TmpLine(ik).EnPoint.ptX
                                    ikLyen = TmpLine(ik).EnPoint.ptY
                                    ' All-zero lines are the removal mark, so any line whose four
                                    ' coordinates are zero is skipped as removed.
                                    If Not (ikLxst = 0 And ikLyst = 0 And ikLxen = 0 And ikLyen = 0) Then

                                        For ip = 0 To Sj - 1
                                            If ik <> ip Then

                                                ipLxst = TmpLine(ip).StPoint.ptX
                                                ipLyst = TmpLine(ip).StPoint.ptY
                                                ipLxen = TmpLine(ip).EnPoint.ptX
                                                ipLyen = TmpLine(ip).EnPoint.ptY
                                                If Not (ipLxst = 0 And ipLyst = 0 And ipLxen = 0 And ipLyen = 0) Then
                                                    ' The second test catches the same segment stored
                                                    ' with its ends swapped.
                                                    If Math.Abs(ikLxst - ipLxst) < 0.1 And Math.Abs(ikLyst - ipLyst) < 0.1 And Math.Abs(ikLxen - ipLxen) < 0.1 And Math.Abs(ikLyen - ipLyen) < 0.1 _
                                                    Or Math.Abs(ikLxst - ipLxen) < 0.1 And Math.Abs(ikLyst - ipLyen) < 0.1 And Math.Abs(ikLxen - ipLxst) < 0.1 And Math.Abs(ikLyen - ipLyst) < 0.1 Then
                                                        TmpLine(ip).StPoint.ptX = 0
                                                        TmpLine(ip).StPoint.ptY = 0
                                                        TmpLine(ip).EnPoint.ptX = 0
                                                        TmpLine(ip).EnPoint.ptY = 0
                                                    ElseIf MyCal.JdgLineIncrudingL(ikLxst, ikLyst, ikLxen, ikLyen, ipLxst, ipLyst, ipLxen, ipLyen) Then
                                                        j = 0

                                                        ' LineConect's four values replace line ik, so the
                                                        ' merged result keeps ik's slot and the absorbed
                                                        ' line is cleared.
                                                        For Each itm As Double In MyCal.LineConect(ikLxst, ikLyst, ikLxen, ikLyen, ipLxst, ipLyst, ipLxen, ipLyen)
                                                            TmpArray3(j) = itm
                                                            j = j + 1
                                                        Next
                                                        TmpLine(ik).StPoint.ptX = TmpArray3(0)
                                                        TmpLine(ik).StPoint.ptY = TmpArray3(1)
                                                        TmpLine(ik).EnPoint.ptX = TmpArray3(2)
                                                        TmpLine(ik).EnPoint.ptY = TmpArray3(3)
                                                        TmpLine(ip).StPoint.ptX = 0
                                                        TmpLine(ip).StPoint.ptY = 0
                                                        TmpLine(ip).EnPoint.ptX = 0
                                                        TmpLine(ip).EnPoint.ptY = 0
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If

                                Next

                                ' Compaction from index 1 moves each surviving line down by the
                                ' number of zeroed lines before it. Example: entries 1, 2 and 3
                                ' with 2 zeroed leave 3 in slot 2, and Sj drops by 1.
                                LLCnt = 0
                                For i = 1 To Sj - 1

                                    ikLxst = TmpLine(i).StPoint.ptX
                                    ikLyst = TmpLine(i).StPoint.ptY
                                    ikLxen = TmpLine(i).EnPoint.ptX
                                    ikLyen = TmpLine(i).EnPoint.ptY
                                    If ikLxst = 0 And ikLyst = 0 And ikLxen = 0 And ikLyen = 0 Then
                                        LLCnt = LLCnt + 1
                                    Else
                                        TmpLine(i - LLCnt).StPoint.ptX = ikLxst
                                        TmpLine(i - LLCnt).StPoint.ptY = ikLyst
                                        TmpLine(i - LLCnt).EnPoint.ptX = ikLxen
                                        TmpLine(i - LLCnt).EnPoint.ptY = ikLyen
                                    End If
                                Next

                                Sj = Sj - LLCnt
                                ' The gap grows by one step per pass. Placements earlier in the
                                ' pass have reset it to 0 before this.
                                LnDst += LnCdtn
                            Next


                            ' TmpLine is trimmed to the lines kept for this candidate.
                            ReDim Preserve TmpLine(Sj - 1)

                            ' A candidate with no measured gap is not scored. Otherwise Score is
                            ' 100 if a shift stretched a bay past KijunDist + 2001, else the
                            ' smallest gap.
                            If ilLineWitdh <> 10000000 Then

                                If itmLnLth > (KijunDist + 2001) Then

                                    Score = 100

                                Else

                                    ' A smallest gap of 0 is replaced by KijunDist itself.
                                    If ilLineWitdh = 0 Then
                                        Score = KijunDist
                                    Else
                                        Score = ilLineWitdh
                                    End If

                                End If
                                ' The ExMaxDst bonus, times 10, applies only above 2000 when
                                ' EcnmcSpnFlg is set, or above 4000 otherwise.
                                If EcnmcSpnFlg = True Then

                                    If Score > 2000 Then
                                        Score = Score + (ExMaxDst * 10)
                                    End If

                                Else

                                    If Score > 4000 Then
                                        Score = Score + (ExMaxDst * 10)
                                    End If

                                End If

                                ' A span within 500 below KjnSpan gains 7500 in mode 1, or
                                ' 1000/3000 in mode 2; this reads ClmnAutoModeX for every Axis.
                                ' Example: smallest gap 5000, ExMaxDst 1200, not economic,
                                ' KijunDist 8600 with KjnSpan 9000, mode 2, non-four-sided
                                ' outline. That gives 5000 + 12000 + 3000 = 20000.
                                If KijunDist >= (KjnSpan - LineWitdh) And KijunDist < KjnSpan Then

                                    If ClmnAutoModeX = 1 Then
                                        Score = Score + 7500
                                    ElseIf ClmnAutoModeX = 2 Then
                                        If SmplFlg = 1 Then
                                            Score = Score + 1000
                                        Else
                                            Score = Score + 3000
                                        End If
                                    End If

                                End If

                                ' A tie goes to the span nearer 7000 when EcnmcSpnFlg is set, or
                                ' 9000 otherwise. A higher score replaces the best outright and
                                ' records its span and pattern.
                                If Score = BestScore Then

                                    If EcnmcSpnFlg = True Then

                                        ' Example: the best so far is 8000 and a tie arrives at
                                        ' 7200. Since |7200 - 7000| = 200 is below 1000, 7200
                                        ' becomes DtmnAdjstSpn.
                                        If Math.Abs(KijunDist - 7000) < Math.Abs(DtmnAdjstSpn - 7000) Then

                                            AdjstDfnFlg = LnSts
                                            DtmnAdjstSpn = KijunDist

                                        End If

                                    Else

                                        If Math.Abs(KijunDist - 9000) < Math.Abs(DtmnAdjstSpn - 9000) Then

                                            AdjstDfnFlg = LnSts
                                            DtmnAdjstSpn = KijunDist

                                        End If

                                    End If

                                ElseIf Score > BestScore Then

                                    BestScore = Score
                                    ' The new best also raises the bar, so later candidates must
                                    ' beat this score.
                                    AdjstDfnFlg = LnSts
                                    DtmnAdjstSpn = KijunDist

                                End If

                            End If

                        Next

                    Next

                Else

                    ' With end lines within 3000, the layout is just the base and the last axis
                    ' line. DtmnAdjstSpn and AdjstDfnFlg are not touched.
                    ReDim TmpLine(1)

                    TmpLine(0).StPoint.ptX = Pxst
                    TmpLine(0).StPoint.ptY = PyST
                    TmpLine(0).EnPoint.ptX = PxDE
                    TmpLine(0).EnPoint.ptY = PyDE
                    ' Slot 1 is copied from the last axis line whichever end became the base.
                    TmpLine(1).StPoint.ptX = TmpLineAuto(xRng).StPoint.ptX
                    TmpLine(1).StPoint.ptY = TmpLineAuto(xRng).StPoint.ptY
                    TmpLine(1).EnPoint.ptX = TmpLineAuto(xRng).EnPoint.ptX
                    TmpLine(1).EnPoint.ptY = TmpLineAuto(xRng).EnPoint.ptY

                End If

            ElseIf xRng = 0 Then
                ' A single axis line is copied as the whole layout; no outline check is made.
                tpx = TmpLineAuto(0).StPoint.ptX
                tpy = TmpLineAuto(0).StPoint.ptY
                tqx = TmpLineAuto(0).EnPoint.ptX
                tqy = TmpLineAuto(0).EnPoint.ptY

                ReDim TmpLine(0)

                TmpLine(0).StPoint.ptX = tpx
                TmpLine(0).StPoint.ptY = tpy
                TmpLine(0).EnPoint.ptX = tqx
                TmpLine(0).EnPoint.ptY = tqy

            End If

            ' The stored layout is that of the last candidate tried, not the best one.
            ' ClmnAxisMake's second call, with Num 1, replaces it with the chosen span's layout.
            If Axis = "X" Then

                XClmnAxis = TmpLine

            ElseIf Axis = "Y" Then

                YClmnAxis = TmpLine

            ElseIf Axis = "W" Then

                WClmnAxis = TmpLine

            ElseIf Axis = "V" Then

                VClmnAxis = TmpLine

            End If

        End If
' Reached by GoTo when neither end line lies on the outline, skipping the store.
lastLine:

    End Sub
    ''' <summary>
    ''' Fixed-pitch layout for one axis set. It splits the distance between the first and last axis
    ''' lines into KjnSpan bays, spreads any remainder over the two end bays, and writes offset
    ''' copies of a base line into the axis's column array. Unlike ClimCalc, it ignores the outline
    ''' and the interior axis lines.
    ''' </summary>
    Public Sub ClimCalcEst(ByVal Axis As String, ByVal KjnSpan As Integer)
        '柱軸線作成関数

        Dim i As Integer, si As Integer, BrkLCnt As Integer

        Dim LL As Integer
        Dim Mxst As Double, Myst As Double
        Dim Xst As Double, Yst As Double, XEn As Double, Yen As Double, Rxst As Double, RyST As Double, RXEn As Double, RYEn As Double
        Dim Sxst As Double, Syst As Double, SXEn As Double, SYEn As Double, LnDsDv As Integer, LnDsAm As Double
        Dim TmpArray(1), TmpArray2(1) As Double
        Dim LnDst As Double, NrlPx As Double, NrlPy As Double
        Dim WLn As Line()
        Dim LineSts As Integer
        Dim daisu As Integer
        Dim DsPst As Double
        Dim TmpLineAuto As Line()
        Dim LnDist As Double

        If Axis = "X" Then
            TmpLineAuto = XAxis
        ElseIf Axis = "Y" Then
            TmpLineAuto = YAxis
        ElseIf Axis = "W" Then
            TmpLineAuto = WAxis
        Else
            TmpLineAuto = VAxis
        End If

        If Not TmpLineAuto Is Nothing Then
            ' LL is the last index; one axis line is copied as is, and an absent set stores
            ' nothing.
            LL = UBound(TmpLineAuto)

            If LL > 0 Then

                Xst = TmpLineAuto(0).StPoint.ptX
                Yst = TmpLineAuto(0).StPoint.ptY
                XEn = TmpLineAuto(0).EnPoint.ptX
                Yen = TmpLineAuto(0).EnPoint.ptY
                Rxst = TmpLineAuto(LL).StPoint.ptX
                RyST = TmpLineAuto(LL).StPoint.ptY
                RXEn = TmpLineAuto(LL).EnPoint.ptX
                RYEn = TmpLineAuto(LL).EnPoint.ptY
                ' LnDist is the LineSegDst result from the first line's start to the last line.
                ' LineSts is the side of the first line's direction on which the last line lies,
                ' and picks the offset direction.
                LnDist = MyCal.LineSegDst(Xst, Yst, Rxst, RyST, RXEn, RYEn)
                Sxst = MyCal.NormalPntToSegLineC(XEn, Yen, Rxst, RyST, RXEn, RYEn).ptX
                Syst = MyCal.NormalPntToSegLineC(XEn, Yen, Rxst, RyST, RXEn, RYEn).ptY
                LineSts = MyCal.PntFrmVecDrctn(Sxst, Syst, Xst, Yst, XEn, Yen)
                ' Example with KjnSpan 6000: LnDist 18000 has no remainder, so 3 bays. 20000
                ' leaves 2000; half of it, 1000, is under 2000, so 3 bays with DsPst 1000. 22000
                ' leaves 4000; half is not under 2000, so 5 bays with DsPst -4000, making each end
                ' bay 2000.
                If LnDist > KjnSpan Then
                    LnDsDv = Math.Floor(LnDist / KjnSpan)
                    LnDsAm = LnDist - (LnDsDv * KjnSpan)
                    ' A remainder under 0.1 counts as an exact fit, so rounding noise adds no
                    ' bays.
                    If LnDsAm < 0.1 Then
                        daisu = LnDsDv
                        DsPst = 0
                        ReDim WLn(daisu)

                    Else
                        ' The test compares half the remainder, the amount each end bay would
                        ' gain, with a third of the pitch.
                        If LnDsAm / 2 < KjnSpan / 3 Then
                            daisu = LnDsDv
                            DsPst = LnDsAm / 2
                        Else
                            ' Two extra bays with a negative DsPst turn the remainder into two
                            ' short end bays instead of two long ones.
                            daisu = LnDsDv + 2
                            DsPst = (LnDsAm / 2) - KjnSpan
                        End If
                        ReDim WLn(daisu)
                    End If

                Else
                    ' A span no longer than one pitch gets only the two end lines, and the pitch
                    ' steps below are skipped.
                    daisu = 1
                    DsPst = LnDist / 2
                    ReDim WLn(daisu)

                    WLn(0).StPoint.ptX = Xst
                    WLn(0).StPoint.ptY = Yst
                    WLn(0).EnPoint.ptX = XEn
                    WLn(0).EnPoint.ptY = Yen
                    WLn(1).StPoint.ptX = Rxst
                    WLn(1).StPoint.ptY = RyST
                    WLn(1).EnPoint.ptX = RXEn
                    WLn(1).EnPoint.ptY = RYEn

                    GoTo StoreAxis

                End If
                ' The base line lies along the first axis line through its midpoint M; the
                ' endpoint distances below are measured from the M–NrlP segment.
                Mxst = (Xst + XEn) / 2
                Myst = (Yst + Yen) / 2
                BrkLCnt = 0

                ' NrlP is the NormalPntToSegLine result for M on the last line; its two values
                ' fill TmpArray slots 0 and 1.
                For Each itm As Double In MyCal.NormalPntToSegLine(Mxst, Myst, Rxst, RyST, RXEn, RYEn)
                    TmpArray(BrkLCnt) = itm
                    BrkLCnt = BrkLCnt + 1
                Next

                NrlPx = TmpArray(0)
                NrlPy = TmpArray(1)

                Dim StExtDst As Double, PntDst As Double, EnExtDst As Double

                StExtDst = 0
                EnExtDst = 0

                ' StExtDst and EnExtDst take the largest LineSegDst result of any axis line end
                ' from the M–NrlP segment, so the base is long enough to reach every axis line.
                For i = 0 To LL

                    Sxst = TmpLineAuto(i).StPoint.ptX
                    Syst = TmpLineAuto(i).StPoint.ptY
                    SXEn = TmpLineAuto(i).EnPoint.ptX
                    SYEn = TmpLineAuto(i).EnPoint.ptY
                    PntDst = MyCal.LineSegDst(Sxst, Syst, Mxst, Myst, NrlPx, NrlPy)

                    If PntDst > StExtDst Then
                        StExtDst = PntDst
                    End If

                    PntDst = MyCal.LineSegDst(SXEn, SYEn, Mxst, Myst, NrlPx, NrlPy)

                    If PntDst > StExtDst Then
                        StExtDst = PntDst
                    End If

                    PntDst = MyCal.LineSegDst(Sxst, Syst, Mxst, Myst, NrlPx, NrlPy)

                    If PntDst > EnExtDst Then
                        EnExtDst = PntDst
                    End If

                    PntDst = MyCal.LineSegDst(SXEn, SYEn, Mxst, Myst, NrlPx, NrlPy)

                    If PntDst > EnExtDst Then
                        EnExtDst = PntDst
                    End If
                Next

                BrkLCnt = 0
                ' The two LineSegExtend calls give the base's ends, StExtDst and EnExtDst out from
                ' M along the first line.
                For Each itm As Double In MyCal.LineSegExtend(XEn, Yen, Mxst, Myst, StExtDst)

                    TmpArray(BrkLCnt) = itm
                    BrkLCnt = BrkLCnt + 1

                Next
                BrkLCnt = 0
                For Each itm As Double In MyCal.LineSegExtend(Xst, Yst, Mxst, Myst, EnExtDst)

                    TmpArray2(BrkLCnt) = itm
                    BrkLCnt = BrkLCnt + 1

                Next

                ' WLn(0) is the base; MakeLine then makes it MyCal's current line for the offsets
                ' below.
                WLn(0).StPoint.ptX = TmpArray(0)
                WLn(0).StPoint.ptY = TmpArray(1)
                WLn(0).EnPoint.ptX = TmpArray2(0)
                WLn(0).EnPoint.ptY = TmpArray2(1)
                MyCal.MakeLine(TmpArray(0), TmpArray(1), TmpArray2(0), TmpArray2(1))

                ' Offsets accumulate: end bays add KjnSpan + DsPst and inner bays KjnSpan. For
                ' 20000 with pitch 6000 this gives 7000, 13000 and 20000, so the last line lands
                ' on the far axis line.
                si = 1
                LnDst = 0
                For i = 1 To daisu

                    If i = 1 Or i = daisu Then
                        LnDst += KjnSpan + DsPst
                        ' A single bay is both the first and the last, so it carries DsPst twice.
                        If i = 1 And i = daisu Then LnDst += DsPst

                    Else
                        LnDst += KjnSpan

                    End If

                    ' A LineSts of 0 writes nothing and leaves the later WLn entries zeroed.
                    If LineSts = 1 Then
                        WLn(si).StPoint.ptX = MyCal.VecParaMoveRightC(LnDst).StPoint.ptX
                        WLn(si).StPoint.ptY = MyCal.VecParaMoveRightC(LnDst).StPoint.ptY
                        WLn(si).EnPoint.ptX = MyCal.VecParaMoveRightC(LnDst).EnPoint.ptX
                        WLn(si).EnPoint.ptY = MyCal.VecParaMoveRightC(LnDst).EnPoint.ptY
                        si = si + 1

                    ElseIf LineSts = -1 Then

                        WLn(si).StPoint.ptX = MyCal.VecParaMoveLeftC(LnDst).StPoint.ptX
                        WLn(si).StPoint.ptY = MyCal.VecParaMoveLeftC(LnDst).StPoint.ptY
                        WLn(si).EnPoint.ptX = MyCal.VecParaMoveLeftC(LnDst).EnPoint.ptX
                        WLn(si).EnPoint.ptY = MyCal.VecParaMoveLeftC(LnDst).EnPoint.ptY
                        si = si + 1

                    End If

                Next
            ElseIf LL = 0 Then

                ' A single axis line becomes the only column line.
                Xst = TmpLineAuto(0).StPoint.ptX
                Yst = TmpLineAuto(0).StPoint.ptY
                XEn = TmpLineAuto(0).EnPoint.ptX
                Yen = TmpLineAuto(0).EnPoint.ptY

                ReDim WLn(0)

                WLn(0).StPoint.ptX = Xst
                WLn(0).StPoint.ptY = Yst
                WLn(0).EnPoint.ptX = XEn
                WLn(0).EnPoint.ptY = Yen

            End If
' Also reached from the one-bay case. Only the exact letters X, Y, W and V store their result.
StoreAxis:
            If Axis = "X" Then

                XClmnAxis = WLn

            ElseIf Axis = "Y" Then

                YClmnAxis = WLn

            ElseIf Axis = "W" Then

                WClmnAxis = WLn

            ElseIf Axis = "V" Then

                VClmnAxis = WLn

            End If

        End If

    End Sub
    ''' <summary>
    ''' Builds all column axis arrays. With PreClmDataFlg set, it loads the saved grid; if a first
    ''' or last axis line has kept its length, it moves the grid by the shift of that line's start
    ''' and keeps it. Otherwise, or without saved data, it rebuilds each axis set and saves the
    ''' result. When saved data cannot be matched and no new grid was requested, it warns and
    ''' returns.
    ''' </summary>
    Public Sub ClmnAxisMake()
        '柱芯線作成
        Dim TmpCrdnt(3) As Double
        Dim TmpList As List(Of Integer) = New List(Of Integer)

        Dim i As Integer, j As Integer, k As Integer, ip As Integer
        Dim Dist1 As Double, Dist2 As Double, Dist3 As Double, Dist4 As Double

        Dim iLxst As Double, iLyst As Double, iLxen As Double, iLyen As Double, ipLxst As Double, ipLyst As Double, ipLxen As Double, ipLyen As Double
        Dim ikLxst As Double, ikLyst As Double, ikLxen As Double, ikLyen As Double, JLxst As Double, JLyst As Double, JLxen As Double, JLyen As Double
        Dim PreDataIn As Integer
        Dim sst As Double, ssy As Double
        Dim tmpXi As Double, tmpYi As Double
        Dim tmpX As Double, tmpY As Double
        If PreClmDataFlg = True Then
            ' ClmnDataIn sets PreDataIn to 1 when the user asks for a new grid, else 0. It fills
            ' the column arrays and XAxisPre/YAxisPre from the file.
            Call ClmnDataIn(PreDataIn)
            Dim ChkFlg As Integer = 0
            'X軸
            If Not XAxisPre Is Nothing Then
                ' Both saved and current sets need at least two lines so that a first and a last
                ' line exist.
                i = UBound(XAxisPre)
                If i > 0 Then
                    'あて方の取得は前軸線より取得する
                    iLxst = XAxisPre(0).StPoint.ptX
                    iLyst = XAxisPre(0).StPoint.ptY
                    iLxen = XAxisPre(0).EnPoint.ptX
                    iLyen = XAxisPre(0).EnPoint.ptY
                    ipLxst = XAxisPre(i).StPoint.ptX
                    ipLyst = XAxisPre(i).StPoint.ptY
                    ipLxen = XAxisPre(i).EnPoint.ptX
                    ipLyen = XAxisPre(i).EnPoint.ptY
                    ' Lengths are compared as squares with tolerance 0.1. At a length of 10000
                    ' that allows about 0.000005 of length difference, since d(L²) = 2L·dL.
                    Dist1 = (iLxst - iLxen) ^ 2 + (iLyst - iLyen) ^ 2
                    Dist2 = (ipLxst - ipLxen) ^ 2 + (ipLyst - ipLyen) ^ 2
                    If Not XAxis Is Nothing Then
                        i = UBound(XAxis)
                        If i > 0 Then
                            ikLxst = XAxis(0).StPoint.ptX
                            ikLyst = XAxis(0).StPoint.ptY
                            ikLxen = XAxis(0).EnPoint.ptX
                            ikLyen = XAxis(0).EnPoint.ptY
                            JLxst = XAxis(i).StPoint.ptX
                            JLyst = XAxis(i).StPoint.ptY
                            JLxen = XAxis(i).EnPoint.ptX
                            JLyen = XAxis(i).EnPoint.ptY
                            Dist3 = (ikLxst - ikLxen) ^ 2 + (ikLyst - ikLyen) ^ 2
                            Dist4 = (JLxst - JLxen) ^ 2 + (JLyst - JLyen) ^ 2
                            ' A match on the first line takes the offset between the first lines'
                            ' starts; otherwise the last lines are tried the same way.
                            If Math.Abs(Dist1 - Dist3) < 0.1 Then
                                tmpX = ikLxst - iLxst
                                tmpY = ikLyst - iLyst
                                ChkFlg = 1
                            ElseIf Math.Abs(Dist2 - Dist4) < 0.1 Then
                                tmpX = JLxst - ipLxst
                                tmpY = JLyst - ipLyst
                                ChkFlg = 1
                            End If
                        End If
                    End If
                End If
            End If
            ' The Y sets are compared only if X gave no match.
            If ChkFlg = 0 Then
                If Not YAxisPre Is Nothing Then
                    i = UBound(YAxisPre)
                    If i > 0 Then
                        'あて方の取得は前軸線より取得する
                        iLxst = YAxisPre(0).StPoint.ptX
                        iLyst = YAxisPre(0).StPoint.ptY
                        iLxen = YAxisPre(0).EnPoint.ptX
                        iLyen = YAxisPre(0).EnPoint.ptY
                        ipLxst = YAxisPre(i).StPoint.ptX
                        ipLyst = YAxisPre(i).StPoint.ptY
                        ipLxen = YAxisPre(i).EnPoint.ptX
                        ipLyen = YAxisPre(i).EnPoint.ptY
                        Dist1 = (iLxst - iLxen) ^ 2 + (iLyst - iLyen) ^ 2
                        Dist2 = (ipLxst - ipLxen) ^ 2 + (ipLyst - ipLyen) ^ 2
                        If Not YAxis Is Nothing Then
                            i = UBound(YAxis)
                            If i > 0 Then
                                ikLxst = YAxis(0).StPoint.ptX
                                ikLyst = YAxis(0).StPoint.ptY
                                ikLxen = YAxis(0).EnPoint.ptX
                                ikLyen = YAxis(0).EnPoint.ptY
                                JLxst = YAxis(i).StPoint.ptX
                                JLyst = YAxis(i).StPoint.ptY
                                JLxen = YAxis(i).EnPoint.ptX
                                JLyen = YAxis(i).EnPoint.ptY
                                Dist3 = (ikLxst - ikLxen) ^ 2 + (ikLyst - ikLyen) ^ 2
                                Dist4 = (JLxst - JLxen) ^ 2 + (JLyst - JLyen) ^ 2
                                If Math.Abs(Dist1 - Dist3) < 0.1 Then
                                    tmpX = ikLxst - iLxst
                                    tmpY = ikLyst - iLyst
                                    ChkFlg = 1
                                ElseIf Math.Abs(Dist2 - Dist4) < 0.1 Then
                                    tmpX = JLxst - ipLxst
                                    tmpY = JLyst - ipLyst
                                    ChkFlg = 1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The one offset is added to both ends of every line in all four column sets, moving
            ' the saved grid as a whole.
            If ChkFlg = 1 Then
                i = UBound(XClmnAxis)
                For j = 0 To i
                    XClmnAxis(j).StPoint.ptX = XClmnAxis(j).StPoint.ptX + tmpX
                    XClmnAxis(j).StPoint.ptY = XClmnAxis(j).StPoint.ptY + tmpY
                    XClmnAxis(j).EnPoint.ptX = XClmnAxis(j).EnPoint.ptX + tmpX
                    XClmnAxis(j).EnPoint.ptY = XClmnAxis(j).EnPoint.ptY + tmpY
                Next
                i = UBound(YClmnAxis)
                For j = 0 To i
                    YClmnAxis(j).StPoint.ptX = YClmnAxis(j).StPoint.ptX + tmpX
                    YClmnAxis(j).StPoint.ptY = YClmnAxis(j).StPoint.ptY + tmpY
                    YClmnAxis(j).EnPoint.ptX = YClmnAxis(j).EnPoint.ptX + tmpX
                    YClmnAxis(j).EnPoint.ptY = YClmnAxis(j).EnPoint.ptY + tmpY
                Next

                ' W and V are moved only when present, since they may be absent from the file.
                If Not WClmnAxis Is Nothing Then
                    i = UBound(WClmnAxis)
                    For j = 0 To i
                        WClmnAxis(j).StPoint.ptX = WClmnAxis(j).StPoint.ptX + tmpX
                        WClmnAxis(j).StPoint.ptY = WClmnAxis(j).StPoint.ptY + tmpY
                        WClmnAxis(j).EnPoint.ptX = WClmnAxis(j).EnPoint.ptX + tmpX
                        WClmnAxis(j).EnPoint.ptY = WClmnAxis(j).EnPoint.ptY + tmpY
                    Next
                End If
                If Not VClmnAxis Is Nothing Then
                    i = UBound(VClmnAxis)
                    For j = 0 To i
                        VClmnAxis(j).StPoint.ptX = VClmnAxis(j).StPoint.ptX + tmpX
                        VClmnAxis(j).StPoint.ptY = VClmnAxis(j).StPoint.ptY + tmpY
                        VClmnAxis(j).EnPoint.ptX = VClmnAxis(j).EnPoint.ptX + tmpX
                        VClmnAxis(j).EnPoint.ptY = VClmnAxis(j).EnPoint.ptY + tmpY
                    Next
                End If
            ElseIf PreDataIn = 0 Then
                ' With no match and no request for a new grid, the user is warned and nothing is
                ' rebuilt or saved.
                MessageBox.Show("前回値を適用できません。" + vbNewLine + "最初から入力して下さい。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        Else
            ' Without saved-data use, the grid is rebuilt from scratch.
            PreDataIn = 1
        End If

        ' stGaisyuLn is rebuilt from the outline polyline on every call, even when a loaded grid
        ' was kept.
        If Not stWholeSum.PolyLine Is Nothing Then

            k = UBound(stWholeSum.PolyLine)
            ' myPolyPts is a working copy that the passes below compact in place.
            Dim myPolyPts(k) As Point

            For j = 0 To k

                myPolyPts(j).ptX = stWholeSum.PolyLine(j).ptX
                myPolyPts(j).ptY = stWholeSum.PolyLine(j).ptY

            Next

            ' Each pass drops vertices whose incoming and outgoing edges JdgParallelL finds
            ' parallel, writing kept points down to index ip and trimming. Passes repeat while the
            ' pass count i is below k - 1.
            i = 0
            Do While i < k - 1
                k = UBound(myPolyPts)
                ip = 0
                j = 0
                tmpXi = myPolyPts(k).ptX
                tmpYi = myPolyPts(k).ptY
                sst = myPolyPts(0).ptX
                ssy = myPolyPts(0).ptY
                iLxst = myPolyPts(1).ptX
                iLyst = myPolyPts(1).ptY

                ' Vertex 0 is tested against its wrap-around neighbours, the last point and point
                ' 1.
                If MyCal.JdgParallelL(tmpXi, tmpYi, sst, ssy, sst, ssy, iLxst, iLyst) Then
                    myPolyPts(ip).ptX = iLxst
                    myPolyPts(ip).ptY = iLyst
                    ip = ip + 1
                Else
                    myPolyPts(ip).ptX = sst
                    myPolyPts(ip).ptY = ssy
                    ip = ip + 1
                End If

                For j = 1 To k - 1
                    '外形線と交わる内法スパンの両端
                    '最まずは，重複線分の除去
                    tmpXi = myPolyPts(j - 1).ptX
                    tmpYi = myPolyPts(j - 1).ptY
                    sst = myPolyPts(j).ptX
                    ssy = myPolyPts(j).ptY
                    iLxst = myPolyPts(j + 1).ptX
                    iLyst = myPolyPts(j + 1).ptY
                    If MyCal.JdgParallelL(tmpXi, tmpYi, sst, ssy, sst, ssy, iLxst, iLyst) Then
                        '平行だった場合(1つ飛ばして)
                        myPolyPts(ip).ptX = iLxst
                        myPolyPts(ip).ptY = iLyst
                        ip = ip + 1
                        ' After a parallel pair the next point is written and j skips it, so that
                        ' point is not tested as a vertex in this pass.
                        j = j + 1
                    Else
                        myPolyPts(ip).ptX = sst
                        myPolyPts(ip).ptY = ssy
                        ip = ip + 1
                    End If
                Next

                ' The last vertex is tested against point 0 to close the ring.
                j = k
                tmpXi = myPolyPts(k - 1).ptX
                tmpYi = myPolyPts(k - 1).ptY
                sst = myPolyPts(k).ptX
                ssy = myPolyPts(k).ptY
                iLxst = myPolyPts(0).ptX
                iLyst = myPolyPts(0).ptY
                If MyCal.JdgParallelL(tmpXi, tmpYi, sst, ssy, sst, ssy, iLxst, iLyst) Then
                    '平行だった場合(1つ飛ばして)
                    myPolyPts(ip).ptX = iLxst
                    myPolyPts(ip).ptY = iLyst
                    ip = ip + 1
                Else
                    myPolyPts(ip).ptX = sst
                    myPolyPts(ip).ptY = ssy
                    ip = ip + 1
                End If

                ' The array shrinks to the ip points kept, and the next pass rereads k from it.
                ReDim Preserve myPolyPts(ip - 1)
                i = i + 1
            Loop

            ' Edge 0 runs from the last kept point to the first, and edge i from point i-1 to
            ' point i, giving a closed ring of ip edges. Example: the square (0,0), (10,0),
            ' (10,10), (0,10) gives edge 0 (0,10)-(0,0) and edge 1 (0,0)-(10,0).
            ReDim stGaisyuLn(ip - 1)

            tmpXi = myPolyPts(ip - 1).ptX
            tmpYi = myPolyPts(ip - 1).ptY
            sst = myPolyPts(0).ptX
            ssy = myPolyPts(0).ptY
            stGaisyuLn(0).StPoint.ptX = tmpXi
            stGaisyuLn(0).StPoint.ptY = tmpYi
            stGaisyuLn(0).EnPoint.ptX = sst
            stGaisyuLn(0).EnPoint.ptY = ssy
            For i = 1 To ip - 1
                tmpXi = myPolyPts(i - 1).ptX
                tmpYi = myPolyPts(i - 1).ptY
                sst = myPolyPts(i).ptX
                ssy = myPolyPts(i).ptY
                stGaisyuLn(i).StPoint.ptX = tmpXi
                stGaisyuLn(i).StPoint.ptY = tmpYi
                stGaisyuLn(i).EnPoint.ptX = sst
                stGaisyuLn(i).EnPoint.ptY = ssy

            Next

        End If
        ' SmplFlg 1 marks a four-sided outline (four edges after simplification) and -1 any other;
        ' ClimCalc reads it for its steps and bonuses.
        If PreDataIn = 1 Then
            If UBound(stGaisyuLn) = 3 Then
                SmplFlg = 1
            Else
                SmplFlg = -1
            End If

            Dim Xpitch As Integer '柱の見込みピッチ
            Dim MxAxisLn As Integer
            Dim AggrType As Integer
            Dim LnAddtn As Integer, LineSts As Integer
            Dim LnCdtn As Integer, ErrFlg As Integer
            ' Modes 0 and 1 use ClmSpanX as the pitch; other modes use 7000 when EcnmcSpnFlg is
            ' set, else 9000. W reuses the X settings and V the Y settings.
            If Not XAxis Is Nothing Then
                If ClmnAutoModeX = 0 Then
                    Xpitch = ClmSpanX
                ElseIf ClmnAutoModeX = 1 Then
                    Xpitch = ClmSpanX
                Else
                    If EcnmcSpnFlg = True Then
                        Xpitch = 7000
                    Else
                        Xpitch = 9000
                    End If
                End If

                ' Mode 0 lays a fixed pitch with ClimCalcEst. Other modes run ClimCalc twice. The
                ' first call tries MxAxisLn candidate spans (48 economic, 24 otherwise) with
                ' RtnFlg 0, returning the best span in LnCdtn and the pattern in LineSts. The
                ' second call builds that layout.
                If ClmnAutoModeX = 0 Then
                    AggrType = 1
                    ClimCalcEst("X", Xpitch) '例外計算
                Else
                    If EcnmcSpnFlg = True Then
                        MxAxisLn = 48   '配置軸線数規制
                    Else
                        MxAxisLn = 24   '配置軸線数規制
                    End If
                    AggrType = 2 '区間中央のみのあて方
                    LnAddtn = 0
                    ' LnCdtn and LineSts are shared across X, Y, W and V. A first call that
                    ' returns early or scores nothing above 1 leaves the previous axis's span in
                    ' LnCdtn.
                    ClimCalc("X", Xpitch, MxAxisLn, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第一次計算
                    ' ErrFlg is reported only after the first call; the second call clears and may
                    ' set it again unseen.
                    If ErrFlg = 1 Then
                        MessageBox.Show("柱数が規定値を超えました。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                    ' Patterns 1 to 4 pass through unchanged. Any other value keeps LnAddtn 0, and
                    ' the second call then runs pattern 1.
                    If LineSts = 1 Then
                        LnAddtn = 1
                    ElseIf LineSts = 2 Then
                        LnAddtn = 2
                    ElseIf LineSts = 3 Then
                        LnAddtn = 3
                    ElseIf LineSts = 4 Then
                        LnAddtn = 4
                    End If
                    ' The chosen span becomes the pitch for the second call, whose Num of 1 tries
                    ' only that span.
                    Xpitch = LnCdtn
                    ClimCalc("X", Xpitch, 1, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第2次計算

                End If
            End If

            ' Y uses the same two-stage scheme with ClmnAutoModeY and ClmSpanY.
            If Not YAxis Is Nothing Then
                If ClmnAutoModeY = 0 Then
                    Xpitch = ClmSpanY
                ElseIf ClmnAutoModeY = 1 Then
                    Xpitch = ClmSpanY
                Else
                    If EcnmcSpnFlg = True Then
                        Xpitch = 7000
                    Else
                        Xpitch = 9000
                    End If
                End If

                If ClmnAutoModeY = 0 Then
                    AggrType = 1
                    ClimCalcEst("Y", Xpitch) '例外計算
                Else
                    If EcnmcSpnFlg = True Then
                        MxAxisLn = 48   '配置軸線数規制
                    Else
                        MxAxisLn = 24   '配置軸線数規制
                    End If
                    AggrType = 2 '区間中央のみのあて方
                    LnAddtn = 0
                    Call ClimCalc("Y", Xpitch, MxAxisLn, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第一次計算
                    If ErrFlg = 1 Then
                        MessageBox.Show("柱数が規定値を超えました。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                    If LineSts = 1 Then
                        LnAddtn = 1
                    ElseIf LineSts = 2 Then
                        LnAddtn = 2
                    ElseIf LineSts = 3 Then
                        LnAddtn = 3
                    ElseIf LineSts = 4 Then
                        LnAddtn = 4
                    End If
                    Xpitch = LnCdtn
                    Call ClimCalc("Y", Xpitch, 1, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第2次計算

                End If
            End If

            ' W follows the X mode and span.
            If Not WAxis Is Nothing Then
                If ClmnAutoModeX = 0 Then
                    Xpitch = ClmSpanX
                ElseIf ClmnAutoModeX = 1 Then
                    Xpitch = ClmSpanX
                Else
                    If EcnmcSpnFlg = True Then
                        Xpitch = 7000
                    Else
                        Xpitch = 9000
                    End If
                End If

                If ClmnAutoModeX = 0 Then
                    AggrType = 1
                    ClimCalcEst("W", Xpitch) '例外計算
                Else
                    If EcnmcSpnFlg = True Then
                        MxAxisLn = 48   '配置軸線数規制
                    Else
                        MxAxisLn = 24   '配置軸線数規制
                    End If
                    AggrType = 2 '区間中央のみのあて方
                    LnAddtn = 0
                    ClimCalc("W", Xpitch, MxAxisLn, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第一次計算
                    If ErrFlg = 1 Then
                        MessageBox.Show("柱数が規定値を超えました。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                    If LineSts = 1 Then
                        LnAddtn = 1
                    ElseIf LineSts = 2 Then
                        LnAddtn = 2
                    ElseIf LineSts = 3 Then
                        LnAddtn = 3
                    ElseIf LineSts = 4 Then
                        LnAddtn = 4
                    End If
                    Xpitch = LnCdtn
                    ClimCalc("W", Xpitch, 1, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第2次計算

                End If
            End If

            ' V follows the Y mode and span.
            If Not VAxis Is Nothing Then
                If ClmnAutoModeY = 0 Then
                    Xpitch = ClmSpanY
                ElseIf ClmnAutoModeY = 1 Then
                    Xpitch = ClmSpanY
                Else
                    If EcnmcSpnFlg = True Then
                        Xpitch = 7000
                    Else
                        Xpitch = 9000
                    End If
                End If

                If ClmnAutoModeY = 0 Then
                    AggrType = 1
                    ClimCalcEst("V", Xpitch) '例外計算
                Else
                    If EcnmcSpnFlg = True Then
                        MxAxisLn = 48   '配置軸線数規制
                    Else
                        MxAxisLn = 24   '配置軸線数規制
                    End If
                    AggrType = 2 '区間中央のみのあて方
                    LnAddtn = 0
                    Call ClimCalc("V", Xpitch, MxAxisLn, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第一次計算
                    If ErrFlg = 1 Then
                        MessageBox.Show("柱数が規定値を超えました。", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                    If LineSts = 1 Then
                        LnAddtn = 1
                    ElseIf LineSts = 2 Then
                        LnAddtn = 2
                    ElseIf LineSts = 3 Then
                        LnAddtn = 3
                    ElseIf LineSts = 4 Then
                        LnAddtn = 4
                    End If
                    Xpitch = LnCdtn
                    Call ClimCalc("V", Xpitch, 1, AggrType, LnCdtn, LineSts, LnAddtn, ErrFlg) '第2次計算

                End If
            End If
            ' Saved only after a rebuild, so a kept loaded grid is not written back.
            Call ClmnDataOut()
        End If
    End Sub
    ''' <summary>
    ''' Turns the column axis sets into column rectangles. It estimates any missing size from line
    ''' spacing and finds the set crossing XClmnAxis at a right angle. At each crossing it builds a
    ''' rectangle and keeps it if a corner lies inside the outline; a second pass does the same for
    ''' the remaining two sets. It does nothing unless stGaisyuLn, XClmnAxis and YClmnAxis are all
    ''' present.
    ''' </summary>
    Public Sub ClmnMake()
        '柱作成関数
        Dim Xst As Double, Yst As Double, XEn As Double, Yen As Double, kLxst As Double, kLyst As Double, kLxen As Double, kLyen As Double
        Dim WLxst As Double, WLyst As Double, WLxen As Double, WLyen As Double
        Dim VLxst As Double, VLyst As Double, VLxen As Double, VLyen As Double
        Dim ik As Integer, i As Integer, j As Integer, k As Integer, h As Integer
        Dim MnAxisSiz As Double, AxisSiz As Double
        Dim LineSxPt(17) As Double
        Dim LineCdePts(7) As Double
        Dim ic As Integer, jc As Integer
        Dim axis As Line(), JWaxis As Line(), CntAxis As Line()
        Dim Rad As Double, MxSiz As Double, MnAxis As Line(), MnSiz As Double
        Dim ClmAxsAngle(2) As Double
        Dim AMn As Integer
        Dim TmpList As List(Of Integer) = New List(Of Integer)
        Dim ClmSizNPt As Double, ClmDst As Integer, ClmMode As Integer
        Dim ChkCnt As Integer

        ' Rad is pi (4·atan 1); the right-angle tests below compare against Rad/2, 3·Rad/2 and
        ' 5·Rad/2.
        Rad = Math.Atan(1) * 4

        '柱芯線ポリラインのそれぞれの交点を求める柱芯線ポリラインとの組み合わせをすべて行い交点を取得
        If Not stGaisyuLn Is Nothing And Not XClmnAxis Is Nothing And Not YClmnAxis Is Nothing Then
            ' A zero ClmSizX is estimated as round(max(mean gap, GetMode result)/100)*10 over
            ' adjacent X column lines. Values under 100 become 150, values over 1000 become 1000,
            ' and a single line gives 600. Example: gaps 6000, 6000 and 7500 with mode 6000 give
            ' 6500, so 650. Math.Round rounds halves to even, so 6250 gives 620.
            If ClmSizX = 0 Then
                'X軸
                If Not XClmnAxis Is Nothing Then

                    j = UBound(XClmnAxis)

                    ClmSizNPt = 0
                    TmpList.Clear()
                    If j <> 0 Then
                        For i = 0 To j - 1
                            Xst = XClmnAxis(i).StPoint.ptX
                            Yst = XClmnAxis(i).StPoint.ptY
                            XEn = XClmnAxis(i).EnPoint.ptX
                            Yen = XClmnAxis(i).EnPoint.ptY
                            kLxst = XClmnAxis(i + 1).StPoint.ptX
                            kLyst = XClmnAxis(i + 1).StPoint.ptY
                            kLxen = XClmnAxis(i + 1).EnPoint.ptX
                            kLyen = XClmnAxis(i + 1).EnPoint.ptY
                            '隣り合う軸線間の距離を集計する
                            ClmDst = CInt(Math.Abs(MyCal.LineSegDst(Xst, Yst, kLxst, kLyst, kLxen, kLyen)))
                            ' Each gap is rounded to a whole unit by CInt before it is listed and
                            ' summed.
                            TmpList.Add(ClmDst)
                            ClmSizNPt += ClmDst

                        Next

                        ClmMode = MyCal.GetMode(TmpList)
                        ' j, the last index, is also the number of gaps, so ClmSizNPt / j is the
                        ' mean gap.
                        ClmSizX = Math.Round(Math.Max(ClmSizNPt / j, ClmMode) / 10 / 10) * 10
                    Else
                        ClmSizX = 600
                    End If
                    ' The clamp sends small estimates up to 150, not 100, so 90 becomes 150.
                    If ClmSizX < 100 Then
                        ClmSizX = 150
                    End If
                    If ClmSizX > 1000 Then
                        ClmSizX = 1000
                    End If
                End If


            End If

            ' Y is estimated the same way from YClmnAxis.
            If ClmSizY = 0 Then
                'Y軸
                If Not YClmnAxis Is Nothing Then

                    j = UBound(YClmnAxis)

                    ClmSizNPt = 0
                    TmpList.Clear()
                    If j <> 0 Then
                        For i = 0 To j - 1
                            Xst = YClmnAxis(i).StPoint.ptX
                            Yst = YClmnAxis(i).StPoint.ptY
                            XEn = YClmnAxis(i).EnPoint.ptX
                            Yen = YClmnAxis(i).EnPoint.ptY
                            kLxst = YClmnAxis(i + 1).StPoint.ptX
                            kLyst = YClmnAxis(i + 1).StPoint.ptY
                            kLxen = YClmnAxis(i + 1).EnPoint.ptX
                            kLyen = YClmnAxis(i + 1).EnPoint.ptY
                            ClmDst = CInt(Math.Abs(MyCal.LineSegDst(Xst, Yst, kLxst, kLyst, kLxen, kLyen)))
                            TmpList.Add(ClmDst)
                            ClmSizNPt += ClmDst

                        Next

                        ClmMode = MyCal.GetMode(TmpList)
                        ClmSizY = Math.Round(Math.Max(ClmSizNPt / j, ClmMode) / 10 / 10) * 10
                    Else
                        ClmSizY = 600
                    End If
                    If ClmSizY < 100 Then
                        ClmSizY = 150
                    End If
                    If ClmSizY > 1000 Then
                        ClmSizY = 1000
                    End If
                End If
            End If


            ' W is estimated only when ClmSizW is zero; a nonzero ClmSizW is replaced by ClmSizX.
            If ClmSizW = 0 Then

                'W軸
                If Not WClmnAxis Is Nothing Then

                    j = UBound(WClmnAxis)

                    ClmSizNPt = 0
                    TmpList.Clear()
                    If j <> 0 Then
                        For i = 0 To j - 1
                            Xst = WClmnAxis(i).StPoint.ptX
                            Yst = WClmnAxis(i).StPoint.ptY
                            XEn = WClmnAxis(i).EnPoint.ptX
                            Yen = WClmnAxis(i).EnPoint.ptY
                            kLxst = WClmnAxis(i + 1).StPoint.ptX
                            kLyst = WClmnAxis(i + 1).StPoint.ptY
                            kLxen = WClmnAxis(i + 1).EnPoint.ptX
                            kLyen = WClmnAxis(i + 1).EnPoint.ptY
                            ClmDst = CInt(Math.Abs(MyCal.LineSegDst(Xst, Yst, kLxst, kLyst, kLxen, kLyen)))
                            TmpList.Add(ClmDst)
                            ClmSizNPt += ClmDst

                        Next

                        ClmMode = MyCal.GetMode(TmpList)
                        ClmSizW = Math.Round(Math.Max(ClmSizNPt / j, ClmMode) / 10 / 10) * 10
                    Else
                        ClmSizW = 600
                    End If
                    If ClmSizW < 100 Then
                        ClmSizW = 150
                    End If
                    If ClmSizW > 1000 Then
                        ClmSizW = 1000
                    End If
                End If
            Else
                ClmSizW = ClmSizX
            End If

            ' V likewise; a nonzero ClmSizV is replaced by ClmSizY.
            If ClmSizV = 0 Then
                'V軸
                If Not VClmnAxis Is Nothing Then

                    j = UBound(VClmnAxis)

                    ClmSizNPt = 0
                    TmpList.Clear()
                    If j <> 0 Then
                        For i = 0 To j - 1
                            Xst = VClmnAxis(i).StPoint.ptX
                            Yst = VClmnAxis(i).StPoint.ptY
                            XEn = VClmnAxis(i).EnPoint.ptX
                            Yen = VClmnAxis(i).EnPoint.ptY
                            kLxst = VClmnAxis(i + 1).StPoint.ptX
                            kLyst = VClmnAxis(i + 1).StPoint.ptY
                            kLxen = VClmnAxis(i + 1).EnPoint.ptX
                            kLyen = VClmnAxis(i + 1).EnPoint.ptY
                            ClmDst = CInt(Math.Abs(MyCal.LineSegDst(Xst, Yst, kLxst, kLyst, kLxen, kLyen)))
                            TmpList.Add(ClmDst)
                            ClmSizNPt += ClmDst

                        Next

                        ClmMode = MyCal.GetMode(TmpList)
                        ClmSizV = Math.Round(Math.Max(ClmSizNPt / j, ClmMode) / 10 / 10) * 10
                    Else
                        ClmSizV = 600
                    End If
                    If ClmSizV < 100 Then
                        ClmSizV = 150
                    End If
                    If ClmSizV > 1000 Then
                        ClmSizV = 1000
                    End If
                End If

            Else
                ClmSizV = ClmSizY
            End If

            ' The outline edges are copied into MyCal's Bound arrays before the JdgPntInPoly2
            ' tests, which receive only a point.
            j = UBound(stGaisyuLn)
            ClassLibraryThings.Calculation2D.LineBoundary(j)
            For i = 0 To j
                MyCal.BoundX1(i) = stGaisyuLn(i).StPoint.ptX
                MyCal.BoundY1(i) = stGaisyuLn(i).StPoint.ptY
                MyCal.BoundX2(i) = stGaisyuLn(i).EnPoint.ptX
                MyCal.BoundY2(i) = stGaisyuLn(i).EnPoint.ptY
            Next
            Xst = XClmnAxis(0).StPoint.ptX
            Yst = XClmnAxis(0).StPoint.ptY
            XEn = XClmnAxis(0).EnPoint.ptX
            Yen = XClmnAxis(0).EnPoint.ptY
            kLxst = YClmnAxis(0).StPoint.ptX
            kLyst = YClmnAxis(0).StPoint.ptY
            kLxen = YClmnAxis(0).EnPoint.ptX
            kLyen = YClmnAxis(0).EnPoint.ptY
            ' A missing W or V set is given an all-zero line for the angle test.
            If Not WClmnAxis Is Nothing Then
                WLxst = WClmnAxis(0).StPoint.ptX
                WLyst = WClmnAxis(0).StPoint.ptY
                WLxen = WClmnAxis(0).EnPoint.ptX
                WLyen = WClmnAxis(0).EnPoint.ptY
            Else
                WLxst = 0
                WLyst = 0
                WLxen = 0
                WLyen = 0

            End If
            If Not VClmnAxis Is Nothing Then
                VLxst = VClmnAxis(0).StPoint.ptX
                VLyst = VClmnAxis(0).StPoint.ptY
                VLxen = VClmnAxis(0).EnPoint.ptX
                VLyen = VClmnAxis(0).EnPoint.ptY
            Else
                VLxst = 0
                VLyst = 0
                VLxen = 0
                VLyen = 0
            End If
            '軸線同士の交点
            ClmAxsAngle(0) = Math.Abs(MyCal.SegAngle(Xst, Yst, XEn, Yen, kLxst, kLyst, kLxen, kLyen))
            ClmAxsAngle(1) = Math.Abs(MyCal.SegAngle(Xst, Yst, XEn, Yen, WLxst, WLyst, WLxen, WLyen))
            ClmAxsAngle(2) = Math.Abs(MyCal.SegAngle(Xst, Yst, XEn, Yen, VLxst, VLyst, VLxen, VLyen))

            ' XClmnAxis is the first family, with its size in MxSiz. The first of Y, W and V whose
            ' first line meets X's first line at a right angle (within 0.01 rad) becomes CntAxis,
            ' and the other two pair up as axis and MnAxis.
            JWaxis = XClmnAxis
            MxSiz = ClmSizX

            ' If no set is at a right angle, Y is used as CntAxis, and AxisSiz and MnAxisSiz come
            ' from W and V.
            If Math.Abs(ClmAxsAngle(0) - Rad / 2) < 0.01 Or Math.Abs(ClmAxsAngle(0) - Rad / 2 * 3) < 0.01 Or Math.Abs(ClmAxsAngle(0) - Rad / 2 * 5) < 0.01 Then
                CntAxis = YClmnAxis
                MnSiz = ClmSizY
                If Not WClmnAxis Is Nothing Then
                    axis = WClmnAxis
                    AxisSiz = ClmSizW
                End If
                If Not VClmnAxis Is Nothing Then
                    MnAxis = VClmnAxis
                    MnAxisSiz = ClmSizV

                End If
            ElseIf Math.Abs(ClmAxsAngle(1) - Rad / 2) < 0.01 Or Math.Abs(ClmAxsAngle(1) - Rad / 2 * 3) < 0.01 Or Math.Abs(ClmAxsAngle(1) - Rad / 2 * 5) < 0.01 Then
                CntAxis = WClmnAxis
                MnSiz = ClmSizW
                axis = YClmnAxis
                AxisSiz = ClmSizY
                If Not VClmnAxis Is Nothing Then
                    MnAxis = VClmnAxis
                    MnAxisSiz = ClmSizV

                End If
            ElseIf Math.Abs(ClmAxsAngle(2) - Rad / 2) < 0.01 Or Math.Abs(ClmAxsAngle(2) - Rad / 2 * 3) < 0.01 Or Math.Abs(ClmAxsAngle(2) - Rad / 2 * 5) < 0.01 Then
                CntAxis = VClmnAxis
                MnSiz = ClmSizV
                axis = YClmnAxis
                AxisSiz = ClmSizY
                If Not WClmnAxis Is Nothing Then
                    MnAxis = WClmnAxis
                    MnAxisSiz = ClmSizW

                End If
            Else
                CntAxis = YClmnAxis
                If Not WClmnAxis Is Nothing Then
                    axis = WClmnAxis
                End If
                If Not VClmnAxis Is Nothing Then
                    MnAxis = VClmnAxis
                End If
                MnSiz = ClmSizY
                AxisSiz = ClmSizW

                MnAxisSiz = ClmSizV

            End If

            ' ClmAxisXY and ClmPolyXY are sized for every crossing. Only ClmPolyXY is trimmed
            ' afterwards to the AMn columns kept, so ClmAxisXY keeps unused entries past AMn.
            k = UBound(JWaxis)
            h = UBound(CntAxis)
            ReDim ClmAxisXY((k + 1) * (h + 1))
            ReDim ClmPolyXY((k + 1) * (h + 1))
            AMn = 0
            For ik = 0 To k
                Xst = JWaxis(ik).StPoint.ptX
                Yst = JWaxis(ik).StPoint.ptY
                XEn = JWaxis(ik).EnPoint.ptX
                Yen = JWaxis(ik).EnPoint.ptY
                ic = 0

                ' Both lines are lengthened by 100 at each end so that crossings at their very
                ' ends still count. LineCdePts 0–3 hold the X-side line and 4–7 the crossing line.
                For Each itm In MyCal.LineSegExtend(XEn, Yen, Xst, Yst, 100)
                    LineCdePts(ic) = itm
                    ic = ic + 1
                Next

                ic = 2
                For Each itm In MyCal.LineSegExtend(Xst, Yst, XEn, Yen, 100)
                    LineCdePts(ic) = itm
                    ic = ic + 1
                Next
                Xst = LineCdePts(0)
                Yst = LineCdePts(1)
                XEn = LineCdePts(2)
                Yen = LineCdePts(3)
                For jc = 0 To h
                    kLxst = CntAxis(jc).StPoint.ptX
                    kLyst = CntAxis(jc).StPoint.ptY
                    kLxen = CntAxis(jc).EnPoint.ptX
                    kLyen = CntAxis(jc).EnPoint.ptY
                    ic = 4

                    For Each itm In MyCal.LineSegExtend(kLxen, kLyen, kLxst, kLyst, 100)
                        LineCdePts(ic) = itm
                        ic = ic + 1
                    Next

                    ic = 6
                    For Each itm In MyCal.LineSegExtend(kLxst, kLyst, kLxen, kLyen, 100)
                        LineCdePts(ic) = itm
                        ic = ic + 1
                    Next

                    kLxst = LineCdePts(4)
                    kLyst = LineCdePts(5)
                    kLxen = LineCdePts(6)
                    kLyen = LineCdePts(7)
                    If MyCal.JdgLineIntSec(Xst, Yst, XEn, Yen, kLxst, kLyst, kLxen, kLyen) Then

                        ' LineSxPt 0–1 is the crossing point. Slots 2–5 are the points MnSiz/2 on
                        ' either side of it along the X-side line, and 6–9 the points MxSiz/2
                        ' along the crossing line.
                        ic = 0
                        For Each itm In MyCal.LineIntSec(Xst, Yst, XEn, Yen, kLxst, kLyst, kLxen, kLyen)

                            LineSxPt(ic) = itm
                            ic = ic + 1

                        Next

                        ic = 2
                        For Each itm In MyCal.LineSegExtend(XEn, Yen, LineSxPt(0), LineSxPt(1), MnSiz / 2)
                            LineSxPt(ic) = itm
                            ic = ic + 1
                        Next

                        ic = 4
                        For Each itm In MyCal.LineSegExtend(Xst, Yst, LineSxPt(0), LineSxPt(1), MnSiz / 2)
                            LineSxPt(ic) = itm
                            ic = ic + 1
                        Next
                        ic = 6
                        For Each itm In MyCal.LineSegExtend(kLxen, kLyen, LineSxPt(0), LineSxPt(1), MxSiz / 2)
                            LineSxPt(ic) = itm
                            ic = ic + 1
                        Next
                        ic = 8
                        For Each itm In MyCal.LineSegExtend(kLxst, kLyst, LineSxPt(0), LineSxPt(1), MxSiz / 2)
                            LineSxPt(ic) = itm
                            ic = ic + 1
                        Next

                        ' The 2–5 segment is offset MxSiz/2 to the left (slots 10–13) and right
                        ' (14–17), giving four corners. Example: ClmSizX 600 and ClmSizY 800 give
                        ' a rectangle 800 along the X line and 600 across it.
                        ChkCnt = 0
                        ic = 10
                        For Each itm In MyCal.VecParaMoveLeft(LineSxPt(2), LineSxPt(3), LineSxPt(4), LineSxPt(5), MxSiz / 2)

                            LineSxPt(ic) = itm
                            ic = ic + 1

                        Next
                        '既存の相当する柱が影であるとき（片方）
                        If MyCal.JdgPntInPoly2(LineSxPt(10), LineSxPt(11)) Or MyCal.JdgPntInPoly2(LineSxPt(12), LineSxPt(13)) Then
                            ' One corner inside the outline is enough to keep the column, so
                            ' columns partly outside are kept too.
                            ChkCnt = 1
                        End If

                        ic = 14
                        For Each itm In MyCal.VecParaMoveRight(LineSxPt(2), LineSxPt(3), LineSxPt(4), LineSxPt(5), MxSiz / 2)
                            LineSxPt(ic) = itm
                            ic = ic + 1
                        Next

                        '既存の相当する柱が影であるとき（片方）
                        If MyCal.JdgPntInPoly2(LineSxPt(14), LineSxPt(15)) Or MyCal.JdgPntInPoly2(LineSxPt(16), LineSxPt(17)) Then
                            ChkCnt = 1
                        End If

                        If ChkCnt = 1 Then

                            ClmAxisXY(AMn).XAxis.StPoint.ptX = LineSxPt(2)
                            ClmAxisXY(AMn).XAxis.StPoint.ptY = LineSxPt(3)
                            ClmAxisXY(AMn).XAxis.EnPoint.ptX = LineSxPt(4)
                            ClmAxisXY(AMn).XAxis.EnPoint.ptY = LineSxPt(5)
                            ClmAxisXY(AMn).YAxis.StPoint.ptX = LineSxPt(6)
                            ClmAxisXY(AMn).YAxis.StPoint.ptY = LineSxPt(7)
                            ClmAxisXY(AMn).YAxis.EnPoint.ptX = LineSxPt(8)
                            ClmAxisXY(AMn).YAxis.EnPoint.ptY = LineSxPt(9)
                            ' Corners are stored in the order 10, 12, 16, 14, so they run around
                            ' the rectangle: the left side from start to end, then the right side
                            ' from end back to start.
                            ClmPolyXY(AMn).j = New Point(3) {}
                            ClmPolyXY(AMn).j(0).ptX = LineSxPt(10)
                            ClmPolyXY(AMn).j(0).ptY = LineSxPt(11)
                            ClmPolyXY(AMn).j(1).ptX = LineSxPt(12)
                            ClmPolyXY(AMn).j(1).ptY = LineSxPt(13)
                            ClmPolyXY(AMn).j(2).ptX = LineSxPt(16)
                            ClmPolyXY(AMn).j(2).ptY = LineSxPt(17)
                            ClmPolyXY(AMn).j(3).ptX = LineSxPt(14)
                            ClmPolyXY(AMn).j(3).ptY = LineSxPt(15)
                            AMn = AMn + 1

                        End If

                    End If

                Next


            Next
            ' With no column kept, ReDim Preserve to -1 leaves an empty array.
            ReDim Preserve ClmPolyXY(AMn - 1)

            ' The second pass over axis and MnAxis, using AxisSiz and MnAxisSiz, runs only when
            ' both sets exist.
            If Not axis Is Nothing Then
                If Not MnAxis Is Nothing Then
                    k = UBound(axis)
                    h = UBound(MnAxis)
                    ReDim ClmAxisWV((k + 1) * (h + 1))
                    ReDim ClmPolyWV((k + 1) * (h + 1))
                    AMn = 0
                    For ik = 0 To k
                        Xst = axis(ik).StPoint.ptX
                        Yst = axis(ik).StPoint.ptY
                        XEn = axis(ik).EnPoint.ptX
                        Yen = axis(ik).EnPoint.ptY
                        ic = 0

                        For Each itm In MyCal.LineSegExtend(XEn, Yen, Xst, Yst, 100)
                            LineCdePts(ic) = itm
                            ic = ic + 1
                        Next

                        ic = 2
                        For Each itm In MyCal.LineSegExtend(Xst, Yst, XEn, Yen, 100)
                            LineCdePts(ic) = itm
                            ic = ic + 1
                        Next
                        Xst = LineCdePts(0)
                        Yst = LineCdePts(1)
                        XEn = LineCdePts(2)
                        Yen = LineCdePts(3)
                        For jc = 0 To h
                            kLxst = MnAxis(jc).StPoint.ptX
                            kLyst = MnAxis(jc).StPoint.ptY
                            kLxen = MnAxis(jc).EnPoint.ptX
                            kLyen = MnAxis(jc).EnPoint.ptY
                            ic = 4

                            For Each itm In MyCal.LineSegExtend(kLxen, kLyen, kLxst, kLyst, 100)
                                LineCdePts(ic) = itm
                                ic = ic + 1
                            Next

                            ic = 6
                            For Each itm In MyCal.LineSegExtend(kLxst, kLyst, kLxen, kLyen, 100)
                                LineCdePts(ic) = itm
                                ic = ic + 1
                            Next

                            kLxst = LineCdePts(4)
                            kLyst = LineCdePts(5)
                            kLxen = LineCdePts(6)
                            kLyen = LineCdePts(7)
                            If MyCal.JdgLineIntSec(Xst, Yst, XEn, Yen, kLxst, kLyst, kLxen, kLyen) Then

                                ic = 0
                                For Each itm In MyCal.LineIntSec(Xst, Yst, XEn, Yen, kLxst, kLyst, kLxen, kLyen)

                                    LineSxPt(ic) = itm
                                    ic = ic + 1

                                Next

                                ic = 2
                                For Each itm In MyCal.LineSegExtend(XEn, Yen, LineSxPt(0), LineSxPt(1), MnAxisSiz / 2)
                                    LineSxPt(ic) = itm
                                    ic = ic + 1
                                Next

                                ic = 4
                                For Each itm In MyCal.LineSegExtend(Xst, Yst, LineSxPt(0), LineSxPt(1), MnAxisSiz / 2)
                                    LineSxPt(ic) = itm
                                    ic = ic + 1
                                Next
                                ic = 6
                                For Each itm In MyCal.LineSegExtend(kLxen, kLyen, LineSxPt(0), LineSxPt(1), AxisSiz / 2)
                                    LineSxPt(ic) = itm
                                    ic = ic + 1
                                Next
                                ic = 8
                                For Each itm In MyCal.LineSegExtend(kLxst, kLyst, LineSxPt(0), LineSxPt(1), AxisSiz / 2)
                                    LineSxPt(ic) = itm
                                    ic = ic + 1
                                Next
                                ' ClmAxisWV(AMn) is written before the inside test. If the column
                                ' is rejected, AMn does not advance and the next crossing
                                ' overwrites the entry.
                                ClmAxisWV(AMn).XAxis.StPoint.ptX = LineSxPt(2)
                                ClmAxisWV(AMn).XAxis.StPoint.ptY = LineSxPt(3)
                                ClmAxisWV(AMn).XAxis.EnPoint.ptX = LineSxPt(4)
                                ClmAxisWV(AMn).XAxis.EnPoint.ptY = LineSxPt(5)
                                ClmAxisWV(AMn).YAxis.StPoint.ptX = LineSxPt(6)
                                ClmAxisWV(AMn).YAxis.StPoint.ptY = LineSxPt(7)
                                ClmAxisWV(AMn).YAxis.EnPoint.ptX = LineSxPt(8)
                                ClmAxisWV(AMn).YAxis.EnPoint.ptY = LineSxPt(9)

                                ChkCnt = 0
                                ic = 10
                                For Each itm In MyCal.VecParaMoveLeft(LineSxPt(2), LineSxPt(3), LineSxPt(4), LineSxPt(5), AxisSiz / 2)

                                    LineSxPt(ic) = itm
                                    ic = ic + 1

                                Next
                                '既存の相当する柱が影であるとき（片方）
                                If MyCal.JdgPntInPoly2(LineSxPt(10), LineSxPt(11)) Or MyCal.JdgPntInPoly2(LineSxPt(12), LineSxPt(13)) Then
                                    ChkCnt = 1
                                End If

                                ic = 14
                                For Each itm In MyCal.VecParaMoveRight(LineSxPt(2), LineSxPt(3), LineSxPt(4), LineSxPt(5), AxisSiz / 2)
                                    LineSxPt(ic) = itm
                                    ic = ic + 1
                                Next

                                '既存の相当する柱が影であるとき（片方）
                                If MyCal.JdgPntInPoly2(LineSxPt(14), LineSxPt(15)) Or MyCal.JdgPntInPoly2(LineSxPt(16), LineSxPt(17)) Then
                                    ChkCnt = 1
                                End If

                                If ChkCnt = 1 Then

                                    ClmAxisWV(AMn).XAxis.StPoint.ptX = LineSxPt(2)
                                    ClmAxisWV(AMn).XAxis.StPoint.ptY = LineSxPt(3)
                                    ClmAxisWV(AMn).XAxis.EnPoint.ptX = LineSxPt(4)
                                    ClmAxisWV(AMn).XAxis.EnPoint.ptY = LineSxPt(5)
                                    ClmAxisWV(AMn).YAxis.StPoint.ptX = LineSxPt(6)
                                    ClmAxisWV(AMn).YAxis.StPoint.ptY = LineSxPt(7)
                                    ClmAxisWV(AMn).YAxis.EnPoint.ptX = LineSxPt(8)
                                    ClmAxisWV(AMn).YAxis.EnPoint.ptY = LineSxPt(9)

                                    ClmPolyWV(AMn).j = New Point(3) {}
                                    ClmPolyWV(AMn).j(0).ptX = LineSxPt(10)
                                    ClmPolyWV(AMn).j(0).ptY = LineSxPt(11)
                                    ClmPolyWV(AMn).j(1).ptX = LineSxPt(12)
                                    ClmPolyWV(AMn).j(1).ptY = LineSxPt(13)
                                    ClmPolyWV(AMn).j(2).ptX = LineSxPt(16)
                                    ClmPolyWV(AMn).j(2).ptY = LineSxPt(17)
                                    ClmPolyWV(AMn).j(3).ptX = LineSxPt(14)
                                    ClmPolyWV(AMn).j(3).ptY = LineSxPt(15)
                                    AMn = AMn + 1

                                End If
                            End If

                        Next

                    Next
                    ' Only ClmPolyWV is trimmed, as in the first pass.
                    ReDim Preserve ClmPolyWV(AMn - 1)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Writes the column axis sets, then the current XAxis and YAxis, to sFilePathD6 as text. Each
    ''' section is a header line (X, Y, W, V, #, NX, NY, N#) followed by one row per line, in the
    ''' order ClmnDataIn reads. An empty set writes only its header.
    ''' </summary>
    Public Sub ClmnDataOut()
        Dim iLL As Integer, k As Integer
        Dim Xst As Double, Yst As Double, XEn As Double, Yen As Double

        ' sArrayD6 ends in one empty slot: each write fills the last slot and then grows the array
        ' by one.
        ReDim sArrayD6(1)

        sArrayD6(0) = "X"
        If Not XClmnAxis Is Nothing Then

            For iLL = 0 To UBound(XClmnAxis)

                Xst = XClmnAxis(iLL).StPoint.ptX
                Yst = XClmnAxis(iLL).StPoint.ptY
                XEn = XClmnAxis(iLL).EnPoint.ptX
                Yen = XClmnAxis(iLL).EnPoint.ptY
                k = UBound(sArrayD6)
                ' A row is a space before each of the four CStr values, e.g. " 0 0 12000.5 0".
                ' Because rows start with a space, ClmnDataIn never takes a row for a header.
                sArrayD6(k) = " " + CStr(Xst) + " " + CStr(Yst) + " " + CStr(XEn) + " " + CStr(Yen)
                ReDim Preserve sArrayD6(k + 1)

            Next

        End If
        k = UBound(sArrayD6)
        sArrayD6(k) = "Y"

        ReDim Preserve sArrayD6(k + 1)
        If Not YClmnAxis Is Nothing Then

            For iLL = 0 To UBound(YClmnAxis)

                Xst = YClmnAxis(iLL).StPoint.ptX
                Yst = YClmnAxis(iLL).StPoint.ptY
                XEn = YClmnAxis(iLL).EnPoint.ptX
                Yen = YClmnAxis(iLL).EnPoint.ptY
                k = UBound(sArrayD6)
                sArrayD6(k) = " " + CStr(Xst) + " " + CStr(Yst) + " " + CStr(XEn) + " " + CStr(Yen)
                ReDim Preserve sArrayD6(k + 1)

            Next

        End If

        k = UBound(sArrayD6)
        sArrayD6(k) = "W"
        ReDim Preserve sArrayD6(k + 1)
        If Not WClmnAxis Is Nothing Then

            For iLL = 0 To UBound(WClmnAxis)

                Xst = WClmnAxis(iLL).StPoint.ptX
                Yst = WClmnAxis(iLL).StPoint.ptY
                XEn = WClmnAxis(iLL).EnPoint.ptX
                Yen = WClmnAxis(iLL).EnPoint.ptY
                k = UBound(sArrayD6)
                sArrayD6(k) = " " + CStr(Xst) + " " + CStr(Yst) + " " + CStr(XEn) + " " + CStr(Yen)
                ReDim Preserve sArrayD6(k + 1)

            Next


        End If
        k = UBound(sArrayD6)
        sArrayD6(k) = "V"

        ReDim Preserve sArrayD6(k + 1)
        If Not VClmnAxis Is Nothing Then

            For iLL = 0 To UBound(VClmnAxis)

                Xst = VClmnAxis(iLL).StPoint.ptX
                Yst = VClmnAxis(iLL).StPoint.ptY
                XEn = VClmnAxis(iLL).EnPoint.ptX
                Yen = VClmnAxis(iLL).EnPoint.ptY
                k = UBound(sArrayD6)
                sArrayD6(k) = " " + CStr(Xst) + " " + CStr(Yst) + " " + CStr(XEn) + " " + CStr(Yen)
                ReDim Preserve sArrayD6(k + 1)

            Next


        End If

        k = UBound(sArrayD6)

        ' "#" ends the column sets. NX and NY hold the axis lines the grid was built from, read
        ' back as XAxisPre and YAxisPre.
        sArrayD6(k) = "#"
        ReDim Preserve sArrayD6(k + 1)
        k = UBound(sArrayD6)
        sArrayD6(k) = "NX"
        ReDim Preserve sArrayD6(k + 1)
        ' The current XAxis and YAxis are saved so that the next load can tell whether the plan
        ' has moved.
        If Not XAxis Is Nothing Then

            For iLL = 0 To UBound(XAxis)

                Xst = XAxis(iLL).StPoint.ptX
                Yst = XAxis(iLL).StPoint.ptY
                XEn = XAxis(iLL).EnPoint.ptX
                Yen = XAxis(iLL).EnPoint.ptY
                k = UBound(sArrayD6)
                sArrayD6(k) = " " + CStr(Xst) + " " + CStr(Yst) + " " + CStr(XEn) + " " + CStr(Yen)
                ReDim Preserve sArrayD6(k + 1)

            Next

        End If

        k = UBound(sArrayD6)
        sArrayD6(k) = "NY"
        ReDim Preserve sArrayD6(k + 1)
        If Not YAxis Is Nothing Then

            For iLL = 0 To UBound(YAxis)

                Xst = YAxis(iLL).StPoint.ptX
                Yst = YAxis(iLL).StPoint.ptY
                XEn = YAxis(iLL).EnPoint.ptX
                Yen = YAxis(iLL).EnPoint.ptY
                k = UBound(sArrayD6)
                sArrayD6(k) = " " + CStr(Xst) + " " + CStr(Yst) + " " + CStr(XEn) + " " + CStr(Yen)
                ReDim Preserve sArrayD6(k + 1)

            Next

        End If

        k = UBound(sArrayD6)

        sArrayD6(k) = "N#"
        ReDim Preserve sArrayD6(k + 1)
        ' The trailing empty slot is dropped before writing: k is the new upper bound, so k - 1 is
        ' the N# line.
        k = UBound(sArrayD6)
        ReDim Preserve sArrayD6(k - 1)
        ' Encoding.Default is used for both writing and reading, so the file round-trips on the
        ' same system.
        System.IO.File.WriteAllLines(sFilePathD6, sArrayD6, System.Text.Encoding.Default)


    End Sub
    ''' <summary>
    ''' Reads the file written by ClmnDataOut into XClmnAxis, YClmnAxis, WClmnAxis, VClmnAxis,
    ''' XAxisPre and YAxisPre. CntnFlg returns 1 when the user asks to start a new grid, after
    ''' finding no data or fewer than two X or Y lines; otherwise it returns 0.
    ''' </summary>
    Public Sub ClmnDataIn(ByRef CntnFlg As Integer)

        Dim TmpABC(9) As Double
        Dim CrdnAB(3) As Double

        Dim i As Integer, j As Integer, k As Integer
        Dim tString As String
        Dim ValNum As Integer
        Dim LastSC(3) As Integer
        Dim t(4) As String
        Dim ColNum As Integer
        Dim sj As Integer, sjn As Integer

        sArrayD6 = System.IO.File.ReadAllLines(sFilePathD6, System.Text.Encoding.Default)
        ' ValNum is the last index. An empty file gives -1 and a lone line gives 0; both count as
        ' no data.
        ValNum = UBound(sArrayD6)

        If ValNum < 1 Then
            ' Yes returns CntnFlg 1 so that the caller rebuilds; No returns 0 and the caller
            ' warns.
            If MessageBox.Show("前回のデータがありません。" + vbNewLine + "新規に作成しますか？", "継続確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                CntnFlg = 1
                Exit Sub
            Else
                CntnFlg = 0

                Exit Sub
            End If
        Else
            CntnFlg = 0
        End If

        i = 0
        j = 0
        For k = 0 To ValNum
            tString = sArrayD6(k)

            If Left(tString, 1) = "Y" Then
                j = k
            End If
        Next
        sjn = j - i - 1 - 1
        ReDim XClmnAxis(sjn)
        sj = 0
        For k = 1 To j - 1
            tString = sArrayD6(k)
            ColNum = Len(tString)
            ' Fields are split at the first four spaces. Example: " 0 0 12000.5 0" has spaces at
            ' 1, 3, 5 and 13 and a length of 14, giving 0, 0 and 12000.5.
            LastSC(0) = InStr(1, tString, " ", vbTextCompare)
            For i = 1 To 3
                LastSC(i) = InStr(LastSC(i - 1) + 1, tString, " ", vbTextCompare)
            Next
            t(0) = Left(tString, LastSC(0))
            For i = 1 To 3
                t(i) = Mid(tString, LastSC(i - 1) + 1, LastSC(i) - LastSC(i - 1))
            Next
            i = 4
            ' The last field is everything after the fourth space, the final 1 character in the
            ' example; Val ignores the trailing spaces left on the middle fields.
            t(4) = Right(tString, ColNum - LastSC(i - 1))


            ' A row of four zeros, an unused entry ClmnDataOut writes as " 0 0 0 0", is skipped.
            If Val(t(1)) = 0 And Val(t(2)) = 0 And Val(t(3)) = 0 And Val(t(4)) = 0 Then

            Else
                XClmnAxis(sj).StPoint.ptX = Val(t(1))
                XClmnAxis(sj).StPoint.ptY = Val(t(2))
                XClmnAxis(sj).EnPoint.ptX = Val(t(3))
                XClmnAxis(sj).EnPoint.ptY = Val(t(4))
                sj = sj + 1
            End If

        Next

        ' sj counts the rows kept. If every row was a zero row, the array becomes empty.
        ReDim Preserve XClmnAxis(sj - 1)
        ' Y rows lie between the last Y header and the last W header; W, V and # bound the later
        ' sections the same way.
        i = 0
        For k = 0 To ValNum
            tString = sArrayD6(k)

            If Left(tString, 1) = "Y" Then
                i = k
            End If
        Next
        j = 0
        For k = 0 To ValNum
            tString = sArrayD6(k)

            If Left(tString, 1) = "W" Then
                j = k
            End If
        Next

        sjn = j - i - 1 - 1
        ReDim YClmnAxis(sjn)
        sj = 0
        ' The For bounds are fixed when the loop starts, so reusing i for field parsing inside it
        ' does not change the rows read.
        For k = i + 1 To j - 1
            tString = sArrayD6(k)
            ColNum = Len(tString)
            LastSC(0) = InStr(1, tString, " ", vbTextCompare)
            For i = 1 To 3
                LastSC(i) = InStr(LastSC(i - 1) + 1, tString, " ", vbTextCompare)
            Next
            t(0) = Left(tString, LastSC(0))
            For i = 1 To 3
                t(i) = Mid(tString, LastSC(i - 1) + 1, LastSC(i) - LastSC(i - 1))
            Next
            i = 4
            t(4) = Right(tString, ColNum - LastSC(i - 1))


            If Val(t(1)) = 0 And Val(t(2)) = 0 And Val(t(3)) = 0 And Val(t(4)) = 0 Then

            Else
                YClmnAxis(sj).StPoint.ptX = Val(t(1))
                YClmnAxis(sj).StPoint.ptY = Val(t(2))
                YClmnAxis(sj).EnPoint.ptX = Val(t(3))
                YClmnAxis(sj).EnPoint.ptY = Val(t(4))
                sj = sj + 1
            End If

        Next

        ReDim Preserve YClmnAxis(sj - 1)

        ' Fewer than two X or Y lines cannot give a grid. Yes asks for a new grid. No leaves
        ' CntnFlg 0 and returns with only X and Y read.
        If UBound(XClmnAxis) < 1 Or UBound(YClmnAxis) < 1 Then
            If MessageBox.Show("有効な前回値がありません。" + vbNewLine + "新規に作成しますか？", "継続確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                CntnFlg = 1
                Exit Sub
            Else

            End If
        Else
            i = 0

            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 1) = "W" Then
                    i = k
                End If
            Next
            j = 0
            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 1) = "V" Then
                    j = k
                End If
            Next

            sjn = j - i - 1 - 1
            ' An empty W section gives sjn -1 and leaves WClmnAxis as it was.
            If sjn >= 0 Then
                ReDim WClmnAxis(sjn)
                sj = 0
                For k = i + 1 To j - 1
                    tString = sArrayD6(k)
                    ColNum = Len(tString)
                    LastSC(0) = InStr(1, tString, " ", vbTextCompare)
                    For i = 1 To 3
                        LastSC(i) = InStr(LastSC(i - 1) + 1, tString, " ", vbTextCompare)
                    Next
                    t(0) = Left(tString, LastSC(0))
                    For i = 1 To 3
                        t(i) = Mid(tString, LastSC(i - 1) + 1, LastSC(i) - LastSC(i - 1))
                    Next
                    i = 4
                    t(4) = Right(tString, ColNum - LastSC(i - 1))


                    If Val(t(1)) = 0 And Val(t(2)) = 0 And Val(t(3)) = 0 And Val(t(4)) = 0 Then

                    Else
                        WClmnAxis(sj).StPoint.ptX = Val(t(1))
                        WClmnAxis(sj).StPoint.ptY = Val(t(2))
                        WClmnAxis(sj).EnPoint.ptX = Val(t(3))
                        WClmnAxis(sj).EnPoint.ptY = Val(t(4))
                        sj = sj + 1
                    End If

                Next

                ReDim Preserve WClmnAxis(sj - 1)
            End If

            ' V rows run from the V header up to the "#" line that ClmnDataOut writes after them.
            i = 0

            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 1) = "V" Then
                    i = k
                End If
            Next
            j = 0
            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 1) = "#" Then
                    j = k
                End If
            Next

            sjn = j - i - 1 - 1
            ' An empty V section likewise leaves VClmnAxis unchanged.
            If sjn >= 0 Then
                ReDim VClmnAxis(sjn)
                sj = 0
                For k = i + 1 To j - 1
                    tString = sArrayD6(k)
                    ColNum = Len(tString)
                    LastSC(0) = InStr(1, tString, " ", vbTextCompare)
                    For i = 1 To 3
                        LastSC(i) = InStr(LastSC(i - 1) + 1, tString, " ", vbTextCompare)
                    Next
                    t(0) = Left(tString, LastSC(0))
                    For i = 1 To 3
                        t(i) = Mid(tString, LastSC(i - 1) + 1, LastSC(i) - LastSC(i - 1))
                    Next
                    i = 4
                    t(4) = Right(tString, ColNum - LastSC(i - 1))


                    If Val(t(1)) = 0 And Val(t(2)) = 0 And Val(t(3)) = 0 And Val(t(4)) = 0 Then

                    Else
                        VClmnAxis(sj).StPoint.ptX = Val(t(1))
                        VClmnAxis(sj).StPoint.ptY = Val(t(2))
                        VClmnAxis(sj).EnPoint.ptX = Val(t(3))
                        VClmnAxis(sj).EnPoint.ptY = Val(t(4))
                        sj = sj + 1
                    End If

                Next

                ReDim Preserve VClmnAxis(sj - 1)
            End If

            ' NX rows become XAxisPre; the search uses two characters so that the column headers
            ' do not match.
            i = 0

            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 2) = "NX" Then
                    i = k
                End If
            Next
            j = 0
            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 2) = "NY" Then
                    j = k
                End If
            Next

            sjn = j - i - 1 - 1
            '必要に応じて作成する
            '各文字列に対してラインタイプかわかるようなコードを入れておく
            ReDim XAxisPre(sjn)
            sj = 0
            For k = i + 1 To j - 1
                tString = sArrayD6(k)
                ColNum = Len(tString)
                LastSC(0) = InStr(1, tString, " ", vbTextCompare)
                For i = 1 To 3
                    LastSC(i) = InStr(LastSC(i - 1) + 1, tString, " ", vbTextCompare)
                Next
                t(0) = Left(tString, LastSC(0))
                For i = 1 To 3
                    t(i) = Mid(tString, LastSC(i - 1) + 1, LastSC(i) - LastSC(i - 1))
                Next
                i = 4
                t(4) = Right(tString, ColNum - LastSC(i - 1))


                ' A row of four zeros, an unused entry ClmnDataOut writes as " 0 0 0 0", is skipped.
                If Val(t(1)) = 0 And Val(t(2)) = 0 And Val(t(3)) = 0 And Val(t(4)) = 0 Then

                Else
                    XAxisPre(sj).StPoint.ptX = Val(t(1))
                    XAxisPre(sj).StPoint.ptY = Val(t(2))
                    XAxisPre(sj).EnPoint.ptX = Val(t(3))
                    XAxisPre(sj).EnPoint.ptY = Val(t(4))
                    sj = sj + 1
                End If

            Next

            ' XAxisPre is trimmed to the rows kept, ready for ClmnAxisMake's length comparison.
            ReDim Preserve XAxisPre(sj - 1)
            i = 0

            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 2) = "NY" Then
                    i = k
                End If
            Next
            j = 0
            For k = 0 To ValNum
                tString = sArrayD6(k)

                If Left(tString, 2) = "N#" Then
                    j = k
                End If
            Next

            sjn = j - i - 1 - 1
            '必要に応じて作成する
            '各文字列に対してラインタイプかわかるようなコードを入れておく
            ReDim YAxisPre(sjn)
            sj = 0
            For k = i + 1 To j - 1
                tString = sArrayD6(k)
                ColNum = Len(tString)
                LastSC(0) = InStr(1, tString, " ", vbTextCompare)
                For i = 1 To 3
                    LastSC(i) = InStr(LastSC(i - 1) + 1, tString, " ", vbTextCompare)
                Next
                t(0) = Left(tString, LastSC(0))
                For i = 1 To 3
                    t(i) = Mid(tString, LastSC(i - 1) + 1, LastSC(i) - LastSC(i - 1))
                Next
                i = 4
                t(4) = Right(tString, ColNum - LastSC(i - 1))


                If Val(t(1)) = 0 And Val(t(2)) = 0 And Val(t(3)) = 0 And Val(t(4)) = 0 Then

                Else
                    YAxisPre(sj).StPoint.ptX = Val(t(1))
                    YAxisPre(sj).StPoint.ptY = Val(t(2))
                    YAxisPre(sj).EnPoint.ptX = Val(t(3))
                    YAxisPre(sj).EnPoint.ptY = Val(t(4))
                    sj = sj + 1
                End If

            Next

            ' YAxisPre is trimmed the same way, from the rows between NY and N#.
            ReDim Preserve YAxisPre(sj - 1)

        End If
    End Sub
End Class

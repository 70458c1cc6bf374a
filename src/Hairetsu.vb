Option Strict Off
Option Explicit On

''' <summary>
''' Holds the program's shared data as module members, which Visual Basic makes shared and reachable
''' from any code in the project without the module name. Every array here is Nothing until
''' something ReDims it, so calling UBound on it or indexing it before then throws. The module also
''' keeps one Calculation2D instance, MyCal. The current line that MakeLine stores in it is seen by
''' every caller, so another caller's MakeLine must not come between a MakeLine and the
''' VecParaMoveLeftC or VecParaMoveRightC call that reads it.
''' </summary>
Public Module Hairetsu

    ' ---------- structures ----------
    Public Structure Point
        ''' <summary>
        ''' Point has the same field names as Calculation2D.Point2D but is a distinct type, so a
        ''' value of one cannot be assigned to the other. Points returned by the ...C members of
        ''' MyCal have to be copied across field by field.
        ''' </summary>
        Public ptX As Double
        Public ptY As Double
    End Structure

    ''' <summary>
    ''' Line matches Calculation2D.Line2D in shape only, so moving a value between the two types
    ''' also needs a field-by-field copy of both ends.
    ''' </summary>
    Public Structure Line
        Public StPoint As Point
        Public EnPoint As Point
    End Structure

    Public Structure LineClm
        ''' <summary>
        ''' Assigning a LineClm copies the reference to this array, not its elements. Two copies
        ''' therefore share and change the same lines until one of them is ReDimmed.
        ''' </summary>
        Public k() As Line
    End Structure

    Public Structure AXIS_WALL
        ''' <summary>
        ''' Nothing here ties this array's length to any count, and WallWide is one width for the
        ''' whole array.
        ''' </summary>
        Public ItWall() As Line
        Public WallWide As Double
    End Structure

    Public Structure EACH_LINE
        Public ItWall As Line
        Public LineAng As Double
        Public DsdFrmBS As Double
        Public WallWide As Double
        Public Cood As Integer
        Public Number As Integer
    End Structure

    Public Structure WALL_LR
        ''' <summary>
        ''' The left and right lines are held as a pair, so any WALL_LR array keeps both lines of a
        ''' wall at the same index.
        ''' </summary>
        Public ItWallL As Line
        Public ItWallR As Line
    End Structure

    Public Structure WALL_SEGS
        Public ItWallLClm As LineClm
        Public ItWallRClm As LineClm
    End Structure

    Public Structure WALL_TRM
        Public ItWallClm As LineClm
    End Structure

    Public Structure KAIKO
        Public Center() As Line
        ''' <summary>
        ''' Center and Axis are separate arrays, and nothing in the structure keeps their lengths
        ''' equal.
        ''' </summary>
        Public Axis() As Point
    End Structure

    Public Structure TATEGU
        Public Left As Line
        Public Right As Line
        Public Sikiri As Line
        Public Center As Line
        Public KisekiLn1 As Line
        Public KisekiLn2 As Line
        Public Type As Integer
        Public rds1 As Double
        Public rds2 As Double
    End Structure

    Public Structure SUNPO
        Public Main As Line
        Public Main2 As Line
        ''' <summary>
        ''' EachPnt and Dstns are sized independently, so code that reads them side by side has to
        ''' keep their lengths in step itself.
        ''' </summary>
        Public EachPnt() As Line
        Public Dstns() As Double
        Public EdgeCR As Double
    End Structure

    Public Structure SITSU
        Public Area As Double
        Public YukouArea As Double
        ''' <summary>
        ''' In a new or cleared SITSU this String field is Nothing.
        ''' </summary>
        Public SitsuName As String
        Public Iland As Integer
        Public FocusPnt As Point
        Public StsNmPnt As Point
    End Structure

    Public Structure SITSU_NAME
        Public Name As String
        Public Position As Point
        Public Iland As Integer
    End Structure

    Public Structure WHOLE_SUM
        ''' <summary>
        ''' stWholeSum is a single WHOLE_SUM value, so this array stays Nothing until it is sized.
        ''' </summary>
        Public PolyLine() As Point
        Public FocusPnt As Point
    End Structure

    Public Structure MOJI_INFO
        Public ptX As Double
        Public ptY As Double
        Public angX As Double
        Public angY As Double
        Public EchMoji As String
    End Structure

    Public Structure ENTER_MOJI
        ''' <summary>
        ''' Moji is a nested structure, so assigning an ENTER_MOJI copies its MOJI_INFO values. The
        ''' cn_f array, by contrast, is shared by reference between the copies.
        ''' </summary>
        Public Moji As MOJI_INFO
        Public lg As String
        Public ly As String
        Public Scale As Double
        Public cn As Integer
        Public cn_f() As Double
    End Structure

    Public Structure CLM_AXIS
        Public XAxis As Line
        Public YAxis As Line
    End Structure

    Public Structure CLM_POLY
        Public j() As Point
    End Structure

    Public Structure ENTER_TEN
        Public ptX As Double
        Public ptY As Double
    End Structure
    Public Structure STR_TEN
        Public ptX As String
        Public ptY As String
    End Structure

    ' ---------- geometry helper ----------
    Public MyCal As New ClassLibraryThings.Calculation2D

    ' ---------- walls ----------
    Public stAxis() As AXIS_WALL
    ''' <summary>
    ''' Counts such as this one and the ...AxisNum fields are independent of the lengths of the
    ''' arrays beside them. Nothing here updates a count when an array changes, or an array when a
    ''' count changes.
    ''' </summary>
    Public LineSum As Integer
    Public EachLine() As EACH_LINE
    Public stWalls() As WALL_LR
    Public stWallSegs() As WALL_SEGS
    Public stAddEdgLines() As WALL_SEGS
    Public stAddTrmLines() As WALL_TRM
    ''' <summary>
    ''' This variable is separate from Form1.MaxWallWidth. Setting it leaves the margin of the
    ''' review window unchanged unless the value is also copied to the form's property.
    ''' </summary>
    Public MaxWallWidth As Double
    Public HoulakuType As Integer
    Public SunpoFlag As Boolean
    Public HashiraFlag As Boolean

    ' ---------- openings / windows ----------
    Public stKaiko() As KAIKO
    Public stTategu() As TATEGU
    Public stMado() As TATEGU
    Public stWholeSum As WHOLE_SUM
    Public XAxisSeg() As Line
    Public YAxisSeg() As Line
    Public WAxisSeg() As Line
    Public NAxisSeg() As Line
    Public KaikoFlag As Boolean
    Public MadoFlag As Boolean
    Public KaikWAdjstFlg As Boolean
    Public KaikModMFlag As Boolean
    Public KaikModEFlag As Boolean
    Public KaikKisekiFlag As Boolean
    Public KaikCntrLnFlag As Boolean
    Public KaikoWidth As Double
    Public KaikFrmEndDst As Double
    Public CntrLng As Double

    ' ---------- axis families / dimensions ----------
    Public XAxis() As Line
    Public YAxis() As Line
    Public WAxis() As Line
    Public VAxis() As Line
    Public XAxisNum As Integer
    Public YAxisNum As Integer
    Public WAxisNum As Integer
    Public VAxisNum As Integer
    Public NAxisNum As Integer
    Public stSunpoX As SUNPO
    Public stSunpoY As SUNPO
    Public stSunpoW As SUNPO
    Public stSunpoV As SUNPO

    ' ---------- columns ----------
    Public XClmnAxis() As Line
    Public YClmnAxis() As Line
    Public WClmnAxis() As Line
    Public VClmnAxis() As Line
    Public stGaisyuLn() As Line
    ''' <summary>
    ''' These are single Line values, not arrays, so they start with all four coordinates at 0
    ''' rather than as Nothing.
    ''' </summary>
    Public SymmtrcLnX As Line
    Public SymmtrcLnY As Line
    Public SymmtrcLnW As Line
    Public ClmAxisXY() As CLM_AXIS
    Public ClmAxisWV() As CLM_AXIS
    Public ClmPolyXY() As CLM_POLY
    Public ClmPolyWV() As CLM_POLY
    Public ClmSizX As Double
    Public ClmSizY As Double
    Public ClmSizW As Double
    Public ClmSizV As Double
    Public ClmSpanX As Integer
    Public ClmSpanY As Integer
    Public ClmnAutoModeX As Integer
    Public ClmnAutoModeY As Integer
    Public SmplFlg As Integer
    Public EcnmcSpnFlg As Boolean
    Public PreClmDataFlg As Boolean
    Public sArrayD6() As String
    Public sFilePathD6 As String

    ' ---------- rooms ----------
    Public stSitsu() As SITSU
    Public stYukou() As SITSU
    Public stSitsuName() As SITSU_NAME
    Public TotalSq As Double

    ' ---------- jwc_temp.txt I/O and output options ----------
    Public sArrayJ() As String
    Public sArrayD() As String
    Public sFilePathJ As String
    Public sFilePathD As String
    Public iLine() As Line
    Public sLayerG As String
    Public sLayerY As String
    Public iTxtType As Integer
    Public BscWght As String
    Public iScale As Double
    Public stEnterMojiH() As ENTER_MOJI
    Public stEnterMojiV() As ENTER_MOJI
    Public iDecimal As Integer
    Public iCngTxtType As Integer
    Public sCngLayerG As String
    Public sCngLayerY As String
    Public sCngLayerGT As String
    Public sCngLayerYT As String
    Public sCngLayerGS As String
    Public sCngLayerYS As String
    Public iTtgLnType As Integer
    Public iSnpLnType As Integer
    Public ReadNum As Integer
    Public AdptFlag As Boolean
    Public SquareFlag As Boolean
    Public YukouFlag As Boolean
    Public SitsuNameFlag As Boolean
    Public SituJWNameFlg As Integer
    Public DleatFlag As Boolean
    Public ScaleChkFlg As Boolean
    Public CndMode_WLine As Integer
    Public CndMode_Kaiko As Integer
    Public CndMode_Mado As Integer
    Public CndMode_Square As Integer
    Public CndMode_Yukou As Integer
    Public CndMode_SitsuName As Integer

End Module

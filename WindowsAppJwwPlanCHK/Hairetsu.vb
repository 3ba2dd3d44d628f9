''' <summary>
''' Holds the program's shared state as public module-level fields: paths to setting and data files
''' in the working directory, string arrays for settings data, drawing settings, and many buffers of
''' geometry and text entries. The structures describe drawing primitives such as points, lines,
''' arcs, text, solids and blocks, plus their layer, colour and scale attributes. The enums fix the
''' integer codes for fitting symbols, annotation classes, grid-symbol position and building
''' structure. Every field lives in a Module, so all code in the project reads and writes one single
''' copy, and nothing here controls which caller fills or clears each buffer. Two functions at the
''' end test whether two segments lie on one straight line, one with tight tolerances and one with
''' loose tolerances.
''' </summary>
Public Module Hairetsu

    ' フォルダパス取得
    Public sFilePathJ As String = System.IO.Directory.GetCurrentDirectory + "\jwc_temp.txt"
    ''' <summary>
    ''' These paths, including the one above, are joined only once, when the module's fields are
    ''' initialised, using the working directory at that moment. If the current directory changes
    ''' later, they still point at the old folder. Each path adds a backslash and a file name to
    ''' that directory.
    ''' </summary>
    Public sFilePathD As String = System.IO.Directory.GetCurrentDirectory + "\DATA.ini"
    Public sFilePathD2 As String = System.IO.Directory.GetCurrentDirectory + "\DATA2.ini"
    Public sFilePathD3 As String = System.IO.Directory.GetCurrentDirectory + "\DATA3.ini"
    Public sFilePathD4 As String = System.IO.Directory.GetCurrentDirectory + "\DATA5.ini"
    Public sFilePathC As String = System.IO.Directory.GetCurrentDirectory + "\建具略号.txt"
    Public sFilePathA As String = System.IO.Directory.GetCurrentDirectory + "\注釈略号.txt"
    Public sFilePathI As String = System.IO.Directory.GetCurrentDirectory + "\Initialize.ini"
    Public sFilePathF As String = System.IO.Directory.GetCurrentDirectory + "\Frequency.ini"
    Public sFilePathL As String = System.IO.Directory.GetCurrentDirectory + "\LicenseKey.ini"
    ''' <summary>
    ''' These arrays, like every array field here without an initialiser, start as Nothing. Reading
    ''' Length or an element before some code assigns or ReDims them throws a
    ''' NullReferenceException.
    ''' </summary>
    Public sArrayJ() As String              ' 工事摘要
    Public sArrayD() As String              ' レイヤ情報
    Public sArrayD2() As String             ' レイヤ情報2（点注釈用）
    Public sArrayD3() As String             ' レイヤ情報3（建具画層用）
    Public sArrayD4() As String             ' レイヤ情報4（階段画層用）
    Public sArrayC() As String              ' 建具タイプ情報
    Public sArrayA() As String              ' 注釈略号
    Public sArrayL() As String              ' 水道画層情報
    Public sArrayF() As String              ' 文字数設定
    Public sArrayI() As String              ' I

    Public sLayerG As String                ' 図枠
    Public sLayerY As String                ' 欄外
    Public sCngLayerG As String             ' 通り芯記号
    Public sCngLayerY As String             ' 建具記号
    Public iLnClr As Integer                ' 色
    Public iCngLnClr As Integer             ' 変更色
    Public iLnTyp As Integer                ' 線種
    Public iCngLnTyp As Integer             ' 変更線種
    Public iTxtType As Integer              ' 文字種
    Public iCngTxtType As Integer           ' 変更文字種
    Public siTxtTypeH As Single               '文字高さ
    Public siTxtTypeW As Single             ' 文字幅
    Public siTxtTypeD As Single             ' 文字間隔

    ''' <summary>
    ''' One shared Calculation2D instance is created when the module initialises, and every use of
    ''' MyCal works on that same object.
    ''' </summary>
    Public MyCal As New ClassLibraryThings.Calculation2D

    '建具記号の種類（数字に注意）
    Public Enum T_CODE
        ''' <summary>
        ''' Members are numbered explicitly and consecutively from 0 to 35 with no gaps. Any stored
        ''' or compared integer depends on each member keeping exactly this number.
        ''' </summary>
        AW = 0
        AD = 1
        AG = 2
        ACW = 3
        AWW = 4
        AWD = 5
        ARW = 6
        ARD = 7
        LD = 8
        SD = 9
        SG = 10
        SCW = 11
        SF = 12
        SSD = 13
        SSW = 14
        SSF = 15
        RW = 16
        SS = 17
        AHD = 18
        SHD = 19
        AP = 20
        SP = 21
        WP = 22
        SLW = 23
        TB = 24
        SB = 25
        WD = 26
        WW = 27
        H = 28
        P = 29
        WF = 30
        BT = 31
        TL = 32
        SW = 33
        SH = 34
        LSD = 35
    End Enum

    '建具記号の区分（数字に注意）
    Public Enum T_ANNOT
        ''' <summary>
        ''' The sequence continues unbroken through the Japanese-named members at 6 to 9. Converting
        ''' an integer back to T_ANNOT relies on these exact values.
        ''' </summary>
        E = 0
        T = 1
        R = 2
        AUTO = 3
        AT = 4
        SAT = 5
        防音 = 6
        防 = 7
        網 = 8
        特 = 9
    End Enum

    '通り芯記号の位置
    Public Enum KIGOU_PSTN
        上 = 0
        下 = 1
    End Enum

    '建物の構造
    Public Enum STRUCTURE_TYPE
        ''' <summary>
        ''' UNKNOWN is 0, which is also the default of any STRUCTURE_TYPE field or variable that is
        ''' never assigned, so an unset structure reads as UNKNOWN.
        ''' </summary>
        UNKNOWN = 0
        RC = 1
        S = 2
        W = 3
    End Enum

    '通り芯記号構造体
    Public Structure KIGOU
        ''' <summary>
        ''' Axis and MidLine are structures, so assigning a KIGOU copies them by value. The string
        ''' members start as Nothing until set.
        ''' </summary>
        Dim Axis As POINT
        Dim CircleR As Single
        Dim MidLine As Line
        Dim Code As String
        Dim Number As String
        Dim Annot As String
        Dim DplNum As Integer
        Dim Height As Single
    End Structure

    '二重化通り芯記号（仮）
    Public stKigou2() As KIGOU

    '二重化通り芯記号（最終）
    Public stKigou3() As KIGOU

    '読込フラグ
    Public ReadFlg As Boolean

    '書込フラグ
    Public WrightFlg As Boolean

    '通り芯記号位置
    Public KigoPstnFlg As Integer

    '縮尺
    Public iScale As Double

    ''' <summary>
    ''' A segment is just two POINT values in no required order. Start and end may run in either
    ''' direction, and a zero-length Line can be represented.
    ''' </summary>
    Public Structure Line
        Dim StPoint As POINT
        Dim EnPoint As POINT
    End Structure
    Public Structure BLOCK
        Dim lg As String                                ' 通り芯記号用データ格納レイヤグループ
        Dim ly As String                                ' 通り芯記号用データ格納レイヤ
        Dim Point As POINT                              ' ポイントデータ
        Dim Scale As Double                             ' 縮尺
        Dim Name As String                              ' ブロック名
    End Structure
    Public Structure CIRCLE
        Dim ptX As Double
        Dim ptY As Double
        Dim Radius As Double
        Dim StArc As Double
        Dim EnArc As Double
        Dim HnpArc As Double
        Dim JikArc As Double
    End Structure

    Public Structure CIRCLE_S
        Dim ptX As Double
        Dim ptY As Double
        Dim Radius As Double
        Dim HnpPcnt As Double
        Dim KeiArc As Double
        Dim StrArc As Double
        Dim ArcAng As Double
        Dim ArcFlg As Integer
    End Structure
    ''' <summary>
    ''' Repeats the first seven fields of CIRCLE_S in the same order, with InnrR in place of ArcFlg.
    ''' The two are distinct types, so one cannot be assigned to the other directly.
    ''' </summary>
    Public Structure DONUT_S
        Dim ptX As Double
        Dim ptY As Double
        Dim Radius As Double
        Dim HnpPcnt As Double
        Dim KeiArc As Double
        Dim StrArc As Double
        Dim ArcAng As Double
        Dim InnrR As Double
    End Structure

    ''' <summary>
    ''' Position and angle are Double, but Hight is Single, so storing a Double height rounds it to
    ''' single precision.
    ''' </summary>
    Public Structure MOJI
        Dim ptX As Double
        Dim ptY As Double
        Dim angX As Double
        Dim angY As Double
        Dim EchMoji As String
        Dim Hight As Single
    End Structure

    Public Structure VECTOR
        Dim vctX As Double
        Dim vctY As Double
    End Structure

    Public Structure POINT
        Dim ptX As Double
        Dim ptY As Double
    End Structure

    ''' <summary>
    ''' Starts at 1, so an Integer left at its default 0 matches neither OPEN nor CLOSE.
    ''' </summary>
    Public Enum EDGETYPE As Integer
        OPEN = 1
        CLOSE = 2
    End Enum

    Public Enum EDGE_PSTN As Integer
        St = 0
        En = 1
    End Enum

    ''' <summary>
    ''' These shared arrays start as Nothing. A ReDim anywhere creates a new array that every other
    ''' reader then sees, and without Preserve the earlier contents are lost.
    ''' </summary>
    Public Stline() As Line
    Public stCircle() As CIRCLE
    Public stMoji() As MOJI
    Public sTextH As Single

    'Input用にデータ構造っぽいことをする
    Public Structure ENTER_DOT
        ''' <summary>
        ''' Each ENTER_ structure pairs one drawing element, held by value, with its layer group,
        ''' layer and scale.
        ''' </summary>
        Dim lg As String        '   レイヤグループ
        Dim ly As String        '   レイヤ
        Dim pn As Integer       '   点珪属性(ポイント)
        Dim Scale As Double     '   縮尺
        Dim Dot As POINT
    End Structure

    Public Structure ENTER_LINE
        Dim lg As String        '   レイヤグループ
        Dim ly As String        '   レイヤ
        Dim lc As Integer       '   色
        Dim lt As Integer       '   線種
        Dim YFlg As Boolean     '   傾き判定フラグ(垂直 true)
        Dim Scale As Double     '   縮尺
        Dim Line As Line
    End Structure

    Public Structure ENTER_POLYLINE
        Dim lg As String        '   レイヤグループ
        Dim ly As String        '   レイヤ
        Dim lc As Integer       '   色
        Dim lt As Integer       '   線種
        Dim YFlg As Boolean
        Dim StFlg As Integer     '終点(１）始点（２）
        Dim EnFlg As Integer     '終点(１）始点（２）
        Dim Scale As Double     '   縮尺
        Dim Line As Line
    End Structure

    Public Structure ENTER_CIRCLE
        Dim lg As String        '   レイヤグループ
        Dim ly As String        '   レイヤ
        Dim lc As Integer       '   色
        Dim lt As Integer       '   線種
        Dim Scale As Double     '   縮尺
        Dim Circle As CIRCLE
    End Structure

    Public Structure ENTER_MOJI
        Dim lg As String        '   レイヤグループ
        Dim ly As String        '   レイヤ
        Dim cn As Integer       '   コード(文字)
        ''' <summary>
        ''' cn_f is an array inside a structure, so copying an ENTER_MOJI copies only the reference.
        ''' Both copies then share the same height, width and spacing values, and the array is
        ''' Nothing until allocated.
        ''' </summary>
        Dim cn_f() As Single    '   コード(文字_寸法関係) TextH(0) TextW(1) CharSp(2)
        Dim Scale As Double     '   縮尺
        Dim Moji As MOJI
    End Structure

    Public EnterMoji() As ENTER_MOJI

    Public Structure ENTER_SOLID
        Dim lg As String                    '   レイヤグループ
        Dim ly As String                    '   レイヤ
        ''' <summary>
        ''' Colour is a String here, while the line, polyline and circle entries hold lc as an
        ''' Integer, so the colour fields of these two groups do not share a type.
        ''' </summary>
        Dim lc As String                    '   色
        Dim Scale As Double                 '   縮尺
        ''' <summary>
        ''' Like cn_f, this array is shared by reference between copies of the structure and starts
        ''' as Nothing.
        ''' </summary>
        Dim PolyLine() As POINT
    End Structure

    Public Structure ENTER_SOLID_C
        Dim lg As String                    '   レイヤグループ
        Dim ly As String                    '   レイヤ
        Dim lc As String                    '   色
        Dim Scale As Double                 '   縮尺
        Dim Crcl_S As CIRCLE_S
    End Structure

    Public Structure ENTER_SOLID_O
        Dim lg As String                    '   レイヤグループ
        Dim ly As String                    '   レイヤ
        Dim lc As String                    '   色
        Dim Scale As Double                 '   縮尺
        Dim DONUT_S As DONUT_S
    End Structure

    Public Structure WALL
        Dim Scale As Double                 '   縮尺
        Dim Line1 As Line
        Dim Line2 As Line
        Dim StEdge As Integer
        Dim EnEdge As Integer
        Dim StEdgeLine As Line
        Dim EnEdgeLine As Line
        Dim Width As Double
        Dim UsdFlg1 As Integer
        Dim UsdFlg2 As Integer
    End Structure


    Public stEnterDot() As ENTER_DOT

    Public stEnterLine() As ENTER_LINE

    Public stEnterLineCnct() As ENTER_POLYLINE

    Public stEnterPolyLine() As ENTER_POLYLINE

    Public stEnterCrcl() As ENTER_CIRCLE

    Public stEnterMojiH() As ENTER_MOJI

    Public stEnterMojiV() As ENTER_MOJI
    Public stEnterMojiS() As ENTER_MOJI
    Public stEnterMojiR() As ENTER_MOJI
    Public stEnterMojiO() As ENTER_MOJI
    Public stEnterMojiP() As ENTER_MOJI
    Public stEnterMojiT() As ENTER_MOJI
    Public stEnterMojiK() As ENTER_MOJI

    Public stEnterMojiZ() As ENTER_MOJI

    Public stEnterMoji2() As ENTER_MOJI
    Public stEnterSolid() As ENTER_SOLID
    Public stEnterSolid_C() As ENTER_SOLID_C
    Public stEnterSolid_E() As ENTER_SOLID_C
    Public stEnterSolid_O() As ENTER_SOLID_O

    Public stEnterSolid_G() As ENTER_SOLID_O
    Public stEnterBlock() As BLOCK
    Public stClsdRange() As POINT

    Public stWall() As WALL

    ''' <summary>
    ''' These room tables are two-dimensional arrays of Line. ReDim Preserve can change only the
    ''' last dimension, so keeping existing data while growing them is limited to the second index.
    ''' </summary>
    Public stRoomAll(,) As Line                                       'すべての室データ
    Public stRoomAll2(,) As Line                                      '間仕切り壁削るマンのためのデータ
    Public stRoomAll3(,) As Line                                      '間仕切り壁削るマンのためのデータ
    Public stRoomKaiko(,) As Line                                     '開口
    Public stRoomKaiko2(,) As Line                                    '開口用ライン

    Public OptRgnNum As Integer                                 ' 選択すべての室数

    ''' <summary>
    ''' The same rule applies to these two-dimensional POINT tables: only their last dimension can
    ''' grow under ReDim Preserve.
    ''' </summary>
    Public stPolylineRng(,) As POINT                                'ポリラインのデータ
    Public stPolylineRngIrk(,) As POINT                                'ポリラインのデータ（色有）
    Public stPolylineRngLft(,) As POINT                                'ポリラインのデータ（色無）

    Public stPreLine() As Line                                      ' 前処理ライン

    Public Enum HATCHTYPE As Integer
        単線 = 1
        二重線 = 2
        三重線 = 3
    End Enum

    ''' <summary>
    ''' HtchType is a plain Integer. Its starting value 0 matches none of the HATCHTYPE members,
    ''' which begin at 1.
    ''' </summary>
    Public HtchType As Integer
    Public LnPtch As Single
    Public GrpPtch As Single
    Public LnAngl As Single
    Public BaseLine As Line                                         '下引水平線
    Public HtchLine1() As Line                                       ' 単線モード
    Public HtchLine2() As Line                                       ' 二重線モード
    Public HtchLine3() As Line                                       ' 三重線モード
    Public HtchLineSep1(,) As POINT                                   '単線モード用頂点データ
    Public HtchLineSep2(,) As POINT                                   '二重線モード用頂点データ
    Public HtchLineSep3(,) As POINT                                   '三重線モード用頂点データ

    Public stPolylineOt() As POINT                                  '外側用の類点データ
    Public stPolylineIn(,) As POINT                                  '内側(つまり段ボール用）の頂点データ

    Public CnctLine1 As Line                                        'コネクト部のライン１
    Public CnctLine2 As Line                                        'コネクト部のライン２

    Public Structure CandiLine
        Dim Inum1 As Integer
        Dim Inum2 As Integer
        Dim Jnum1 As Integer
        Dim Jnum2 As Integer
        ''' <summary>
        ''' These members share their names with the module-level CnctLine1 and CnctLine2 fields,
        ''' but each CandiLine holds its own separate copies.
        ''' </summary>
        Dim CnctLine1 As Line
        Dim CnctLine2 As Line
    End Structure

    Public Structure CandiRange
        ''' <summary>
        ''' Range starts as Nothing in every new CandiRange and is shared by reference when the
        ''' structure is copied.
        ''' </summary>
        Dim Range() As POINT
    End Structure

    Public stCandiLine() As CandiLine                                 '候補線データ
    Public stCandiRange() As CandiRange                                'ポリラインレインジのデータ

    ''' <summary>
    ''' LcLst is the only collection created at initialisation, so callers can add to it at once.
    ''' The arrays, by contrast, must be allocated first.
    ''' </summary>
    Public LcLst As New List(Of Integer)

    Public IrkFlg As Boolean

    Public Structure LineType
        ''' <summary>
        ''' These are four independent arrays, and nothing ties their lengths together. Code that
        ''' reads X1(i), Y1(i), X2(i) and Y2(i) as one segment has to size all four alike.
        ''' </summary>
        Dim X1() As Double
        Dim Y1() As Double
        Dim X2() As Double
        Dim Y2() As Double
    End Structure

    Public stChckLine As LineType                                   'チェック用の格納変数      ADD 2020/03/29

    Public stRoomRouka(,) As Line
    Public stRoomRoukaOfst(,) As Line
    Public stRoomKaidan(,) As Line
    Public stRoomEach(,) As Line
    Public stHokouEach(,) As POINT
    Public stHokou(,) As POINT
    Public stRoomChoice() As Line                                      '室の一意データ

    Public stKaikoRouka(,) As Line
    Public stKaikoKaidan(,) As Line
    Public stKaikoEach(,) As Line
    Public stKaikoChoice() As Line                                                  'オフセットした廊下データ
    Public stKaikoENTEach(,) As Line
    Public stKaikoENTKaidan(,) As Line

    Public ChoiceRoom As String

    Public lnLst() As Line
    Public lnLstSum(,) As Line
    Public SqareSum() As Double

    Public ClrFree As Boolean

    Public stIrekoRange() As IREKO

    Public Structure IREKO
        Dim stRange1(,) As POINT                                      '間仕切り壁（壁芯で閉じている範囲)
        Dim stRange2() As POINT
    End Structure

    Public Const OPTDFTNUM As Integer = 500
    Public NumR As Integer
    Public NumG As Integer
    Public NumB As Integer
    Public ClrStr As String
    Public LineClrFlg As Boolean

    Public stTriAngle() As Triangle
    Public stTriAngleSum() As Triangle

    Public Structure Triangle
        Dim TopPnt As POINT
        Dim BasePntA As POINT
        Dim BasePntB As POINT
    End Structure

    ''' <summary>
    ''' Returns True when segment (X1,Y1)-(X2,Y2) and segment (X3,Y3)-(X4,Y4) lie on the same
    ''' infinite straight line in any direction, using tolerances of 0.0001. It does not check
    ''' whether the segments overlap or come near each other. Example: (0,0)-(2,2) and (3,3)-(5,5)
    ''' give a cross product of 2*2-2*2 = 0, slopes 1 and 1, and intercepts 0 and 0, so the result
    ''' is True.
    ''' </summary>
    Public Function JdgLineHolizon(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
        Dim Flg As Boolean = False
        Dim Kai11 As Double
        Dim Kai22 As Double

        ' And binds tighter than Or, so this reads as "first segment degenerate Or second segment
        ' degenerate". A segment shorter than 0.0001 in both X and Y has no direction and never
        ' matches. VB's And and Or evaluate every operand.
        If Math.Abs(X2 - X1) < 0.0001 And
           Math.Abs(Y2 - Y1) < 0.0001 Or
           Math.Abs(X4 - X3) < 0.0001 And
           Math.Abs(Y4 - Y3) < 0.0001 Then ' ±0.0001は誤差修正
            Flg = False
        Else
            ' Both segments nearly vertical and sharing X within 0.0001 are settled here, before
            ' any slope is formed by dividing by dx. Example: (5,0)-(5,10) and
            ' (5.00005,20)-(5.00005,30) return True.
            If Math.Abs(X2 - X1) < 0.0001 And
               Math.Abs(X4 - X3) < 0.0001 And
               Math.Abs(X3 - X1) < 0.0001 Then
                Flg = True
            Else
                ' This is an exact zero test, not a tolerance. Both products are 0 when, for
                ' instance, both segments are exactly horizontal. Then both slopes are 0, the
                ' intercepts reduce to Y1 and Y3, and the check compares the two heights.
                If (X2 - X1) * (Y4 - Y3) = 0 And
                   (Y2 - Y1) * (X4 - X3) = 0 Then
                    Kai11 = (Y2 - Y1) / (X2 - X1)
                    Kai22 = (Y4 - Y3) / (X4 - X3)
                    ' The intercept is where each line crosses X = 0, computed as Y minus slope
                    ' times X. Two parallel lines with equal intercepts are the same line.
                    Dim I1 As Double = Y1 - Kai11 * X1
                    Dim I2 As Double = Y3 - Kai22 * X3
                    If Math.Abs(I1 - I2) < 0.0001 Then
                        Flg = True
                    End If

                Else
                    ' Otherwise, the 2-D cross product of the two direction vectors tests for
                    ' parallel lines. The threshold is absolute, so it grows with segment length.
                    ' Example: (0,0)-(2,2) against (0,1)-(2,3) gives 0, so they are parallel, but
                    ' the intercepts 0 and 1 differ and the result stays False.
                    If Math.Abs((X2 - X1) * (Y4 - Y3) - (Y2 - Y1) * (X4 - X3)) < 0.0001 Then
                        Kai11 = (Y2 - Y1) / (X2 - X1)
                        Kai22 = (Y4 - Y3) / (X4 - X3)
                        Dim I1 As Double = Y1 - Kai11 * X1
                        Dim I2 As Double = Y3 - Kai22 * X3
                        If Math.Abs(I1 - I2) < 0.0001 Then
                            Flg = True
                        End If
                    End If
                End If
            End If
        End If
        Return Flg
    End Function

    ''' <summary>
    ''' Asks the same question as JdgLineHolizon with looser tolerances. The degenerate test still
    ''' uses 0.0001, but the vertical, horizontal and intercept matches accept 0.1, and the parallel
    ''' test accepts a cross product below 0.01.
    ''' </summary>
    Public Function JdgLineHolizonL(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
        Dim Flg As Boolean = False
        Dim Kai11 As Double
        Dim Kai22 As Double

        If Math.Abs(X2 - X1) < 0.0001 And
           Math.Abs(Y2 - Y1) < 0.0001 Or
           Math.Abs(X4 - X3) < 0.0001 And
           Math.Abs(Y4 - Y3) < 0.0001 Then ' ±0.0001は誤差修正
            Flg = False
        Else
            ' Near-vertical here means both segments change X by less than 0.1 and X3 is within
            ' 0.1 of X1.
            If Math.Abs(X2 - X1) < 0.1 And
               Math.Abs(X4 - X3) < 0.1 And
               Math.Abs(X3 - X1) < 0.1 Then
                Flg = True
            Else

                ' This case is extra compared with the stricter function: both segments rise less
                ' than 0.1 and Y3 is within 0.1 of Y1, and no slope is computed. Example:
                ' (0,0)-(100,0.05) and (200,0.08)-(300,0.08) have rises 0.05 and 0 and a gap of
                ' 0.08, so the result is True. Only the first points' heights are compared.
                If Math.Abs(Y2 - Y1) < 0.1 And
                       Math.Abs(Y4 - Y3) < 0.1 And
                       Math.Abs(Y3 - Y1) < 0.1 Then
                    Flg = True
                Else

                    If (X2 - X1) * (Y4 - Y3) = 0 And
                       (Y2 - Y1) * (X4 - X3) = 0 Then
                        Kai11 = (Y2 - Y1) / (X2 - X1)
                        Kai22 = (Y4 - Y3) / (X4 - X3)
                        Dim I1 As Double = Y1 - Kai11 * X1
                        Dim I2 As Double = Y3 - Kai22 * X3
                        If Math.Abs(I1 - I2) < 0.1 Then
                            Flg = True
                        End If

                    Else
                        ' The parallel threshold is 0.01 on the cross product, while the
                        ' intercepts must still agree within 0.1.
                        If Math.Abs((X2 - X1) * (Y4 - Y3) - (Y2 - Y1) * (X4 - X3)) < 0.01 Then
                            Kai11 = (Y2 - Y1) / (X2 - X1)
                            Kai22 = (Y4 - Y3) / (X4 - X3)
                            Dim I1 As Double = Y1 - Kai11 * X1
                            Dim I2 As Double = Y3 - Kai22 * X3
                            If Math.Abs(I1 - I2) < 0.1 Then
                                Flg = True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return Flg
    End Function


End Module

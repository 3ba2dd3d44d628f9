Partial Public Class LineWork
    '平行線生成菜
    Public Sub ParaLineMake(iLcNum As Integer, bWallMake As Boolean, CrtAng As Single, PntDst As Single, ByRef iRgnNum As Integer)
        ' Builds outlines from the entered lines. In wall mode (KabeYuka) it merges collinear
        ' pieces of the chosen color, pairs parallel lines whose gap lies between MinWallWdth and
        ' MaxClmnWdth into walls, adds end lines, and traces closed outlines from those. Otherwise
        ' it traces outlines straight from stEnterLine. iRgnNum returns the number of closed
        ' outlines, or 0 when the requested color is not in use.
        Dim I, J, K, L As Integer
        Dim dblLineLen(0 To 5) As Double '点間距離格納用
        ' In the merge, branch and wall stages, X1/Y1 and X2/Y2 hold the start and end of the line
        ' being worked on (I), and X3/Y3 and X4/Y4 hold those of the line it is compared with (J).
        ' In the tracing loops the same names change role. X1/Y1 is the outline's first point,
        ' X4/Y4 the current tip, X2/Y2 the end of J being tested, and X3/Y3 the far end of the
        ' line just walked.
        Dim dblX1 As Double, dblX2 As Double, dblX3 As Double, dblX4 As Double, dblY1 As Double, dblY2 As Double, dblY3 As Double, dblY4 As Double '座標点バッファ
        Dim dblX5 As Double, dblY5 As Double, dblX6 As Double, dblY6 As Double
        ' BufX1/BufY1 is the foot of the perpendicular from I's midpoint onto J. BufX2/BufY2 and
        ' BufX3/BufY3 are the feet from I's start and from I's end. The first wall search uses
        ' only the midpoint foot, and the fallback search uses the two end feet.
        Dim dblBufX1 As Double, dblBufY1 As Double, dblBufX2 As Double, dblBufY2 As Double, dblBufX3 As Double, dblBufY3 As Double
        ' Line type, color and scale of line I. The scale is copied onto every merged line
        ' written, and its value after the last pass becomes MainScale.
        Dim iBufLt As Integer, iBufLc As Integer, dblBufScl As Double '種別、色、尺度バッファ
        ' Type and color of the candidate partner J. They are read only in the first merge pass.
        Dim iBufLt2 As Integer, iBufLc2 As Integer '種別、色バッファ
        ' Type and scale of the two lines in a wall candidate pair. A pair is formed only when
        ' both types are 1 and both scales are exactly equal.
        Dim iLtBuf As Integer, iLtBuf2 As Integer, dblWallScl As Double, dblWallScl2 As Double
        ' Copies of line I's end flags: 1 for a free end, 2 for an end that touches another merged
        ' line. They decide whether an end of a wall gets a newly built end line or looks for an
        ' existing one.
        Dim intStFlg As Integer, intEnFlg As Integer
        ' LineMain is the line list the outline tracer walks. It is built from stPreLine in wall
        ' mode or from stEnterLine otherwise, with duplicates and near-zero lines left out.
        ' LineCnct holds the edges of one outline, from point J to point J+1, while that outline
        ' is loaded into MyCal.
        Dim LineMain() As Hairetsu.Line, LineCnct() As Hairetsu.Line '短い線を繋げた線データ
        Dim AngBuf As Single
        ' The color actually filtered on: the caller's iLcNum, or the current line color when
        ' iLcNum is 0. Every merged line is stamped with this value as its lc.
        Dim intLcNum As Integer
        ' intYflg has two roles. In the merge passes it holds the branch flag just read from a
        ' line. In the tracing loops it holds the index of the line just walked, which the next
        ' step must not take. intYflgI keeps line I's own flag while intYflg is overwritten with
        ' each partner's.
        Dim intYflg As Integer, intYflgI As Integer
        ' Counts of neighbouring lines found at the start and at the end of one line during branch
        ' marking.
        Dim intYfrg1 As Integer, intYfrg2 As Integer
        ' UBd1 is the upper bound of whichever line array is being scanned and is reset before
        ' each stage. UBd2 is the last point index of one outline row, and UBdIn that of another
        ' row tested against it. UBdRng is the last row index of the outline tables.
        Dim UBd1 As Integer, UBd2 As Integer, UBdRng As Integer, UBdIn As Integer
        Dim dblMidX As Double, dblMidY As Double
        ' UBdIdx is a write cursor reused at every stage: merged lines, stWall entries, LineMain,
        ' points of the current outline row, inner rows found, and points kept in pt. UBdIdx2 is
        ' the cursor for stPreLine and later for stPolylineIn. UBdIdx3 holds the point index of
        ' the longest closed row.
        Dim UBdIdx As Integer, UBdIdx2 As Integer, UBdIdx3 As Integer
        ' RgnIdx is the number of closed outlines so far, which is also the row the tracer writes
        ' next, and it becomes iRgnNum. IrkIdx is the next free slot in stIrekoRange.
        Dim RgnIdx As Integer, IrkIdx As Integer
        ' Shared counter. It is the merge pass number (0 means stEnterLine is read), the number of
        ' steps in one trace, and the number of SolidMake attempts for one outer outline.
        Dim intRoopCnt As Integer
        ' Set to 1 when the current line found a merge partner or when the current trace step
        ' reached a new line, and 0 otherwise.
        Dim intCnctFlg As Integer
        Dim dblLen As Double, dblLen1 As Double, dblLen2 As Double
        Dim intLineNumBuf As Integer
        ' dblMinLen is the smallest cross gap in the merge step and the nearest accepted width in
        ' the wall search. There, 1000000 means no partner yet. dblChkBuf tracks the largest of
        ' the six distances.
        Dim dblMinLen As Double, dblChkBuf As Double
        Dim intLongIdx As Integer
        ' Tolerance factor for end lines. It is set from the sign of CrtAng, once per call in wall
        ' mode.
        Dim AngCrcn As Single
        ' Set to 1 whenever a merge pass changes the line set, which makes the While loop run one
        ' more pass.
        Dim intRptFlg As Integer
        ' Set to 1 when a line's two ends lie within 0.01 of each other in both axes, so the line
        ' is left out of LineMain.
        Dim intZeroFlg As Integer
        Dim intOutFlg As Integer
        ' Mode passed to SolidMake: 0 on the first attempt and 1 on each retry.
        Dim intSolidMode As Integer
        ' Result of SansyaMain. Together with bIrkOk it ends the retry loop once it is 1.
        Dim intSansyaRet As Integer
        ' Set by SolidMake. stIrekoRange(IrkIdx).stRange2 is read only when this is True.
        Dim bIrkOk As Boolean
        ' pt receives the stRange2 ring of a SolidMake result with repeated points removed and is
        ' handed to SansyaMain. stPtWkCnct holds one outline's points in traced order before they
        ' are copied, reversed when needed, into stPolylineRngIrk.
        Dim pt() As Hairetsu.POINT
        Dim stPtWkCnct() As Hairetsu.POINT
        ' Row indices of the inner outlines found for the current outer outline, in ascending
        ' order.
        Dim IrkFl() As Integer
        ' ListBuf is reused with a different meaning at each stage. It holds lines absorbed in the
        ' current merge pass, lines already used as a wall partner, duplicates to skip when
        ' building LineMain, and lines already walked by the tracer. It is empty at the start of
        ' each stage and is only tested with Contains, so repeated entries change nothing.
        Dim ListBuf As New List(Of Integer)
        ' Rows that took part in a nesting, as the outer or the inner outline. They are kept out
        ' of stPolylineRngLft.
        Dim IrekoBuf As New List(Of Integer)

        ' iLcNum 0 means the current line color Hairetsu.iCngLnClr. -1 asks for any color when
        ' that value is not in LcLst.
        If iLcNum = 0 Then
            intLcNum = Hairetsu.iCngLnClr
        Else
            intLcNum = iLcNum
        End If

        ' When the color is absent, -1 switches to color-free mode instead of returning. This
        ' method only ever sets ClrFree and never clears it.
        If Hairetsu.LcLst.Contains(intLcNum) = False AndAlso Hairetsu.ClrFree = False Then
            If iLcNum = -1 Then
                Hairetsu.ClrFree = True
            Else
                ' Nothing to trace: report zero outlines and leave every shared array as it was.
                iRgnNum = 0
                Exit Sub
            End If

        End If
        '接続フラグを設定
        UBd1 = UBound(Hairetsu.stEnterLine)
        ' One output slot per input line is enough: each pass writes at most one line per source
        ' line, so the count can only shrink.
        ReDim Hairetsu.stEnterLineCnct(UBd1)
        ' Mark branch lines. A line gets YFlg when more than one other line meets the same end of
        ' it within PntDst, not counting lines for which JdgLineIncruding2 is True. Such lines are
        ' never merged below, so pieces meeting at a junction stay apart.
        For I = 0 To UBd1
            dblX1 = Hairetsu.stEnterLine(I).Line.StPoint.ptX
            dblY1 = Hairetsu.stEnterLine(I).Line.StPoint.ptY
            dblX2 = Hairetsu.stEnterLine(I).Line.EnPoint.ptX
            dblY2 = Hairetsu.stEnterLine(I).Line.EnPoint.ptY
            intYfrg1 = 0
            intYfrg2 = 0
            For J = 0 To UBd1
                If I = J Then GoTo FinJ1
                dblX3 = Hairetsu.stEnterLine(J).Line.StPoint.ptX
                dblY3 = Hairetsu.stEnterLine(J).Line.StPoint.ptY
                dblX4 = Hairetsu.stEnterLine(J).Line.EnPoint.ptX
                dblY4 = Hairetsu.stEnterLine(J).Line.EnPoint.ptY
                ' A neighbour counts when either end of line J lies within PntDst of this end in
                ' both X and Y, which is a square test rather than a circle.
                If (System.Math.Abs(dblX3 - dblX1) < PntDst And System.Math.Abs(dblY3 - dblY1) < PntDst) Or (System.Math.Abs(dblX4 - dblX1) < PntDst And System.Math.Abs(dblY4 - dblY1) < PntDst) Then
                    If Hairetsu.MyCal.JdgLineIncruding2(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4) = False Then
                        intYfrg1 += 1
                    End If
                End If
                If (System.Math.Abs(dblX3 - dblX2) < PntDst And System.Math.Abs(dblY3 - dblY2) < PntDst) Or (System.Math.Abs(dblX4 - dblX2) < PntDst And System.Math.Abs(dblY4 - dblY2) < PntDst) Then
                    If Hairetsu.MyCal.JdgLineIncruding2(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4) = False Then
                        intYfrg2 += 1
                    End If
                End If
FinJ1:
            Next J
            ' Example: two other lines ending at this line's start give intYfrg1 = 2, so YFlg is
            ' True. A single neighbour at each end leaves it False.
            If intYfrg1 > 1 Or intYfrg2 > 1 Then
                Hairetsu.stEnterLine(I).YFlg = True
            Else
                Hairetsu.stEnterLine(I).YFlg = False
            End If
        Next I

        ' Merge passes repeat until a pass makes no join. Each line joins at most one partner per
        ' pass (Exit For), so a run of several pieces needs several passes. Pass 0 reads
        ' stEnterLine, and later passes read and compact stEnterLineCnct.
        intRoopCnt = 0 '線データ連結処理
        intRptFlg = 1
        While intRptFlg = 1
            UBdIdx = 0
            intRptFlg = 0
            ' Pass 0 reads the entered lines and writes into the freshly sized stEnterLineCnct.
            ' Each later pass reads and rewrites stEnterLineCnct in place, using the bound left by
            ' the previous trim.
            If intRoopCnt = 0 Then
                UBd1 = UBound(Hairetsu.stEnterLine)
            Else
                UBd1 = UBound(Hairetsu.stEnterLineCnct)
            End If
            ' In-place compaction works because UBdIdx never exceeds I: the slot being written has
            ' already been read, and partners are always taken from J > I, which has not been
            ' overwritten yet.
            For I = 0 To UBd1
                ' Lines absorbed as a partner earlier in this pass are skipped. ListBuf is cleared
                ' after each pass.
                If ListBuf.Contains(I) = True Then GoTo FinK
                intYflg = 0
                If intRoopCnt = 0 Then '1ループ目
                    dblX1 = Hairetsu.stEnterLine(I).Line.StPoint.ptX
                    dblY1 = Hairetsu.stEnterLine(I).Line.StPoint.ptY
                    dblX2 = Hairetsu.stEnterLine(I).Line.EnPoint.ptX
                    dblY2 = Hairetsu.stEnterLine(I).Line.EnPoint.ptY
                    ' iBufLt and iBufLc are filled only here. In later passes they keep the values
                    ' of the last line read in pass 0, and the filter below no longer depends on
                    ' them.
                    iBufLt = Hairetsu.stEnterLine(I).lt
                    iBufLc = Hairetsu.stEnterLine(I).lc
                    ' YFlg is Boolean. Stored in an Integer it becomes -1 for True, so only 0
                    ' means "not a branch line".
                    intYflg = Hairetsu.stEnterLine(I).YFlg
                    ' The merged line takes I's scale, and the partner's scale is not read. A
                    ' merged line therefore carries the scale of the piece with the lower index.
                    dblBufScl = Hairetsu.stEnterLine(I).Scale
                Else '2ループ目
                    dblX1 = Hairetsu.stEnterLineCnct(I).Line.StPoint.ptX
                    dblY1 = Hairetsu.stEnterLineCnct(I).Line.StPoint.ptY
                    dblX2 = Hairetsu.stEnterLineCnct(I).Line.EnPoint.ptX
                    dblY2 = Hairetsu.stEnterLineCnct(I).Line.EnPoint.ptY
                    ' Every write to stEnterLineCnct sets YFlg to False. From the second pass on,
                    ' no line is held back as a branch line.
                    intYflg = Hairetsu.stEnterLineCnct(I).YFlg
                    dblBufScl = Hairetsu.stEnterLineCnct(I).Scale
                End If
                '線Iの分岐フラグ（intYflgは下で相手の線のフラグに使う）
                intYflgI = intYflg

                ' And binds tighter than Or, so this reads (solid type 1 and chosen color) or
                ' ClrFree or a later pass. Later passes accept every line because pass 0 has
                ' already filtered them and stamped lt = 1 and lc = intLcNum.
                If iBufLt = 1 And iBufLc = intLcNum Or Hairetsu.ClrFree = True Or intRoopCnt > 0 Then

                    ' Reset for each line I. The J loop below stops at the first partner and sets
                    ' it to 1.
                    intCnctFlg = 0
                    For J = 0 To UBd1 '他の線データを検索
                        If intYflgI = 0 And I < J Then
                            If intRoopCnt = 0 Then
                                dblX3 = Hairetsu.stEnterLine(J).Line.StPoint.ptX
                                dblY3 = Hairetsu.stEnterLine(J).Line.StPoint.ptY
                                dblX4 = Hairetsu.stEnterLine(J).Line.EnPoint.ptX
                                dblY4 = Hairetsu.stEnterLine(J).Line.EnPoint.ptY
                                iBufLt2 = Hairetsu.stEnterLine(J).lt
                                iBufLc2 = Hairetsu.stEnterLine(J).lc
                                intYflg = Hairetsu.stEnterLine(J).YFlg
                            Else
                                dblX3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptX
                                dblY3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptY
                                dblX4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptX
                                dblY4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptY
                                intYflg = Hairetsu.stEnterLineCnct(J).YFlg
                            End If

                            ' Exact duplicates (same two ends within 0.01, in either direction)
                            ' are not merged with each other.
                            If (System.Math.Abs(dblX3 - dblX1) < 0.01 And System.Math.Abs(dblY3 - dblY1) < 0.01 And (System.Math.Abs(dblX4 - dblX2) < 0.01 And System.Math.Abs(dblY4 - dblY2) < 0.01)) Or (System.Math.Abs(dblX4 - dblX1) < 0.01 And System.Math.Abs(dblY4 - dblY1) < 0.01 And (System.Math.Abs(dblX3 - dblX2) < 0.01 And System.Math.Abs(dblY3 - dblY2) < 0.01)) Then GoTo FinJ
                            ' In pass 0 the partner must also be solid type 1 of the chosen color
                            ' unless ClrFree is set. In later passes every line qualifies.
                            If iBufLt2 = 1 And iBufLc2 = intLcNum Or Hairetsu.ClrFree = True Or intRoopCnt > 0 Then
                                ' The partner's own flag is checked as well as I's, so a flagged
                                ' line is neither the merging line nor the absorbed one in pass 0.
                                If intYflg = 0 Then
                                    ' Overlapping or touching collinear pair: the merged line
                                    ' spans the two endpoints farthest apart. Example: (0,0)-(5,0)
                                    ' and (4,0)-(10,0) give distances 5, 4, 10, 1, 5, 6 for pairs
                                    ' 0 to 5. The largest is pair 2, so the result is
                                    ' (0,0)-(10,0).
                                    If Hairetsu.MyCal.JdgLineIncruding(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4) = True Then
                                        dblLineLen(0) = Math.Sqrt((dblX1 - dblX2) ^ 2 + (dblY1 - dblY2) ^ 2)
                                        dblLineLen(1) = Math.Sqrt((dblX1 - dblX3) ^ 2 + (dblY1 - dblY3) ^ 2)
                                        dblLineLen(2) = Math.Sqrt((dblX1 - dblX4) ^ 2 + (dblY1 - dblY4) ^ 2)
                                        dblLineLen(3) = Math.Sqrt((dblX2 - dblX3) ^ 2 + (dblY2 - dblY3) ^ 2)
                                        dblLineLen(4) = Math.Sqrt((dblX2 - dblX4) ^ 2 + (dblY2 - dblY4) ^ 2)
                                        dblLineLen(5) = Math.Sqrt((dblX3 - dblX4) ^ 2 + (dblY3 - dblY4) ^ 2)

                                        dblChkBuf = 0
                                        ' Strict > keeps the lowest index on ties.
                                        For K = 0 To 5
                                            If dblLineLen(K) > dblChkBuf Then
                                                dblChkBuf = dblLineLen(K)
                                                intLongIdx = K
                                            End If
                                        Next K
                                        If intLongIdx = 0 Then
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX1
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY1
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX2
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY2
                                            Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                            Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                            Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                            Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                            UBdIdx += 1
                                            intCnctFlg = 1
                                            ListBuf.Add(J)
                                            Exit For
                                        ElseIf intLongIdx = 1 Then
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX1
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY1
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX3
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY3
                                            Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                            Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                            Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                            Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                            UBdIdx += 1
                                            intCnctFlg = 1
                                            ListBuf.Add(J)
                                            Exit For
                                        ElseIf intLongIdx = 2 Then
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX1
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY1
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX4
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY4
                                            Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                            Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                            Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                            Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                            UBdIdx += 1
                                            intCnctFlg = 1
                                            ListBuf.Add(J)
                                            Exit For
                                        ElseIf intLongIdx = 3 Then
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX2
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY2
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX3
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY3
                                            Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                            Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                            Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                            Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                            UBdIdx += 1
                                            intCnctFlg = 1
                                            ListBuf.Add(J)
                                            Exit For
                                        ElseIf intLongIdx = 4 Then
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX2
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY2
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX4
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY4
                                            Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                            Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                            Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                            Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                            UBdIdx += 1
                                            intCnctFlg = 1
                                            ListBuf.Add(J)
                                            Exit For
                                        ElseIf intLongIdx = 5 Then
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX3
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY3
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX4
                                            Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY4
                                            Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                            Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                            Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                            Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                            UBdIdx += 1
                                            intCnctFlg = 1
                                            ListBuf.Add(J)
                                            Exit For
                                        End If
                                    End If
                                    ' Separate pieces on one line are joined only across a gap
                                    ' shorter than MinWallWdth. A gap at least MinWallWdth wide
                                    ' stays open.
                                    If intCnctFlg = 0 And Hairetsu.JdgLineHolizon(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4) = True Then
                                        dblLineLen(0) = Math.Sqrt((dblX1 - dblX2) ^ 2 + (dblY1 - dblY2) ^ 2)
                                        dblLineLen(1) = Math.Sqrt((dblX1 - dblX3) ^ 2 + (dblY1 - dblY3) ^ 2)
                                        dblLineLen(2) = Math.Sqrt((dblX1 - dblX4) ^ 2 + (dblY1 - dblY4) ^ 2)
                                        dblLineLen(3) = Math.Sqrt((dblX2 - dblX3) ^ 2 + (dblY2 - dblY3) ^ 2)
                                        dblLineLen(4) = Math.Sqrt((dblX2 - dblX4) ^ 2 + (dblY2 - dblY4) ^ 2)
                                        dblLineLen(5) = Math.Sqrt((dblX3 - dblX4) ^ 2 + (dblY3 - dblY4) ^ 2)

                                        dblChkBuf = 0
                                        For K = 0 To 5
                                            If dblLineLen(K) > dblChkBuf Then
                                                dblChkBuf = dblLineLen(K)
                                                intLongIdx = K
                                            End If
                                        Next K
                                        ' Indices 1 to 4 are the four cross distances, while 0 and
                                        ' 5 are the pieces' own lengths. Example: (0,0)-(5,0) and
                                        ' (5.05,0)-(9,0) have a smallest gap of 0.05, so they
                                        ' become (0,0)-(9,0) when MinWallWdth exceeds 0.05.
                                        dblMinLen = 1000000
                                        For K = 1 To 4
                                            If dblLineLen(K) < dblMinLen Then
                                                dblMinLen = dblLineLen(K)
                                            End If
                                        Next K
                                        ' Example with MinWallWdth 50 and pieces (0,0)-(100,0) and
                                        ' (130,0)-(200,0). The six distances are 100, 130, 200,
                                        ' 30, 100 and 70, so the gap is 30, below 50. The largest
                                        ' is 200 at index 2, so the result is (0,0)-(200,0).
                                        ' Pieces 60 apart would stay separate.
                                        If dblMinLen < MinWallWdth Then
                                            If intLongIdx = 0 Then
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX1
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY1
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX2
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY2
                                                Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                                Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                                Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                                Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                                UBdIdx += 1
                                                intCnctFlg = 1
                                                ListBuf.Add(J)
                                                Exit For
                                            ElseIf intLongIdx = 1 Then
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX1
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY1
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX3
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY3
                                                Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                                Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                                Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                                Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                                UBdIdx += 1
                                                intCnctFlg = 1
                                                ListBuf.Add(J)
                                                Exit For
                                            ElseIf intLongIdx = 2 Then
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX1
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY1
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX4
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY4
                                                Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                                Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                                Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                                Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                                UBdIdx += 1
                                                intCnctFlg = 1
                                                ListBuf.Add(J)
                                                Exit For
                                            ElseIf intLongIdx = 3 Then
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX2
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY2
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX3
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY3
                                                Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                                Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                                Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                                Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                                UBdIdx += 1
                                                intCnctFlg = 1
                                                ListBuf.Add(J)
                                                Exit For
                                            ElseIf intLongIdx = 4 Then
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX2
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY2
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX4
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY4
                                                Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                                Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                                Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                                Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                                UBdIdx += 1
                                                intCnctFlg = 1
                                                ListBuf.Add(J)
                                                Exit For
                                            ElseIf intLongIdx = 5 Then
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX3
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY3
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX4
                                                Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY4
                                                Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                                                Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                                                Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                                                Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                                                UBdIdx += 1
                                                intCnctFlg = 1
                                                ListBuf.Add(J)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
FinJ:
                    Next J
                    ' No partner found: the line is copied unchanged so that it survives the pass.
                    If intCnctFlg = 0 Then
                        Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptX = dblX1
                        Hairetsu.stEnterLineCnct(UBdIdx).Line.StPoint.ptY = dblY1
                        Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptX = dblX2
                        Hairetsu.stEnterLineCnct(UBdIdx).Line.EnPoint.ptY = dblY2
                        Hairetsu.stEnterLineCnct(UBdIdx).lt = 1
                        Hairetsu.stEnterLineCnct(UBdIdx).lc = intLcNum
                        Hairetsu.stEnterLineCnct(UBdIdx).Scale = dblBufScl
                        Hairetsu.stEnterLineCnct(UBdIdx).YFlg = False
                        ' UBdIdx grows by one per surviving or merged line, so after the pass it
                        ' is the new line count.
                        UBdIdx += 1
                    ElseIf intCnctFlg = 1 Then
                        ' A merge changed the line set, so another pass runs to catch runs of
                        ' three or more pieces.
                        intRptFlg = 1
                    End If
                Else
                    ' Pass 0 drops lines of another type or color without copying them. This also
                    ' forces one more pass.
                    intRptFlg = 1
                End If
FinK:
            Next I
            ' Trim to the lines written. With none written the array becomes empty, and the next
            ' pass ends the loop at once.
            ReDim Preserve Hairetsu.stEnterLineCnct(UBdIdx - 1)
            ' Absorbed indices belong to this pass's numbering. The next pass renumbers the lines,
            ' so the list must start empty.
            ListBuf.Clear()
            intRoopCnt += 1
        End While
        ' MainScale takes the scale of the last line read in the final pass.
        MainScale = dblBufScl
        '端点判定処理
        UBd1 = UBound(Hairetsu.stEnterLineCnct)
        ' End flags: 1 is a free end, and 2 means another merged line has an end within 0.1 of it,
        ' independent of PntDst. Free ends get an end line built from the partner wall line, while
        ' joined ends look for an end line already drawn.
        For I = 0 To UBd1
            dblX1 = Hairetsu.stEnterLineCnct(I).Line.StPoint.ptX
            dblY1 = Hairetsu.stEnterLineCnct(I).Line.StPoint.ptY
            dblX2 = Hairetsu.stEnterLineCnct(I).Line.EnPoint.ptX
            dblY2 = Hairetsu.stEnterLineCnct(I).Line.EnPoint.ptY
            ' Both ends start as free. Any other merged line with an end near one of them raises
            ' that end's flag to 2.
            Hairetsu.stEnterLineCnct(I).StFlg = 1
            Hairetsu.stEnterLineCnct(I).EnFlg = 1
            For J = 0 To UBd1
                If I <> J Then '自分以外の場合
                    dblX3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptX
                    dblY3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptY
                    dblX4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptX
                    dblY4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptY
                    ' The test is a 0.1 box in each axis against either end of J. A line that
                    ' passes I's end with its middle does not count; only touching ends do.
                    If (System.Math.Abs(dblX1 - dblX3) < 0.1 And System.Math.Abs(dblY1 - dblY3) < 0.1) Or (System.Math.Abs(dblX1 - dblX4) < 0.1 And System.Math.Abs(dblY1 - dblY4) < 0.1) Then
                        Hairetsu.stEnterLineCnct(I).StFlg = 2
                    End If

                    If (System.Math.Abs(dblX2 - dblX3) < 0.1 And System.Math.Abs(dblY2 - dblY3) < 0.1) Or (System.Math.Abs(dblX2 - dblX4) < 0.1 And System.Math.Abs(dblY2 - dblY4) < 0.1) Then
                        Hairetsu.stEnterLineCnct(I).EnFlg = 2
                    End If

                    ' Once both ends are known to be joined, no further line can change them, so
                    ' the scan stops early.
                    If Hairetsu.stEnterLineCnct(I).StFlg = 2 And Hairetsu.stEnterLineCnct(I).EnFlg = 2 Then
                        Exit For
                    End If
                End If
            Next J
        Next I
        ' Room for 101 nested-outline results, trimmed to IrkIdx entries at the end.
        ReDim Hairetsu.stIrekoRange(100)
        If KabeYuka = True Then '壁厚判定モード
            ' Slot counts for walls and their lines are trimmed after the loop. Each wall writes
            ' its two sides and at most two end lines, and line 0 has no earlier partner, so at
            ' most UBd1 walls write at most 4 × UBd1 lines. Two lines (UBd1 = 1) give 4 slots and
            ' three lines 8, since a middle line can be the partner of both outer ones. Otherwise
            ' the upper bound is UBd1 squared but at least 4 × UBd1 - 1, e.g. UBd1 = 5 gives
            ' slots 0 to 25.
            If UBd1 = -1 Then
                ' No merged lines: both arrays are made empty, so nothing from a previous call is
                ' left in them.
                ReDim Hairetsu.stWall(-1)
                ReDim Hairetsu.stPreLine(-1)
            ElseIf UBd1 = 1 Then
                ReDim Hairetsu.stWall(3)
                ReDim Hairetsu.stPreLine(3)
            ElseIf UBd1 = 2 Then
                ReDim Hairetsu.stWall(5)
                ReDim Hairetsu.stPreLine(7)
            Else
                ' A single merged line (UBd1 = 0) lands here with one slot in each array. It has
                ' no partner, so nothing is written, and both arrays are trimmed to empty.
                ReDim Hairetsu.stWall(UBd1 * UBd1)
                ReDim Hairetsu.stPreLine(Math.Max(UBd1 * UBd1, UBd1 * 4 - 1))
            End If
            ' AngCrcn is the tolerance factor for end lines: the nearer end of the partner must
            ' lie within width × AngCrcn of the wall width. For width 100, factor 0.5 accepts 50
            ' to 150 exclusive, and factor 2 accepts anything under 300.
            If CrtAng > 0 Then
                AngCrcn = 2
            Else
                AngCrcn = 0.5
            End If

            UBdIdx = 0
            UBdIdx2 = 0
            For I = 0 To UBd1
                ' ListBuf holds lines already used as a partner. It only stops them from starting
                ' a wall of their own; the partner searches below do not consult it.
                If ListBuf.Contains(I) = True Then GoTo FinI
                dblX1 = Hairetsu.stEnterLineCnct(I).Line.StPoint.ptX
                dblY1 = Hairetsu.stEnterLineCnct(I).Line.StPoint.ptY
                dblX2 = Hairetsu.stEnterLineCnct(I).Line.EnPoint.ptX
                dblY2 = Hairetsu.stEnterLineCnct(I).Line.EnPoint.ptY
                intStFlg = Hairetsu.stEnterLineCnct(I).StFlg
                intEnFlg = Hairetsu.stEnterLineCnct(I).EnFlg
                dblWallScl = Hairetsu.stEnterLineCnct(I).Scale
                iLtBuf = Hairetsu.stEnterLineCnct(I).lt
                ' 1000000 marks that no partner has been accepted yet. intLineNumBuf keeps the
                ' index of the nearest accepted J.
                dblMinLen = 1000000
                intLineNumBuf = -1
                '自分以外の全てのラインを検索
                For J = 0 To UBd1
                    If I <> J Then
                        dblWallScl2 = Hairetsu.stEnterLineCnct(J).Scale
                        iLtBuf2 = Hairetsu.stEnterLineCnct(J).lt

                        dblX3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptX
                        dblY3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptY
                        dblX4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptX
                        dblY4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptY
                        ' Fold the angle between the lines into 0 to 90 degrees, so 350 and 170
                        ' both become 10.
                        AngBuf = Hairetsu.MyCal.RadToDeg(Math.Abs(Hairetsu.MyCal.SegAngle(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4))) '2線の角度を求める
                        If AngBuf > 180 Then
                            AngBuf = 360 - AngBuf
                        End If
                        If AngBuf > 90 Then
                            AngBuf = 180 - AngBuf
                        End If

                        ' Scales are compared exactly, so lines drawn at different scales never
                        ' form a wall.
                        If dblWallScl = dblWallScl2 Then
                            ' Every merged line was written with lt = 1, so the type test passes
                            ' for every merged pair and the exact scale match above is what
                            ' separates lines.
                            If iLtBuf = 1 And iLtBuf2 = 1 Then
                                ' CrtAng is also the angle tolerance in degrees. With CrtAng at 0
                                ' or below only JdgParallelL can accept a pair, since the folded
                                ' angle is not below 0.
                                If Hairetsu.MyCal.JdgParallelL(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4) = True Or AngBuf < CrtAng Then

                                    ' Distance is measured from I's start point to segment J, so
                                    ' for lines that are only nearly parallel the width depends on
                                    ' which end is the start.
                                    dblLen = Hairetsu.MyCal.LineSegDst(dblX1, dblY1, dblX3, dblY3, dblX4, dblY4)
                                    ' Widths are accepted from MinWallWdth to MaxClmnWdth, each
                                    ' bound widened by 0.0001 so values off only by rounding are
                                    ' kept. For example, MinWallWdth 100 and MaxClmnWdth 600
                                    ' accept widths from 99.9999 to 600.0001.
                                    If dblLen >= MinWallWdth - 0.0001 Then
                                        If dblLen <= MaxClmnWdth + 0.0001 Then
                                            dblMidX = (dblX1 + dblX2) / 2
                                            dblMidY = (dblY1 + dblY2) / 2
                                            ' First search: the foot of the perpendicular from I's
                                            ' midpoint must fall on J, so J must lie opposite the
                                            ' middle of I.
                                            dblBufX1 = Hairetsu.MyCal.NormalPntToSegLineC(dblMidX, dblMidY, dblX3, dblY3, dblX4, dblY4).ptX
                                            dblBufY1 = Hairetsu.MyCal.NormalPntToSegLineC(dblMidX, dblMidY, dblX3, dblY3, dblX4, dblY4).ptY
                                            If Hairetsu.MyCal.JdgLineSegPointL(dblBufX1, dblBufY1, dblX3, dblY3, dblX4, dblY4) = True Then
                                                ' A zero distance is never taken. Among the rest,
                                                ' the nearest J wins.
                                                If dblLen <> 0 And dblLen < dblMinLen Then
                                                    dblMinLen = dblLen
                                                    intLineNumBuf = J
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next J
                ' Fallback when no J lies opposite I's midpoint, for example when J faces only one
                ' end part of I. J is accepted when the foot from I's start or from I's end falls
                ' on it. The scale, type, angle and width tests are the same as in the first
                ' search.
                If dblMinLen = 1000000 Then
                    intLineNumBuf = -1
                    '自分以外の全てのラインを検索
                    For J = 0 To UBd1
                        If I <> J Then
                            dblWallScl2 = Hairetsu.stEnterLineCnct(J).Scale
                            iLtBuf2 = Hairetsu.stEnterLineCnct(J).lt

                            dblX3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptX
                            dblY3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptY
                            dblX4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptX
                            dblY4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptY
                            AngBuf = Hairetsu.MyCal.RadToDeg(Math.Abs(Hairetsu.MyCal.SegAngle(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4))) '2線の角度を求める
                            If AngBuf > 180 Then
                                AngBuf = 360 - AngBuf
                            End If
                            If AngBuf > 90 Then
                                AngBuf = 180 - AngBuf
                            End If

                            If dblWallScl = dblWallScl2 Then
                                If iLtBuf = 1 And iLtBuf2 = 1 Then
                                    If Hairetsu.MyCal.JdgParallelL(dblX1, dblY1, dblX2, dblY2, dblX3, dblY3, dblX4, dblY4) = True Or AngBuf < CrtAng Then

                                        dblLen = Hairetsu.MyCal.LineSegDst(dblX1, dblY1, dblX3, dblY3, dblX4, dblY4)
                                        If dblLen >= MinWallWdth - 0.0001 Then
                                            If dblLen <= MaxClmnWdth + 0.0001 Then
                                                dblMidX = (dblX1 + dblX2) / 2
                                                dblMidY = (dblY1 + dblY2) / 2
                                                dblBufX2 = Hairetsu.MyCal.NormalPntToSegLineC(dblX1, dblY1, dblX3, dblY3, dblX4, dblY4).ptX
                                                dblBufY2 = Hairetsu.MyCal.NormalPntToSegLineC(dblX1, dblY1, dblX3, dblY3, dblX4, dblY4).ptY
                                                dblBufX3 = Hairetsu.MyCal.NormalPntToSegLineC(dblX2, dblY2, dblX3, dblY3, dblX4, dblY4).ptX
                                                dblBufY3 = Hairetsu.MyCal.NormalPntToSegLineC(dblX2, dblY2, dblX3, dblY3, dblX4, dblY4).ptY
                                                If Hairetsu.MyCal.JdgLineSegPointL(dblBufX2, dblBufY2, dblX3, dblY3, dblX4, dblY4) = True Or Hairetsu.MyCal.JdgLineSegPointL(dblBufX3, dblBufY3, dblX3, dblY3, dblX4, dblY4) = True Then
                                                    If dblLen <> 0 And dblLen < dblMinLen Then
                                                        dblMinLen = dblLen
                                                        intLineNumBuf = J
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next J
                End If
                ' A partner was found by one of the two searches. intLineNumBuf is valid only in
                ' this case.
                If dblMinLen < 1000000 Then
                    J = intLineNumBuf
                    ListBuf.Add(J)
                    dblX3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptX
                    dblY3 = Hairetsu.stEnterLineCnct(J).Line.StPoint.ptY
                    dblX4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptX
                    dblY4 = Hairetsu.stEnterLineCnct(J).Line.EnPoint.ptY
                    ' The search loops left X3 to Y4 and dblLen holding the last J scanned. J's
                    ' ends and the width are therefore read again for the chosen partner.
                    dblLen = Hairetsu.MyCal.LineSegDst(dblX1, dblY1, dblX3, dblY3, dblX4, dblY4)
                    ' stWall is filled only when bWallMake is set. stPreLine always gets both
                    ' sides so that outlines can still be traced.
                    If bWallMake = True Then
                        ' stWall(UBdIdx) is filled in place. Its StEdge and EnEdge fields are set
                        ' below only on some paths and otherwise keep the defaults of the freshly
                        ' sized array.
                        Hairetsu.stWall(UBdIdx).Scale = dblWallScl
                        Hairetsu.stWall(UBdIdx).Width = dblLen
                        Hairetsu.stWall(UBdIdx).Line1.StPoint.ptX = dblX1
                        Hairetsu.stWall(UBdIdx).Line1.StPoint.ptY = dblY1
                        Hairetsu.stWall(UBdIdx).Line1.EnPoint.ptX = dblX2
                        Hairetsu.stWall(UBdIdx).Line1.EnPoint.ptY = dblY2
                        Hairetsu.stWall(UBdIdx).Line2.StPoint.ptX = dblX3
                        Hairetsu.stWall(UBdIdx).Line2.StPoint.ptY = dblY3
                        Hairetsu.stWall(UBdIdx).Line2.EnPoint.ptX = dblX4
                        Hairetsu.stWall(UBdIdx).Line2.EnPoint.ptY = dblY4
                    End If
                    Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX1
                    Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY1
                    Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX2
                    Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY2
                    UBdIdx2 += 1
                    Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX3
                    Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY3
                    Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX4
                    Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY4
                    UBdIdx2 += 1
                    ' Free start end of a wall no wider than MaxWallWdth (+0.01): close it with a
                    ' line from I's start to the nearer end of J. Pairs wider than MaxWallWdth but
                    ' within MaxClmnWdth keep their sides and get no end lines here.
                    If intStFlg = 1 And dblLen <= MaxWallWdth + 0.01 Then
                        ' Distances from I's start to both ends of J show which end of J faces I's
                        ' start. The end line runs there only when that distance is close to the
                        ' wall width, so that end of J lies across from I's start.
                        dblLen1 = Math.Sqrt((dblX1 - dblX3) ^ 2 + (dblY1 - dblY3) ^ 2)
                        dblLen2 = Math.Sqrt((dblX1 - dblX4) ^ 2 + (dblY1 - dblY4) ^ 2)
                        ' Example: width 100, J's start 110 and J's end 900 from I's start,
                        ' AngCrcn 0.5. Then |110 - 100| = 10 < 50, so the end line runs to J's
                        ' start and StEdge = 2.
                        If dblLen1 < dblLen2 And System.Math.Abs(dblLen1 - dblLen) < dblLen * AngCrcn Then
                            If bWallMake = True Then
                                Hairetsu.stWall(UBdIdx).StEdge = 2
                                Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptX = dblX1
                                Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptY = dblY1
                                Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptX = dblX3
                                Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptY = dblY3
                            End If
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX1
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY1
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX3
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY3
                            ListBuf.Add(J)
                            UBdIdx2 += 1
                        ElseIf dblLen1 > dblLen2 And System.Math.Abs(dblLen2 - dblLen) < dblLen * AngCrcn Then
                            If bWallMake = True Then
                                Hairetsu.stWall(UBdIdx).StEdge = 2
                                Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptX = dblX1
                                Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptY = dblY1
                                Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptX = dblX4
                                Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptY = dblY4
                                ' Line2 is reversed here so that it starts at the corner next to
                                ' I's start and runs the same way as Line1.
                                Hairetsu.stWall(UBdIdx).Line2.StPoint.ptX = dblX4
                                Hairetsu.stWall(UBdIdx).Line2.StPoint.ptY = dblY4
                                Hairetsu.stWall(UBdIdx).Line2.EnPoint.ptX = dblX3
                                Hairetsu.stWall(UBdIdx).Line2.EnPoint.ptY = dblY3
                            End If
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX1
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY1
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX4
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY4
                            ListBuf.Add(J)
                            UBdIdx2 += 1
                        Else
                            ' A free start that could not be closed gets StEdge = 1.
                            If bWallMake = True Then
                                Hairetsu.stWall(UBdIdx).StEdge = 1
                            End If
                        End If
                    ElseIf intStFlg = 2 And dblLen <= MaxWallWdth + 0.01 Then
                        dblLen1 = Math.Sqrt((dblX1 - dblX3) ^ 2 + (dblY1 - dblY3) ^ 2)
                        dblLen2 = Math.Sqrt((dblX1 - dblX4) ^ 2 + (dblY1 - dblY4) ^ 2)
                        ' The first K that matches ends the search. When none matches, no end line
                        ' is added for this end.
                        For K = 0 To UBd1
                            dblX5 = Hairetsu.stEnterLineCnct(K).Line.StPoint.ptX
                            dblY5 = Hairetsu.stEnterLineCnct(K).Line.StPoint.ptY
                            dblX6 = Hairetsu.stEnterLineCnct(K).Line.EnPoint.ptX
                            dblY6 = Hairetsu.stEnterLineCnct(K).Line.EnPoint.ptY
                            If I <> K And J <> K Then
                                ' The nearer end of J is chosen by distance from I's start, and a
                                ' tie goes to J's end. K must join I's start and that end, in
                                ' either direction, within PntDst in both axes.
                                If dblLen1 < dblLen2 Then
                                    If System.Math.Abs(dblX1 - dblX5) < PntDst And System.Math.Abs(dblY1 - dblY5) < PntDst And System.Math.Abs(dblX3 - dblX6) < PntDst And System.Math.Abs(dblY3 - dblY6) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    ElseIf System.Math.Abs(dblX1 - dblX6) < PntDst And System.Math.Abs(dblY1 - dblY6) < PntDst And System.Math.Abs(dblX3 - dblX5) < PntDst And System.Math.Abs(dblY3 - dblY5) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    End If
                                Else
                                    If System.Math.Abs(dblX1 - dblX5) < PntDst And System.Math.Abs(dblY1 - dblY5) < PntDst And System.Math.Abs(dblX4 - dblX6) < PntDst And System.Math.Abs(dblY4 - dblY6) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    ElseIf System.Math.Abs(dblX1 - dblX6) < PntDst And System.Math.Abs(dblY1 - dblY6) < PntDst And System.Math.Abs(dblX4 - dblX5) < PntDst And System.Math.Abs(dblY4 - dblY5) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).StEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    End If
                                End If
                            End If
                        Next K
                    End If
                    ' The end side has its own If, so a wall can get end lines at both ends, at
                    ' one, or at none.
                    If intEnFlg = 1 And dblLen <= MaxWallWdth + 0.01 Then
                        dblLen1 = Math.Sqrt((dblX2 - dblX3) ^ 2 + (dblY2 - dblY3) ^ 2)
                        dblLen2 = Math.Sqrt((dblX2 - dblX4) ^ 2 + (dblY2 - dblY4) ^ 2)
                        ' Same rule as on the start side, measured from I's end. Equal distances
                        ' again go to the Else branch.
                        If dblLen1 < dblLen2 And System.Math.Abs(dblLen1 - dblLen) < dblLen * AngCrcn Then
                            If bWallMake = True Then
                                Hairetsu.stWall(UBdIdx).EnEdge = 2
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptX = dblX2
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptY = dblY2
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptX = dblX3
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptY = dblY3
                                ' J's start is nearer to I's end, so J runs opposite to I. Line2
                                ' is stored reversed, matching the start-side rule.
                                Hairetsu.stWall(UBdIdx).Line2.StPoint.ptX = dblX4
                                Hairetsu.stWall(UBdIdx).Line2.StPoint.ptY = dblY4
                                Hairetsu.stWall(UBdIdx).Line2.EnPoint.ptX = dblX3
                                Hairetsu.stWall(UBdIdx).Line2.EnPoint.ptY = dblY3
                            End If
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX2
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY2
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX3
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY3
                            ListBuf.Add(J)
                            UBdIdx2 += 1
                        ElseIf dblLen1 > dblLen2 And System.Math.Abs(dblLen2 - dblLen) < dblLen * AngCrcn Then
                            If bWallMake = True Then
                                Hairetsu.stWall(UBdIdx).EnEdge = 2
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptX = dblX2
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptY = dblY2
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptX = dblX4
                                Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptY = dblY4
                            End If
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX2
                            Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY2
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX4
                            Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY4
                            ListBuf.Add(J)
                            UBdIdx2 += 1
                        Else
                            ' A free end that could not be closed gets EnEdge = 1.
                            If bWallMake = True Then
                                Hairetsu.stWall(UBdIdx).EnEdge = 1
                            End If
                        End If
                    ElseIf intEnFlg = 2 And dblLen <= MaxWallWdth + 0.01 Then
                        dblLen1 = Math.Sqrt((dblX2 - dblX3) ^ 2 + (dblY2 - dblY3) ^ 2)
                        dblLen2 = Math.Sqrt((dblX2 - dblX4) ^ 2 + (dblY2 - dblY4) ^ 2)
                        For K = 0 To UBd1
                            dblX5 = Hairetsu.stEnterLineCnct(K).Line.StPoint.ptX
                            dblY5 = Hairetsu.stEnterLineCnct(K).Line.StPoint.ptY
                            dblX6 = Hairetsu.stEnterLineCnct(K).Line.EnPoint.ptX
                            dblY6 = Hairetsu.stEnterLineCnct(K).Line.EnPoint.ptY
                            If I <> K And J <> K Then
                                If dblLen1 < dblLen2 Then
                                    If System.Math.Abs(dblX2 - dblX5) < PntDst And System.Math.Abs(dblY2 - dblY5) < PntDst And System.Math.Abs(dblX3 - dblX6) < PntDst And System.Math.Abs(dblY3 - dblY6) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    ElseIf System.Math.Abs(dblX2 - dblX6) < PntDst And System.Math.Abs(dblY2 - dblY6) < PntDst And System.Math.Abs(dblX3 - dblX5) < PntDst And System.Math.Abs(dblY3 - dblY5) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    End If
                                Else
                                    If System.Math.Abs(dblX2 - dblX5) < PntDst And System.Math.Abs(dblY2 - dblY5) < PntDst And System.Math.Abs(dblX4 - dblX6) < PntDst And System.Math.Abs(dblY4 - dblY6) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    ElseIf System.Math.Abs(dblX2 - dblX6) < PntDst And System.Math.Abs(dblY2 - dblY6) < PntDst And System.Math.Abs(dblX4 - dblX5) < PntDst And System.Math.Abs(dblY4 - dblY5) < PntDst Then
                                        If bWallMake = True Then
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptX = dblX5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.StPoint.ptY = dblY5
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptX = dblX6
                                            Hairetsu.stWall(UBdIdx).EnEdgeLine.EnPoint.ptY = dblY6
                                        End If
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptX = dblX5
                                        Hairetsu.stPreLine(UBdIdx2).StPoint.ptY = dblY5
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptX = dblX6
                                        Hairetsu.stPreLine(UBdIdx2).EnPoint.ptY = dblY6
                                        ListBuf.Add(J)
                                        UBdIdx2 += 1
                                        Exit For
                                    End If
                                End If
                            End If
                        Next K
                    End If
                    ' Advance only after both ends are handled, since both write into the same
                    ' stWall slot.
                    UBdIdx += 1
                End If
FinI:
            Next I

            ' With no walls found, both arrays become empty (upper bound -1).
            ReDim Preserve Hairetsu.stWall(UBdIdx - 1)
            ' stPreLine is trimmed by its own cursor, which counts wall sides and end lines
            ' together.
            ReDim Preserve Hairetsu.stPreLine(UBdIdx2 - 1)

            ' Tracing runs only when stPreLine received at least one line.
            If UBdIdx2 > 0 Then
                UBd1 = UBound(Hairetsu.stPreLine)
                ' LineMain gets one slot per stPreLine entry and is trimmed after duplicates and
                ' near-zero lines are dropped.
                ReDim LineMain(UBd1)
                ListBuf.Clear()

                UBdIdx = 0
                ' Build LineMain from stPreLine. Keep the first of any lines that share both ends
                ' (in either direction, within 0.01), and drop lines shorter than 0.01 in both
                ' axes.
                For I = 0 To UBd1 '平行線端点を繋げる
                    ' Lines already marked as a duplicate of an earlier kept line are skipped.
                    If ListBuf.Contains(I) = True Then GoTo FinI2
                    dblX1 = Hairetsu.stPreLine(I).StPoint.ptX
                    dblY1 = Hairetsu.stPreLine(I).StPoint.ptY
                    dblX2 = Hairetsu.stPreLine(I).EnPoint.ptX
                    dblY2 = Hairetsu.stPreLine(I).EnPoint.ptY
                    intZeroFlg = 0
                    If System.Math.Abs(dblX2 - dblX1) < 0.01 And System.Math.Abs(dblY2 - dblY1) < 0.01 Then intZeroFlg = 1

                    For J = 0 To UBd1
                        dblX3 = Hairetsu.stPreLine(J).StPoint.ptX
                        dblY3 = Hairetsu.stPreLine(J).StPoint.ptY
                        dblX4 = Hairetsu.stPreLine(J).EnPoint.ptX
                        dblY4 = Hairetsu.stPreLine(J).EnPoint.ptY

                        If I <> J Then
                            If System.Math.Abs(dblX1 - dblX3) < 0.01 And System.Math.Abs(dblY1 - dblY3) < 0.01 And System.Math.Abs(dblX2 - dblX4) < 0.01 And System.Math.Abs(dblY2 - dblY4) < 0.01 Then
                                ListBuf.Add(J)
                            ElseIf System.Math.Abs(dblX1 - dblX4) < 0.01 And System.Math.Abs(dblY1 - dblY4) < 0.01 And System.Math.Abs(dblX2 - dblX3) < 0.01 And System.Math.Abs(dblY2 - dblY3) < 0.01 Then
                                ListBuf.Add(J)
                            End If
                        End If
                    Next J

                    If intZeroFlg = 0 Then
                        LineMain(UBdIdx).StPoint.ptX = dblX1
                        LineMain(UBdIdx).StPoint.ptY = dblY1
                        LineMain(UBdIdx).EnPoint.ptX = dblX2
                        LineMain(UBdIdx).EnPoint.ptY = dblY2
                        UBdIdx += 1
                    End If
FinI2:
                Next I
                ' When nothing is kept, UBdIdx is 0 and LineMain becomes empty.
                ReDim Preserve LineMain(UBdIdx - 1)

                UBd1 = UBound(LineMain)
                ' Outline table of 501 rows with 2 × UBd1 + 1 points per row, e.g. 10 lines give
                ' 19 points. Unused points stay (0,0), which later loops read as the end of a row.
                If UBd1 = -1 Then
                    ' With LineMain empty the table has no columns, so no outline can be stored
                    ' and the trace loop runs zero times.
                    ReDim Hairetsu.stPolylineRng(Hairetsu.OPTDFTNUM, -1)
                Else
                    ReDim Hairetsu.stPolylineRng(Hairetsu.OPTDFTNUM, UBd1 * 2)
                End If
                ' intYflg starts at 0 only as a placeholder. The first step of every trace sets it
                ' to the start line.
                RgnIdx = 0
                ListBuf.Clear()
                UBdIdx3 = 0
                intYflg = 0
                ' Region cap: tracing stops with a warning once 500 outlines are recorded.
                Hairetsu.OptRgnNum = Hairetsu.OPTDFTNUM

                '領域処理
                For I = 0 To UBd1
                    ' Per start line: intRoopCnt counts steps, intCnctFlg says whether the last
                    ' step connected, and UBdIdx is the number of points stored so far in the
                    ' current row.
                    intRoopCnt = 0
                    intCnctFlg = 0
                    UBdIdx = 0
                    ' Unused lines jump to FinA, where UBdIdx = 0 sends them into LoopC1 to start
                    ' a trace. Lines already part of an outline are skipped.
                    If ListBuf.Contains(I) = False Then GoTo FinA
                    Continue For
LoopC1:
                    ' Step guard of UBd1 + 1 steps per start line. A line that meets nothing keeps
                    ' UBdIdx = 0, so the FinA test stays true, and only this counter ends its
                    ' retries.
                    If intRoopCnt = UBd1 + 1 Then Continue For
                    ' First step: the outline starts at I's start point and the tip is I's end.
                    ' intYflg holds the line just walked so that it is not taken straight back.
                    If UBdIdx = 0 Then
                        dblX1 = LineMain(I).StPoint.ptX
                        dblY1 = LineMain(I).StPoint.ptY
                        dblX4 = LineMain(I).EnPoint.ptX
                        dblY4 = LineMain(I).EnPoint.ptY
                        intYflg = I
                    ElseIf intCnctFlg = 1 Then
                        '4頂点領域作成後の追加点の確認
                        If UBdIdx <> 0 And System.Math.Abs(dblX1 - dblX3) < PntDst And System.Math.Abs(dblY1 - dblY3) < PntDst Then '開始点と一致
                            ' Closed: the closing point, which lies within PntDst of the first, is
                            ' stored as the last point, so each row repeats its first point at its
                            ' end. The rest of the row is zeroed as the end marker, and UBdIdx3
                            ' tracks the longest row.
                            Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptX = dblX3
                            Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptY = dblY3
                            For K = UBdIdx + 1 To UBd1 * 2
                                Hairetsu.stPolylineRng(RgnIdx, K).ptX = 0
                                Hairetsu.stPolylineRng(RgnIdx, K).ptY = 0
                            Next K
                            RgnIdx += 1
                            If UBdIdx > UBdIdx3 Then
                                UBdIdx3 = UBdIdx
                            End If
                            If I <> UBd1 Then
                                ListBuf.Add(J + 1)
                            End If
                            Continue For
                        Else
                            ' Not closed yet: the far end of the line just added becomes the new
                            ' tip.
                            dblX4 = dblX3
                            dblY4 = dblY3
                        End If
                    End If

                    ' More than 500 outlines: warn and stop tracing. Outlines already stored are
                    ' kept.
                    If RgnIdx > Hairetsu.OptRgnNum - 1 Then
                        MessageBox.Show("対象領域が規定値の" & Hairetsu.OptRgnNum & "を超えています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit For
                    End If

                    ' Cleared before the search. It becomes 1 again only if some line touches the
                    ' tip.
                    intCnctFlg = 0
                    ' At a junction the lowest-numbered line touching the tip wins. Only the line
                    ' just walked is excluded, so a line already in another outline can be walked
                    ' again.
                    For J = 0 To UBd1
                        If J <> intYflg Then
                            dblX2 = LineMain(J).StPoint.ptX
                            dblY2 = LineMain(J).StPoint.ptY
                            ' J's start touches the tip: store that joint and move the tip to J's
                            ' end. The Else branch does the same with J reversed.
                            If System.Math.Abs(dblX4 - dblX2) < PntDst And System.Math.Abs(dblY4 - dblY2) < PntDst Then
                                ' The first connection of a row also writes the row's starting
                                ' point and lists the start line as walked. Later connections add
                                ' only the joint.
                                If UBdIdx = 0 Then
                                    Hairetsu.stPolylineRng(RgnIdx, 0).ptX = dblX1
                                    Hairetsu.stPolylineRng(RgnIdx, 0).ptY = dblY1
                                    UBdIdx += 1
                                    ListBuf.Add(I)
                                End If
                                Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptX = dblX2
                                Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptY = dblY2
                                ListBuf.Add(J)
                                dblX3 = LineMain(J).EnPoint.ptX
                                dblY3 = LineMain(J).EnPoint.ptY
                                UBdIdx += 1
                                intCnctFlg = 1
                                intYflg = J
                                Exit For
                            Else
                                ' (0,0) in dblX3/dblY3 marks "no line found" once the loop ends.
                                dblX3 = 0
                                dblY3 = 0
                                dblX2 = LineMain(J).EnPoint.ptX
                                dblY2 = LineMain(J).EnPoint.ptY
                                If System.Math.Abs(dblX4 - dblX2) < PntDst And System.Math.Abs(dblY4 - dblY2) < PntDst Then
                                    If UBdIdx = 0 Then
                                        Hairetsu.stPolylineRng(RgnIdx, 0).ptX = dblX1
                                        Hairetsu.stPolylineRng(RgnIdx, 0).ptY = dblY1
                                        UBdIdx += 1
                                        ListBuf.Add(I)
                                    End If
                                    Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptX = dblX2
                                    Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptY = dblY2
                                    ListBuf.Add(J)
                                    dblX3 = LineMain(J).StPoint.ptX
                                    dblY3 = LineMain(J).StPoint.ptY
                                    UBdIdx += 1
                                    intCnctFlg = 1
                                    intYflg = J
                                    Exit For
                                Else
                                    dblX3 = 0
                                    dblY3 = 0
                                End If
                            End If
                        End If
                    Next J
                    ' Dead end: clear the points written for this row. RgnIdx is not advanced, so
                    ' the next trace reuses the row.
                    If dblX3 = 0 And dblY3 = 0 And UBdIdx = 0 Then
                        Hairetsu.stPolylineRng(RgnIdx, 0).ptX = 0
                        Hairetsu.stPolylineRng(RgnIdx, 0).ptY = 0
                    ElseIf dblX3 = 0 And dblY3 = 0 And UBdIdx > 0 Then
                        For J = 0 To UBdIdx - 1
                            Hairetsu.stPolylineRng(RgnIdx, J).ptX = 0
                            Hairetsu.stPolylineRng(RgnIdx, J).ptY = 0
                        Next J
                    End If

                    ' Every step that does not close the row adds one toward the step guard,
                    ' whether it connected or not.
                    intRoopCnt += 1
FinA:
                    ' And binds tighter than Or: keep walking while the last step connected and
                    ' the region cap is not reached, or while nothing has been written for this
                    ' row yet.
                    If RgnIdx < Hairetsu.OptRgnNum And intCnctFlg = 1 Or UBdIdx = 0 Then
                        GoTo LoopC1
                    End If
                Next I
            Else
                '壁が無い時は前の呼び出しの領域を残さない
                ReDim Hairetsu.stPolylineRng(Hairetsu.OPTDFTNUM, -1)
            End If
        Else
            ' Without wall mode, the raw stEnterLine is traced with no color filter or merging,
            ' and the snap distance is set to 1. PntDst is ByVal, so the caller's value is
            ' untouched.
            PntDst = 1

            ' The merge and end-flag stages above still ran and refilled stEnterLineCnct, but this
            ' branch reads stEnterLine directly and ignores that result.
            UBd1 = UBound(Hairetsu.stEnterLine)
            ReDim LineMain(UBd1)
            ListBuf.Clear()

            UBdIdx = 0
            ' Same duplicate and zero-length removal as in wall mode.
            For I = 0 To UBd1 '線端点を繋げる
                If ListBuf.Contains(I) = True Then GoTo FinI3
                dblX1 = Hairetsu.stEnterLine(I).Line.StPoint.ptX
                dblY1 = Hairetsu.stEnterLine(I).Line.StPoint.ptY
                dblX2 = Hairetsu.stEnterLine(I).Line.EnPoint.ptX
                dblY2 = Hairetsu.stEnterLine(I).Line.EnPoint.ptY
                intZeroFlg = 0
                If System.Math.Abs(dblX2 - dblX1) < 0.01 And System.Math.Abs(dblY2 - dblY1) < 0.01 Then intZeroFlg = 1

                For J = 0 To UBd1
                    dblX3 = Hairetsu.stEnterLine(J).Line.StPoint.ptX
                    dblY3 = Hairetsu.stEnterLine(J).Line.StPoint.ptY
                    dblX4 = Hairetsu.stEnterLine(J).Line.EnPoint.ptX
                    dblY4 = Hairetsu.stEnterLine(J).Line.EnPoint.ptY

                    If I <> J Then
                        If System.Math.Abs(dblX1 - dblX3) < 0.01 And System.Math.Abs(dblY1 - dblY3) < 0.01 And System.Math.Abs(dblX2 - dblX4) < 0.01 And System.Math.Abs(dblY2 - dblY4) < 0.01 Then
                            ListBuf.Add(J)
                        ElseIf System.Math.Abs(dblX1 - dblX4) < 0.01 And System.Math.Abs(dblY1 - dblY4) < 0.01 And System.Math.Abs(dblX2 - dblX3) < 0.01 And System.Math.Abs(dblY2 - dblY3) < 0.01 Then
                            ListBuf.Add(J)
                        End If
                    End If
                Next J

                If intZeroFlg = 0 Then
                    LineMain(UBdIdx).StPoint.ptX = dblX1
                    LineMain(UBdIdx).StPoint.ptY = dblY1
                    LineMain(UBdIdx).EnPoint.ptX = dblX2
                    LineMain(UBdIdx).EnPoint.ptY = dblY2
                    UBdIdx += 1
                End If
FinI3:
            Next I
            ' When no line is kept, LineMain becomes empty and the table below gets no columns.
            ReDim Preserve LineMain(UBdIdx - 1)

            ' From here the tracing matches wall mode step for step, over the raw lines and with
            ' PntDst 1 as the snap distance. stWall and stPreLine are not touched in this branch.
            UBd1 = UBound(LineMain)
            If UBd1 = -1 Then
                ReDim Hairetsu.stPolylineRng(Hairetsu.OPTDFTNUM, -1)
            Else
                ReDim Hairetsu.stPolylineRng(Hairetsu.OPTDFTNUM, UBd1 * 2)
            End If
            RgnIdx = 0
            ListBuf.Clear()
            UBdIdx3 = 0
            intYflg = 0
            ' The cap is set again here, as in wall mode. OptRgnNum limits RgnIdx both inside the
            ' step loop and in the FinA2 test.
            Hairetsu.OptRgnNum = Hairetsu.OPTDFTNUM

            '領域処理
            For I = 0 To UBd1
                intRoopCnt = 0
                intCnctFlg = 0
                UBdIdx = 0
                If ListBuf.Contains(I) = False Then GoTo FinA2
                Continue For
LoopC2:
                ' A trace that enters a cycle that does not pass through its first point, such as
                ' a loop hung on a tail line, never closes. This counter ends it after UBd1 + 1
                ' steps without advancing RgnIdx.
                If intRoopCnt = UBd1 + 1 Then Continue For
                If UBdIdx = 0 Then
                    dblX1 = LineMain(I).StPoint.ptX
                    dblY1 = LineMain(I).StPoint.ptY
                    dblX4 = LineMain(I).EnPoint.ptX
                    dblY4 = LineMain(I).EnPoint.ptY
                    intYflg = I
                ElseIf intCnctFlg = 1 Then
                    '4頂点領域作成後の追加点の確認
                    If UBdIdx <> 0 And System.Math.Abs(dblX1 - dblX3) < PntDst And System.Math.Abs(dblY1 - dblY3) < PntDst Then '開始点と一致
                        Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptX = dblX3
                        Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptY = dblY3
                        For K = UBdIdx + 1 To UBd1 * 2
                            Hairetsu.stPolylineRng(RgnIdx, K).ptX = 0
                            Hairetsu.stPolylineRng(RgnIdx, K).ptY = 0
                        Next K
                        RgnIdx += 1
                        If UBdIdx > UBdIdx3 Then
                            UBdIdx3 = UBdIdx
                        End If
                        If I <> UBd1 Then
                            ListBuf.Add(J + 1)
                        End If
                        Continue For
                    Else
                        dblX4 = dblX3
                        dblY4 = dblY3
                    End If
                End If

                If RgnIdx > Hairetsu.OptRgnNum - 1 Then
                    MessageBox.Show("対象領域が規定値の" & Hairetsu.OptRgnNum & "を超えています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit For
                End If

                intCnctFlg = 0
                ' As in wall mode, the lowest-numbered line touching the tip, other than the one
                ' just walked, is taken, and its start is tried before its end.
                For J = 0 To UBd1
                    If J <> intYflg Then
                        dblX2 = LineMain(J).StPoint.ptX
                        dblY2 = LineMain(J).StPoint.ptY
                        If System.Math.Abs(dblX4 - dblX2) < PntDst And System.Math.Abs(dblY4 - dblY2) < PntDst Then
                            If UBdIdx = 0 Then
                                Hairetsu.stPolylineRng(RgnIdx, 0).ptX = dblX1
                                Hairetsu.stPolylineRng(RgnIdx, 0).ptY = dblY1
                                UBdIdx += 1
                                ListBuf.Add(I)
                            End If
                            Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptX = dblX2
                            Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptY = dblY2
                            ListBuf.Add(J)
                            dblX3 = LineMain(J).EnPoint.ptX
                            dblY3 = LineMain(J).EnPoint.ptY
                            UBdIdx += 1
                            intCnctFlg = 1
                            intYflg = J
                            Exit For
                        Else
                            dblX3 = 0
                            dblY3 = 0
                            dblX2 = LineMain(J).EnPoint.ptX
                            dblY2 = LineMain(J).EnPoint.ptY
                            If System.Math.Abs(dblX4 - dblX2) < PntDst And System.Math.Abs(dblY4 - dblY2) < PntDst Then
                                If UBdIdx = 0 Then
                                    Hairetsu.stPolylineRng(RgnIdx, 0).ptX = dblX1
                                    Hairetsu.stPolylineRng(RgnIdx, 0).ptY = dblY1
                                    UBdIdx += 1
                                    ListBuf.Add(I)
                                End If
                                Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptX = dblX2
                                Hairetsu.stPolylineRng(RgnIdx, UBdIdx).ptY = dblY2
                                ListBuf.Add(J)
                                dblX3 = LineMain(J).StPoint.ptX
                                dblY3 = LineMain(J).StPoint.ptY
                                UBdIdx += 1
                                intCnctFlg = 1
                                intYflg = J
                                Exit For
                            Else
                                dblX3 = 0
                                dblY3 = 0
                            End If
                        End If
                    End If
                Next J
                If dblX3 = 0 And dblY3 = 0 And UBdIdx = 0 Then
                    Hairetsu.stPolylineRng(RgnIdx, 0).ptX = 0
                    Hairetsu.stPolylineRng(RgnIdx, 0).ptY = 0
                ElseIf dblX3 = 0 And dblY3 = 0 And UBdIdx > 0 Then
                    For J = 0 To UBdIdx - 1
                        Hairetsu.stPolylineRng(RgnIdx, J).ptX = 0
                        Hairetsu.stPolylineRng(RgnIdx, J).ptY = 0
                    Next J
                End If

                intRoopCnt += 1
FinA2:
                If RgnIdx < Hairetsu.OptRgnNum And intCnctFlg = 1 Or UBdIdx = 0 Then
                    GoTo LoopC2
                End If
            Next I

        End If

        ' iRgnNum counts closed outlines only; dead-end rows are not counted.
        iRgnNum = RgnIdx
        ' The orientation and nesting steps run in both modes, over every row of the outline
        ' table, including rows the tracer never filled.
        If Not Hairetsu.stPolylineRng Is Nothing Then
            ' Irk holds each outline in one orientation, and Lft holds the outlines that take part
            ' in no nesting. Both match the shape of stPolylineRng.
            UBdRng = Hairetsu.stPolylineRng.GetLength(0) - 1
            ' Irk and Lft are made new on each call with the same rows and columns as
            ' stPolylineRng, so rows that are not filled below stay at their defaults.
            ReDim Hairetsu.stPolylineRngIrk(UBdRng, Hairetsu.stPolylineRng.GetLength(1) - 1)
            ReDim Hairetsu.stPolylineRngLft(UBdRng, Hairetsu.stPolylineRng.GetLength(1) - 1)

            IrekoBuf.Clear()

            For I = 0 To UBdRng
                ' UBd2 is the number of stored points minus one. A row whose first point is (0,0)
                ' counts as empty.
                UBd2 = -1
                ' A row's point count ends at the first (0,0). UBd2 > 1 requires at least three
                ' points; shorter rows stay all zero in Irk.
                For J = 0 To Hairetsu.stPolylineRng.GetLength(1) - 1
                    If Hairetsu.stPolylineRng(I, J).ptX = 0 And Hairetsu.stPolylineRng(I, J).ptY = 0 Then
                        Exit For
                    End If
                    UBd2 += 1
                Next J
                If UBd2 > 1 Then
                    ReDim LineCnct(UBd2)
                    ReDim stPtWkCnct(UBd2)
                    ' Edges run from point J to point J+1, and the last edge runs back to point 0.
                    ' Each row already ends with its closing point, so that last edge is near zero
                    ' length.
                    For J = 0 To UBd2
                        stPtWkCnct(J).ptX = Hairetsu.stPolylineRng(I, J).ptX
                        stPtWkCnct(J).ptY = Hairetsu.stPolylineRng(I, J).ptY
                        ' Point 0 opens edge 0 and closes the last edge. Each later point closes
                        ' the edge before it and opens its own.
                        If J = 0 Then
                            dblX1 = Hairetsu.stPolylineRng(I, J).ptX
                            dblY1 = Hairetsu.stPolylineRng(I, J).ptY
                            LineCnct(0).StPoint.ptX = dblX1
                            LineCnct(0).StPoint.ptY = dblY1
                            LineCnct(UBd2).EnPoint.ptX = dblX1
                            LineCnct(UBd2).EnPoint.ptY = dblY1
                        Else
                            dblX1 = Hairetsu.stPolylineRng(I, J).ptX
                            dblY1 = Hairetsu.stPolylineRng(I, J).ptY
                            LineCnct(J - 1).EnPoint.ptX = dblX1
                            LineCnct(J - 1).EnPoint.ptY = dblY1
                            LineCnct(J).StPoint.ptX = dblX1
                            LineCnct(J).StPoint.ptY = dblY1
                        End If

                    Next J
                    ' ChckLine and JdgPntInPoly3 take no outline argument, so LineBoundary and the
                    ' Bound arrays must load the outline into MyCal before each use.
                    Hairetsu.MyCal.LineBoundary(UBd2)
                    For J = 0 To UBd2
                        Hairetsu.MyCal.BoundX1(J) = LineCnct(J).StPoint.ptX
                        Hairetsu.MyCal.BoundY1(J) = LineCnct(J).StPoint.ptY
                        Hairetsu.MyCal.BoundX2(J) = LineCnct(J).EnPoint.ptX
                        Hairetsu.MyCal.BoundY2(J) = LineCnct(J).EnPoint.ptY
                    Next J
                    Hairetsu.MyCal.LengthDft = 100

                    ' Rows for which ChckLine is False are stored in reverse point order, e.g. P0,
                    ' P1, P2, P3 becomes P3, P2, P1, P0. Every row in stPolylineRngIrk then has
                    ' the orientation ChckLine reports as True.
                    If Hairetsu.MyCal.ChckLine = True Then
                        For J = 0 To UBd2
                            dblX1 = stPtWkCnct(J).ptX
                            dblY1 = stPtWkCnct(J).ptY
                            Hairetsu.stPolylineRngIrk(I, J).ptX = dblX1
                            Hairetsu.stPolylineRngIrk(I, J).ptY = dblY1
                        Next J
                    Else
                        For J = 0 To UBd2
                            dblX1 = stPtWkCnct(J).ptX
                            dblY1 = stPtWkCnct(J).ptY
                            Hairetsu.stPolylineRngIrk(I, UBd2 - J).ptX = dblX1
                            Hairetsu.stPolylineRngIrk(I, UBd2 - J).ptY = dblY1
                        Next J

                    End If
                End If
            Next I

            ' When Ireko is False, stPolylineRngLft keeps the defaults it was made with, and
            ' stIrekoRange keeps the 101 slots made earlier without trimming.
            If Ireko = True Then
                UBdRng = Hairetsu.stPolylineRngIrk.GetLength(0) - 1
                IrkIdx = 0
                ' IrkFlg is cleared on every call with Ireko set. It becomes True only once a
                ' SolidMake result has been handed to SansyaMain.
                Hairetsu.IrkFlg = False

                ' 各領域を囲む領域の数（入れ子の深さ）。1回目は深さを数えるだけで、2回目に深さが偶数の領域と
                ' その一つ下の深さの領域（穴）だけを組にする。穴の中の島は穴の組にも外の領域の組にも入らない
                Dim Fukasa(UBdRng) As Integer
                ' Example with outlines A inside nothing, B inside A, and C inside B. Pass 0 gives
                ' depths A 0, B 1 and C 2, since C lies inside both A and B. In pass 1 only A
                ' (even depth) is paired, with B (depth 1). C has depth 2, not 1, so it is not
                ' paired with A. B has odd depth, and C has nothing inside it. IrekoBuf ends up
                ' with A and B, and C goes to stPolylineRngLft.
                For iKai As Integer = 0 To 1
                    For I = 0 To UBdRng
                        ' IrkFl is made new for each candidate outer outline I, so it lists only
                        ' the inner outlines of I.
                        ReDim IrkFl(UBdRng)
                        UBd2 = -1
                        For J = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                            If Hairetsu.stPolylineRngIrk(I, J).ptX = 0 And Hairetsu.stPolylineRngIrk(I, J).ptY = 0 Then
                                Exit For
                            End If
                            UBd2 += 1
                        Next J

                        If UBd2 > 1 Then
                            ReDim LineCnct(UBd2)
                            For J = 0 To UBd2
                                If J = 0 Then
                                    dblX1 = Hairetsu.stPolylineRngIrk(I, J).ptX
                                    dblY1 = Hairetsu.stPolylineRngIrk(I, J).ptY
                                    LineCnct(0).StPoint.ptX = dblX1
                                    LineCnct(0).StPoint.ptY = dblY1
                                    LineCnct(UBd2).EnPoint.ptX = dblX1
                                    LineCnct(UBd2).EnPoint.ptY = dblY1
                                Else
                                    dblX1 = Hairetsu.stPolylineRngIrk(I, J).ptX
                                    dblY1 = Hairetsu.stPolylineRngIrk(I, J).ptY
                                    LineCnct(J - 1).EnPoint.ptX = dblX1
                                    LineCnct(J - 1).EnPoint.ptY = dblY1
                                    LineCnct(J).StPoint.ptX = dblX1
                                    LineCnct(J).StPoint.ptY = dblY1
                                End If
                            Next J
                            Hairetsu.MyCal.LineBoundary(UBd2)
                            For J = 0 To UBd2
                                Hairetsu.MyCal.BoundX1(J) = LineCnct(J).StPoint.ptX
                                Hairetsu.MyCal.BoundY1(J) = LineCnct(J).StPoint.ptY
                                Hairetsu.MyCal.BoundX2(J) = LineCnct(J).EnPoint.ptX
                                Hairetsu.MyCal.BoundY2(J) = LineCnct(J).EnPoint.ptY
                            Next J

                            UBdIdx = 0
                            For K = 0 To UBdRng
                                If K <> I Then
                                    UBdIn = -1
                                    For J = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                                        If Hairetsu.stPolylineRngIrk(K, J).ptX = 0 And Hairetsu.stPolylineRngIrk(K, J).ptY = 0 Then
                                            Exit For
                                        End If
                                        UBdIn += 1
                                    Next J
                                    ' UBdIn > 0 means at least two points, so all-zero rows are
                                    ' skipped.
                                    If UBdIn > 0 Then
                                        intOutFlg = 0
                                        For J = 0 To UBdIn
                                            dblX1 = Hairetsu.stPolylineRngIrk(K, J).ptX
                                            dblY1 = Hairetsu.stPolylineRngIrk(K, J).ptY
                                            If Hairetsu.MyCal.JdgPntInPoly3(dblX1, dblY1) = False Then
                                                If Hairetsu.MyCal.JdgPntInPoly3(dblX1, dblY1) = False Then
                                                    intOutFlg = 1
                                                End If
                                            End If
                                        Next J
                                        If intOutFlg = 0 And iKai = 0 Then
                                            Fukasa(K) += 1
                                        ElseIf intOutFlg = 0 And Fukasa(I) Mod 2 = 0 And Fukasa(K) = Fukasa(I) + 1 Then
                                            ' Both outer and inner outlines are listed so that neither
                                            ' is copied to stPolylineRngLft.
                                            IrekoBuf.Add(I)
                                            IrekoBuf.Add(K)
                                            IrkFl(UBdIdx) = K
                                            UBdIdx += 1
                                        End If
                                    End If
                                End If
                            Next K

                            ' In pass 0 UBdIdx never grows, because only the second branch above
                            ' adds to it. IrkFl becomes empty, and nothing below runs until pass
                            ' 1.
                            ReDim Preserve IrkFl(UBdIdx - 1)
                            If UBdIdx > 0 Then
                                ' stPolylineOt gets the outer points, and stPolylineIn gets one row
                                ' per inner outline in ascending K order, copied with its zero tail.
                                ReDim Hairetsu.stPolylineOt(UBd2)
                                For J = 0 To UBd2
                                    Hairetsu.stPolylineOt(J).ptX = Hairetsu.stPolylineRngIrk(I, J).ptX
                                    Hairetsu.stPolylineOt(J).ptY = Hairetsu.stPolylineRngIrk(I, J).ptY
                                Next J

                                ' One row per inner outline at the full column width of Irk, so
                                ' each copied row keeps its zero tail as an end marker.
                                ReDim Hairetsu.stPolylineIn(UBdIdx - 1, Hairetsu.stPolylineRngIrk.GetLength(1) - 1)
                                UBdIdx2 = 0
                                ' IrkFl was filled in ascending K, so these nested loops copy the
                                ' inner rows in that order, each K at most once.
                                For K = 0 To UBdRng
                                    For L = 0 To UBdIdx - 1
                                        If IrkFl(L) = K Then
                                            For J = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                                                Hairetsu.stPolylineIn(UBdIdx2, J).ptX = Hairetsu.stPolylineRngIrk(K, J).ptX
                                                Hairetsu.stPolylineIn(UBdIdx2, J).ptY = Hairetsu.stPolylineRngIrk(K, J).ptY
                                            Next J
                                            UBdIdx2 += 1
                                        End If

                                    Next L
                                Next K

                                ' Up to 20 SolidMake attempts, the first with mode 0 and the rest with
                                ' mode 1. The loop ends once an attempt reports bIrkOk and
                                ' intSansyaRet is 1.
                                intRoopCnt = 0
                                ' bIrkOk is cleared so that at least one attempt runs, even when
                                ' intSansyaRet is still 1 from the previous outer outline.
                                bIrkOk = False
                                Do Until bIrkOk = True And intSansyaRet = 1 Or intRoopCnt > 19
                                    If intRoopCnt = 0 Then
                                        intSolidMode = 0
                                    Else
                                        intSolidMode = 1
                                    End If
                                    ' Cleared before each attempt so that a True left from an
                                    ' earlier attempt cannot end the loop.
                                    bIrkOk = False
                                    ' SolidMake gets the mode, the attempt number and the slot
                                    ' IrkIdx. The code then reads bIrkOk and stIrekoRange(IrkIdx).
                                    ModelWork.SolidMake(bIrkOk, intSolidMode, intRoopCnt, IrkIdx)
                                    intRoopCnt += 1
                                    ' When SolidMake reports failure or leaves stRange2 empty,
                                    ' nothing goes to SansyaMain, and the loop tries again with
                                    ' mode 1 until the attempt limit.
                                    If bIrkOk = True And Hairetsu.stIrekoRange(IrkIdx).stRange2 IsNot Nothing Then
                                        ' pt starts at the ring's full size and is trimmed to the
                                        ' points kept.
                                        ReDim pt(UBound(Hairetsu.stIrekoRange(IrkIdx).stRange2))
                                        UBdIdx = 0
                                        ' Copy the result ring, dropping points within 0.01 of the one
                                        ' before and dropping the first point when it equals the last.
                                        ' Example: A, B, B, C, A becomes B, C, A.
                                        For J = 0 To UBound(Hairetsu.stIrekoRange(IrkIdx).stRange2)
                                            If J = 0 Then
                                                ' The first point is dropped when it lies within
                                                ' 0.01 of the last point, since the ring already
                                                ' ends there.
                                                If System.Math.Abs(Hairetsu.stIrekoRange(IrkIdx).stRange2(0).ptX - Hairetsu.stIrekoRange(IrkIdx).stRange2(UBound(Hairetsu.stIrekoRange(IrkIdx).stRange2)).ptX) < 0.01 And System.Math.Abs(Hairetsu.stIrekoRange(IrkIdx).stRange2(0).ptY - Hairetsu.stIrekoRange(IrkIdx).stRange2(UBound(Hairetsu.stIrekoRange(IrkIdx).stRange2)).ptY) < 0.01 Then
                                                Else
                                                    pt(UBdIdx).ptX = Hairetsu.stIrekoRange(IrkIdx).stRange2(0).ptX
                                                    pt(UBdIdx).ptY = Hairetsu.stIrekoRange(IrkIdx).stRange2(0).ptY
                                                    UBdIdx += 1
                                                End If
                                            Else
                                                ' A later point is dropped when it lies within 0.01
                                                ' of the point before it in the source ring, not of
                                                ' the last point kept.
                                                If System.Math.Abs(Hairetsu.stIrekoRange(IrkIdx).stRange2(J).ptX - Hairetsu.stIrekoRange(IrkIdx).stRange2(J - 1).ptX) < 0.01 And System.Math.Abs(Hairetsu.stIrekoRange(IrkIdx).stRange2(J).ptY - Hairetsu.stIrekoRange(IrkIdx).stRange2(J - 1).ptY) < 0.01 Then

                                                Else
                                                    pt(UBdIdx).ptX = Hairetsu.stIrekoRange(IrkIdx).stRange2(J).ptX
                                                    pt(UBdIdx).ptY = Hairetsu.stIrekoRange(IrkIdx).stRange2(J).ptY
                                                    UBdIdx += 1
                                                End If
                                            End If
                                        Next J
                                        ' A one-point ring compares its only point with itself, so
                                        ' pt becomes empty.
                                        ReDim Preserve pt(UBdIdx - 1)

                                        ' Cleared before SansyaMain; the loop test reads it
                                        ' afterwards.
                                        intSansyaRet = 0
                                        ModelWork.SansyaMain(pt, intSansyaRet)
                                        ' IrkFlg records that at least one nested result was produced.
                                        Hairetsu.IrkFlg = True
                                    End If
                                Loop
                                ' All twenty attempts (intRoopCnt 0 to 19) were used and the
                                ' last one failed too.
                                If Not (bIrkOk = True And intSansyaRet = 1) Then
                                    MessageBox.Show("内側の領域算出に失敗しました。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                End If
                                ' Each outer outline with inner ones gets its own stIrekoRange slot.
                                IrkIdx += 1
                            End If
                        End If
                    Next I
                Next iKai

                ' Runs after both passes, so IrekoBuf holds every row paired as outer or inner.
                UBdRng = Hairetsu.stPolylineRngIrk.GetLength(0) - 1
                ' Outlines that are neither outer nor inner in any nesting go to stPolylineRngLft
                ' at the same row index; other rows stay zero.
                For I = 0 To UBdRng
                    ' Lft keeps each unpaired outline at its own row index, so its rows line up
                    ' with stPolylineRng and Irk. Paired rows stay at their defaults.
                    If IrekoBuf.Contains(I) = False Then
                        UBd2 = -1
                        For J = 0 To Hairetsu.stPolylineRngIrk.GetLength(1) - 1
                            If Hairetsu.stPolylineRngIrk(I, J).ptX = 0 And Hairetsu.stPolylineRngIrk(I, J).ptY = 0 Then
                                Exit For
                            End If
                            UBd2 += 1
                        Next J
                        If UBd2 > 1 Then
                            For J = 0 To UBd2
                                Hairetsu.stPolylineRngLft(I, J).ptX = Hairetsu.stPolylineRngIrk(I, J).ptX
                                Hairetsu.stPolylineRngLft(I, J).ptY = Hairetsu.stPolylineRngIrk(I, J).ptY
                            Next J
                        End If
                    End If
                Next I
                ' Keep only the slots used. With no nesting found, this becomes empty.
                ReDim Preserve Hairetsu.stIrekoRange(IrkIdx - 1)
            End If

        End If

    End Sub

End Class

' Measures and cuts closed outlines held in Hairetsu's shared arrays. AreaCal, AreaCal2 and
' AreaCalC compute shoelace areas, and the larger routines use them to accept or reject their own
' results. SolidMake bridges each inner outline to the current outer boundary, stores one piece
' per outline, and carries the remainder forward as the next boundary. SansyaMain clips corners
' off a polygon into triangles and retries in seeded random orders when the areas do not add up.
' ChckLine and OffsetMake offset every edge through MyCal.VecParaMoveRight and rejoin the corners,
' and OffsetMake then traces the closed loops that are left. Data travels through Hairetsu fields
' and ByRef flags, and failures end in MessageBox prompts.
Imports ClassLibraryThings

''' <summary>
''' The module has no fields of its own. SolidMake, SansyaMain, ChckLine and OffsetMake read and
''' write Hairetsu's shared arrays and call its MyCal helper, so callers must fill those arrays
''' before calling, and must read the results from them afterwards.
''' </summary>
Module ModelWork
    ''' <summary>
    ''' Returns the absolute shoelace area. Each vertex's x is multiplied by the next y minus the
    ''' previous y, the products are summed, and the sum is halved. For the unit square (0,0),
    ''' (1,0), (1,1), (0,1) the terms are 0, 1, 1 and 0, giving 2 / 2 = 1. The array needs at least
    ''' two points, because the first step reads index 1. With exactly two points every term cancels
    ''' and the result is 0.
    ''' </summary>
    Public Function AreaCal(PolyLine() As Hairetsu.POINT) As Double
        Dim Sm As Double
        Dim N As Integer
        Dim x1 As Double, y0 As Double, y2 As Double
        N = UBound(PolyLine)
        Sm = 0
        ' The first and last passes take their missing neighbour from the other end of the array.
        ' This closes the polygon without the first point having to be repeated at the end.
        For i = 0 To N
            If i = 0 Then
                x1 = PolyLine(i).ptX
                y0 = PolyLine(N).ptY
                y2 = PolyLine(i + 1).ptY
            ElseIf i < N Then
                x1 = PolyLine(i).ptX
                y0 = PolyLine(i - 1).ptY
                y2 = PolyLine(i + 1).ptY
            Else
                x1 = PolyLine(N).ptX
                y0 = PolyLine(N - 1).ptY
                y2 = PolyLine(0).ptY
            End If
            Sm = Sm + (x1 * (y2 - y0))
        Next i
        ' Taking the absolute value makes the result the same whether the vertices run clockwise
        ' or counter-clockwise.
        Return Math.Abs(Sm / 2)
    End Function
    ''' <summary>
    ''' Computes the same shoelace sum over the StPoint of each line, so only start points count and
    ''' EnPoint is ignored. The sign is kept. The unit square listed counter-clockwise gives +1, and
    ''' listed clockwise gives -1.
    ''' </summary>
    Public Function AreaCal2(stLine() As Hairetsu.Line) As Double
        Dim Sm As Double
        Dim N As Integer
        Dim x1 As Double, y0 As Double, y2 As Double
        N = UBound(stLine)
        ' Fewer than three lines enclose no area. Returning here also keeps the neighbour reads at
        ' N - 1 and 1 inside the array.
        If N < 2 Then Return 0
        Sm = 0
        For i = 0 To N
            If i = 0 Then
                x1 = stLine(i).StPoint.ptX
                y0 = stLine(N).StPoint.ptY
                y2 = stLine(i + 1).StPoint.ptY
            ElseIf i < N Then
                x1 = stLine(i).StPoint.ptX
                y0 = stLine(i - 1).StPoint.ptY
                y2 = stLine(i + 1).StPoint.ptY
            Else
                x1 = stLine(N).StPoint.ptX
                y0 = stLine(N - 1).StPoint.ptY
                y2 = stLine(0).StPoint.ptY
            End If
            Sm = Sm + (x1 * (y2 - y0))
        Next i
        ' OffsetMake wraps this result in Math.Abs before it compares loop sizes.
        Return Sm / 2
    End Function
    ''' <summary>
    ''' Returns a random order of 0..num, which is num + 1 values, using a Fisher–Yates shuffle. For
    ''' num = 2 the result is one of the six orders of 0, 1 and 2. SolidMake uses it to shuffle the
    ''' order in which it tries the inner outlines.
    ''' </summary>
    Public Function RndmAry(num As Integer) As Integer()

        ' Dim randMem(num) gives upper bound num, so the array holds num + 1 entries. They are
        ' filled with 0..num before the shuffle.
        Dim randMem(num) As Integer
        For i As Integer = 0 To num
            randMem(i) = i
        Next
        Dim rnd As New Random()

        Dim n As Integer = randMem.Length
        ' n starts at the element count and is decremented before use, so the swaps run for n =
        ' num down to 1. rnd.Next(n + 1) returns 0..n, which lets an element stay where it is.
        While n > 1
            n -= 1
            Dim k As Integer = rnd.Next(n + 1)
            Dim tmp As Integer = randMem(k)
            randMem(k) = randMem(n)
            randMem(n) = tmp
        End While

        Return randMem
    End Function

    ''' <summary>
    ''' Cuts the region inside Hairetsu.stPolylineOt into pieces, one per inner outline in
    ''' stPolylineIn, for slot Num of stIrekoRange. For each outline it looks for two bridges from
    ''' inner vertices to vertices of the current boundary that pass the MyCal tests against every
    ''' edge. The piece on one side of the bridges goes into stRange1. The other side becomes
    ''' stRange2, the boundary that the next outline is cut from. RndmFlg 0 tries the outlines in
    ''' index order and 1 tries them shuffled. LstFlg returns True on success.
    ''' </summary>
    Public Sub SolidMake(ByRef LstFlg As Boolean, RndmFlg As Integer, ChrngCnt As Integer, Num As Integer)
        Dim i As Integer, k As Integer, j As Integer, m As Integer, n As Integer, NN As Integer
        Dim ptLine1X As Double, ptLine1Y As Double, ptLine2X As Double, ptLine2Y As Double, ptLine3X As Double, ptLine3Y As Double
        Dim ptCndiX1 As Double, ptCndiY1 As Double, ptCndiX2 As Double, ptCndiY2 As Double
        Dim RngJ As Integer, RngI As Integer, RngIr As Integer, JNum1r As Integer, INum2r As Integer, JNum2r As Integer
        Dim stPltLnOt() As Hairetsu.POINT
        Dim TstDel As Integer, TstDel2 As Integer
        Dim PntCnt As Integer
        Dim JNum As Integer = 0, LineCheck As Integer, LineCheck2 As Integer
        Dim MinR1 As Integer = 0
        Dim InRangePA As Integer, InRange1 As Integer
        ' iDel bars boundary vertices from being the second bridge's outer end for the current
        ' candidate. chkLine2L and iDel2 collect the inner and outer ends of every first bridge
        ' found for this outline. chkLine2 receives a 0 when a first bridge starts at the last
        ' inner vertex.
        Dim iDel As New List(Of Integer)
        Dim chkLine2 As New List(Of Integer)
        Dim chkLine2L As New List(Of Integer)
        Dim iDel2 As New List(Of Integer)
        ' Lists the inner outlines already carved. The list persists across retries, so a retry
        ' skips those outlines and only attempts the ones still left.
        Dim LsrPlgLnLst As New List(Of Integer)
        Dim UBdInRng As Integer
        Dim UBdInPnt As Integer
        Dim RndmJun() As Integer
        Dim RndmBng As Integer, RndmEnd As Integer
        Dim TstPN As Integer
        Dim AdRange2 As Integer
        Dim RvsIdx As Integer
        Dim RowEnd As Integer
        Dim EndRangeFlg As Integer
        ' RndmObj is used only to choose the starting m when RndmFlg is 1.
        Dim RndmObj As New System.Random()
        Dim errflg As DialogResult

        ' These are upper bounds, not counts: three inner outlines give UBdInRng = 2.
        UBdInRng = UBound(Hairetsu.stPolylineIn, 1)
        ' Until it is reused further down, UBdInPnt is the column bound, which is the most points
        ' any inner outline row can hold.
        UBdInPnt = UBound(Hairetsu.stPolylineIn, 2)
        ' NN starts as the last index of the outer outline. Later it is the last index of
        ' whichever boundary is being cut.
        NN = UBound(Hairetsu.stPolylineOt, 1)

        ' Row JNum of stRange1 receives the JNum-th carved piece, and the column bound UBdInPnt
        ' * NN + 1000 has to hold every point of one piece.
        ReDim Hairetsu.stIrekoRange(Num).stRange1(UBdInRng, UBdInPnt * NN + 1000)

        ' RndmBng..RndmEnd always spans UBdInRng + 1 values of m. Random.Next(UBdInRng) returns
        ' 0..UBdInRng - 1, and 0 when UBdInRng is 0. Any other RndmFlg leaves both bounds at 0,
        ' so only one pass runs.
        If RndmFlg = 0 Then
            RndmBng = 0
            RndmEnd = UBdInRng
        ElseIf RndmFlg = 1 Then
            RndmBng = RndmObj.Next(UBdInRng)
            RndmEnd = RndmBng + UBdInRng
        End If

        ' JNum counts the pieces stored so far and picks the stRange1 row for the next one.
        ' EndRangeFlg = 1 marks a failed attempt, and it makes the next m run the body again.
        LsrPlgLnLst.Clear()
        JNum = 0
        EndRangeFlg = 0
        ' After the first value of m, the body runs again only when the previous pass failed.
        ' TstDel is k + m wrapped, so each retry starts one outline later. With UBdInRng = 2 and
        ' RndmFlg = 0, m = 0 tries 0, 1, 2, and m = 1 tries 1, 2, 0, skipping any outline already
        ' in LsrPlgLnLst.
        For m = RndmBng To RndmEnd
            If UBdInRng > -1 Then
                ' With RndmFlg = 1, RndmJun is a fresh shuffle of 0..UBdInRng on every m. With
                ' RndmFlg = 0 it stays all zeros and is not read.
                ReDim RndmJun(UBdInRng)
                If RndmFlg = 1 Then
                    k = 0
                    ' RndmAry(UBdInRng) returns UBdInRng + 1 values, which exactly fills RndmJun.
                    For Each Rno In RndmAry(UBdInRng)
                        RndmJun(k) = Rno
                        k += 1
                    Next
                End If
            Else
                ' When there are no inner outlines the bound is negative, and RndmJun gets a
                ' single slot.
                ReDim RndmJun(0)
            End If

            ' True for the first m, and for any m that follows a failed pass. Otherwise this
            ' iteration does nothing.
            If (m = RndmBng) Or (EndRangeFlg = 1) Then
                ' On a retry, no further attempt is made once as many outlines as UBdInRng have
                ' been carved or JNum has passed UBdInRng. Both branches leave EndRangeFlg at 1,
                ' as it was when the retry began, so the sub then shows the failure prompt.
                If UBdInRng <> 0 And (LsrPlgLnLst.Count >= UBdInRng Or JNum > UBdInRng) Then
                    If UBound(Hairetsu.stIrekoRange(Num).stRange2, 1) = UBdInRng Then
                        Exit For
                    End If
                    EndRangeFlg = 1
                    Exit For
                End If
                ' Cleared before the attempt starts. Any failure inside the n loop sets it back to
                ' 1.
                EndRangeFlg = 0
                ' Each n tries one inner outline, which TstDel then names.
                For n = 0 To UBdInRng
                    ' RndmFlg 0 uses n itself. RndmFlg 1 reads the shuffled position, so the
                    ' outlines are tried in random order.
                    If RndmFlg = 0 Then
                        k = n
                    ElseIf RndmFlg = 1 Then
                        k = RndmJun(n)
                    End If
                    ' TstDel is k + m wrapped into 0..UBdInRng. With UBdInRng = 3, m = 2 and
                    ' k = 3, the sum 5 wraps to 1. With RndmFlg = 1, m runs up to 2 * UBdInRng - 1,
                    ' so the sum can pass 2 * UBdInRng + 1 and needs the remainder, not a single
                    ' subtraction.
                    If k + m > UBdInRng Then
                        TstDel = (k + m) Mod (UBdInRng + 1)
                    Else
                        TstDel = k + m
                    End If

                    '--------------------------------
                    '   既に入っていないグリッドの場合
                    '--------------------------------
                    If LsrPlgLnLst.Contains(TstDel) = False Then
                        ' Per-outline search state is reset here. LsrPlgLnLst, JNum and stRange2
                        ' carry over from one outline to the next.
                        iDel.Clear()
                        chkLine2.Clear()
                        chkLine2L.Clear()
                        iDel2.Clear()

                        ' Both arrays are rebuilt for each outline with room for 10001 candidates.
                        ' stCandiLine is trimmed to the candidates actually found once the search
                        ' ends.
                        ReDim Hairetsu.stCandiLine(10000)
                        ReDim Hairetsu.stCandiRange(10000)

                        ' Only the very first attempt of the call cuts from the outer outline
                        ' itself. Every later attempt, retries included, cuts from stRange2, the
                        ' remainder left by the previous piece.
                        If m = RndmBng And n = 0 Then
                            NN = UBound(Hairetsu.stPolylineOt, 1)
                            ' This assigns the array reference, so stPltLnOt and
                            ' Hairetsu.stPolylineOt are the same array. The code below only reads
                            ' from it.
                            stPltLnOt = Hairetsu.stPolylineOt
                        Else
                            If Hairetsu.stIrekoRange(Num).stRange2 Is Nothing Then
                                ReDim stPltLnOt(0)
                            Else
                                NN = UBound(Hairetsu.stIrekoRange(Num).stRange2, 1)
                                ' The remainder is copied point by point into a new array sized
                                ' from its upper bound. Rebuilding stRange2 later therefore does
                                ' not disturb the boundary being cut.
                                ReDim stPltLnOt(NN)
                                For s = 0 To NN
                                    stPltLnOt(s).ptX = Hairetsu.stIrekoRange(Num).stRange2(s).ptX
                                    stPltLnOt(s).ptY = Hairetsu.stIrekoRange(Num).stRange2(s).ptY
                                Next s
                            End If
                        End If

                        ' From here on UBdInPnt is reused as the last vertex index of inner
                        ' outline TstDel. A row ends at its first (0, 0) point, so a real vertex
                        ' exactly at the origin cuts the outline short, and a row that starts with
                        ' (0, 0) gives -1.
                        UBdInPnt = -1
                        ' With a row (5,5), (9,5), (9,9), (0,0), ... the scan stops at the fourth
                        ' entry, and UBdInPnt ends at 2.
                        For j = 0 To UBound(Hairetsu.stPolylineIn, 2)
                            ptCndiX1 = Hairetsu.stPolylineIn(TstDel, j).ptX
                            ptCndiY1 = Hairetsu.stPolylineIn(TstDel, j).ptY
                            If ptCndiX1 = 0# And ptCndiY1 = 0# Then
                                Exit For
                            End If
                            UBdInPnt = UBdInPnt + 1
                        Next j

                        ' MinR1 counts complete candidates, each a pair of bridges. RngJ is 0
                        ' before a candidate's first bridge, becomes 1 after it, and returns to 0
                        ' once the second bridge completes the pair.
                        MinR1 = 0
                        RngJ = 0
                        ' RngI is not read in the body. The loop repeats the scan over all inner
                        ' vertices NN + 1 times. Each repeat has more first bridges barred through
                        ' chkLine2L and iDel2, so it can yield further candidates.
                        For RngI = 0 To NN
                            For j = 0 To UBdInPnt
                                ' Once chkLine2 holds 0, every later j is skipped until the next
                                ' outline clears it. A first bridge found at the last inner vertex
                                ' therefore never gets a partner, and MinR1 never counts it.
                                If RngJ < 2 And chkLine2.Contains(0) = False Then
                                    ptCndiX1 = Hairetsu.stPolylineIn(TstDel, j).ptX
                                    ptCndiY1 = Hairetsu.stPolylineIn(TstDel, j).ptY
                                    ' A (0, 0) vertex ends the row here, as it did when UBdInPnt
                                    ' was counted.
                                    If ptCndiX1 = 0# And ptCndiY1 = 0# Then
                                        Exit For
                                    End If
                                    ' Each vertex of the current boundary is tried as the outer
                                    ' end of a bridge that starts at inner vertex j.
                                    For AdRange2 = 0 To NN
                                        ' iDel holds the first bridge's outer end and, when that
                                        ' end is 0 or NN, the index at the other end of the range.
                                        ' None of these can also be the second bridge's outer end.
                                        If iDel.Contains(AdRange2) = False Then
                                            ' A pair is skipped only when j has already started
                                            ' some first bridge and AdRange2 has already ended
                                            ' some first bridge. Either condition alone does not
                                            ' bar it.
                                            If chkLine2L.Contains(j) = False Or iDel2.Contains(AdRange2) = False Then
                                                ptCndiX2 = stPltLnOt(AdRange2).ptX
                                                ptCndiY2 = stPltLnOt(AdRange2).ptY

                                                ' LineCheck becomes non-zero when any of the three
                                                ' MyCal tests returns True against any edge of any
                                                ' inner outline, including the outline being carved.
                                                ' The tests overwrite one another, but only zero
                                                ' versus non-zero is used below.
                                                LineCheck = 0
                                                For ChkIdx = 0 To UBdInRng
                                                    ' RowEnd is the last vertex of inner outline ChkIdx,
                                                    ' found with the same (0, 0) stop used for UBdInPnt.
                                                    RowEnd = -1
                                                    For i = 0 To UBound(Hairetsu.stPolylineIn, 2)
                                                        ptLine3X = Hairetsu.stPolylineIn(ChkIdx, i).ptX
                                                        ptLine3Y = Hairetsu.stPolylineIn(ChkIdx, i).ptY
                                                        If ptLine3X = 0# And ptLine3Y = 0# Then
                                                            Exit For
                                                        End If
                                                        RowEnd = RowEnd + 1
                                                    Next i
                                                    For i = 0 To RowEnd
                                                        ' The pass with i = RowEnd uses the closing edge
                                                        ' between vertex 0 and vertex RowEnd.
                                                        If i <> RowEnd Then
                                                            ptLine1X = Hairetsu.stPolylineIn(ChkIdx, i).ptX
                                                            ptLine1Y = Hairetsu.stPolylineIn(ChkIdx, i).ptY
                                                            ptLine2X = Hairetsu.stPolylineIn(ChkIdx, i + 1).ptX
                                                            ptLine2Y = Hairetsu.stPolylineIn(ChkIdx, i + 1).ptY
                                                        Else
                                                            ptLine1X = Hairetsu.stPolylineIn(ChkIdx, 0).ptX
                                                            ptLine1Y = Hairetsu.stPolylineIn(ChkIdx, 0).ptY
                                                            ptLine2X = Hairetsu.stPolylineIn(ChkIdx, RowEnd).ptX
                                                            ptLine2Y = Hairetsu.stPolylineIn(ChkIdx, RowEnd).ptY
                                                        End If

                                                        If Hairetsu.MyCal.JdgLineIntSec(ptCndiX1, ptCndiY1, ptCndiX2, ptCndiY2, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True Then
                                                            LineCheck = 1
                                                        End If
                                                        If Hairetsu.MyCal.JdgLineIncruding2(ptCndiX1, ptCndiY1, ptCndiX2, ptCndiY2, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True Then
                                                            LineCheck = 2
                                                        End If
                                                        ' The vertex test is skipped when that vertex is the
                                                        ' bridge's own inner end, within 0.0001. Without
                                                        ' this, every bridge would be blocked by the vertex
                                                        ' it starts from.
                                                        If Not (Math.Abs(ptLine1X - ptCndiX1) < 0.0001 And Math.Abs(ptLine1Y - ptCndiY1) < 0.0001) Then
                                                            If Hairetsu.MyCal.JdgLineSegPointN(ptLine1X, ptLine1Y, ptCndiX1, ptCndiY1, ptCndiX2, ptCndiY2) = True Then
                                                                LineCheck = 3
                                                            End If
                                                        End If
                                                    Next i
                                                Next ChkIdx

                                                ' LineCheck2 is 1 when JdgLineIntSec returns True
                                                ' for any edge of the current boundary, including
                                                ' the closing edge from NN back to 0.
                                                LineCheck2 = 0
                                                For ChkIdx = 0 To NN
                                                    If ChkIdx <> NN Then
                                                        ptLine1X = stPltLnOt(ChkIdx).ptX
                                                        ptLine1Y = stPltLnOt(ChkIdx).ptY
                                                        ptLine2X = stPltLnOt(ChkIdx + 1).ptX
                                                        ptLine2Y = stPltLnOt(ChkIdx + 1).ptY
                                                    Else
                                                        ptLine1X = stPltLnOt(NN).ptX
                                                        ptLine1Y = stPltLnOt(NN).ptY
                                                        ptLine2X = stPltLnOt(0).ptX
                                                        ptLine2Y = stPltLnOt(0).ptY
                                                    End If

                                                    If Hairetsu.MyCal.JdgLineIntSec(ptCndiX1, ptCndiY1, ptCndiX2, ptCndiY2, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True Then
                                                        LineCheck2 = 1
                                                    End If
                                                Next

                                                ' Once a first bridge is held, a second bridge is
                                                ' also rejected in three cases, each within 0.0001
                                                ' per coordinate. Code 1 means it crosses the first
                                                ' bridge, 2 means it shares the first bridge's outer
                                                ' end, and 3 means it shares the first bridge's
                                                ' inner start.
                                                InRangePA = 0
                                                If RngJ = 1 Then
                                                    ptLine1X = Hairetsu.stCandiLine(MinR1).CnctLine1.StPoint.ptX
                                                    ptLine1Y = Hairetsu.stCandiLine(MinR1).CnctLine1.StPoint.ptY
                                                    ptLine2X = Hairetsu.stCandiLine(MinR1).CnctLine1.EnPoint.ptX
                                                    ptLine2Y = Hairetsu.stCandiLine(MinR1).CnctLine1.EnPoint.ptY

                                                    If Hairetsu.MyCal.JdgLineIntSec(ptCndiX1, ptCndiY1, ptCndiX2, ptCndiY2, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True Then
                                                        InRangePA = 1
                                                    End If

                                                    If (Math.Abs(ptCndiX2 - ptLine2X) < 0.0001 And Math.Abs(ptCndiY2 - ptLine2Y) < 0.0001) Then
                                                        InRangePA = 2
                                                    ElseIf (Math.Abs(ptCndiX1 - ptLine1X) < 0.0001 And Math.Abs(ptCndiY1 - ptLine1Y) < 0.0001) Then
                                                        InRangePA = 3
                                                    End If
                                                End If

                                                ' A bridge is accepted only when all three checks
                                                ' are still 0.
                                                If LineCheck = 0 And LineCheck2 = 0 And InRangePA = 0 Then
                                                    RngJ = RngJ + 1
                                                    ' The first bridge of a candidate is stored in
                                                    ' CnctLine1, together with its inner index Inum1 and
                                                    ' its outer index Jnum1.
                                                    If RngJ = 1 Then
                                                        iDel.Add(AdRange2)
                                                        ' When the outer end is index 0 or NN, the index at
                                                        ' the other end of the range is barred as well.
                                                        If AdRange2 = 0 Then
                                                            iDel.Add(NN)
                                                        ElseIf AdRange2 = NN Then
                                                            iDel.Add(0)
                                                        End If
                                                        ' Inum1 and Inum2 are inner vertex indices, and
                                                        ' Jnum1 and Jnum2 are boundary vertex indices. The
                                                        ' piece and remainder builders below walk between
                                                        ' these four indices.
                                                        Hairetsu.stCandiLine(MinR1).Inum1 = j
                                                        Hairetsu.stCandiLine(MinR1).Jnum1 = AdRange2
                                                        Hairetsu.stCandiLine(MinR1).CnctLine1.StPoint.ptX = ptCndiX1
                                                        Hairetsu.stCandiLine(MinR1).CnctLine1.StPoint.ptY = ptCndiY1
                                                        Hairetsu.stCandiLine(MinR1).CnctLine1.EnPoint.ptX = ptCndiX2
                                                        Hairetsu.stCandiLine(MinR1).CnctLine1.EnPoint.ptY = ptCndiY2
                                                        ' chkLine2L and iDel2 are not cleared when a
                                                        ' candidate completes. They keep growing for the
                                                        ' whole outline.
                                                        chkLine2L.Add(j)
                                                        iDel2.Add(AdRange2)

                                                        ' After a first bridge, the AdRange2 loop ends and
                                                        ' the scan moves to the next inner vertex. The
                                                        ' second bridge therefore starts from a later vertex
                                                        ' in the scan.
                                                        If j <> UBdInPnt Then Exit For
                                                        chkLine2.Add(0)
                                                        Exit For
                                                    ElseIf RngJ = 2 Then
                                                        Hairetsu.stCandiLine(MinR1).Inum2 = j
                                                        Hairetsu.stCandiLine(MinR1).Jnum2 = AdRange2
                                                        Hairetsu.stCandiLine(MinR1).CnctLine2.StPoint.ptX = ptCndiX1
                                                        Hairetsu.stCandiLine(MinR1).CnctLine2.StPoint.ptY = ptCndiY1
                                                        Hairetsu.stCandiLine(MinR1).CnctLine2.EnPoint.ptX = ptCndiX2
                                                        Hairetsu.stCandiLine(MinR1).CnctLine2.EnPoint.ptY = ptCndiY2

                                                        RngJ = 0
                                                        iDel.Clear()
                                                        chkLine2.Clear()
                                                        ' MinR1 both counts finished candidates and indexes
                                                        ' the slot being filled. A half-built candidate left
                                                        ' over at the end is dropped by the trim below.
                                                        MinR1 = MinR1 + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next j
                        Next RngI

                        ' With MinR1 = 0 this produces an empty array, and the build loop below
                        ' does not run.
                        ReDim Preserve Hairetsu.stCandiLine(MinR1 - 1)

                        ' With no candidate, this outline cannot be bridged from the current
                        ' boundary. TstPN stays 0 and the attempt ends below.
                        If MinR1 = 0 Then
                            EndRangeFlg = 1
                        End If

                        ' Each candidate is turned into a closed point list. The order is inner
                        ' Inum1, outer Jnum1, the boundary vertices onward to Jnum2, outer Jnum2,
                        ' inner Inum2, and then the inner vertices back toward Inum1. The first
                        ' candidate that contains no vertex of another inner outline is kept.
                        TstPN = 0
                        For AdRange = 0 To MinR1 - 1
                            ' The bound UBdInPnt * NN + 10 is room to spare. The list is trimmed
                            ' to its real length further down.
                            ReDim Hairetsu.stCandiRange(AdRange).Range(UBdInPnt * NN + 10)
                            RngIr = Hairetsu.stCandiLine(AdRange).Inum1
                            INum2r = Hairetsu.stCandiLine(AdRange).Inum2
                            JNum1r = Hairetsu.stCandiLine(AdRange).Jnum1
                            JNum2r = Hairetsu.stCandiLine(AdRange).Jnum2
                            PntCnt = 0
                            Hairetsu.stCandiRange(AdRange).Range(0).ptX = Hairetsu.stCandiLine(AdRange).CnctLine1.StPoint.ptX
                            Hairetsu.stCandiRange(AdRange).Range(0).ptY = Hairetsu.stCandiLine(AdRange).CnctLine1.StPoint.ptY
                            Hairetsu.stCandiRange(AdRange).Range(1).ptX = Hairetsu.stCandiLine(AdRange).CnctLine1.EnPoint.ptX
                            Hairetsu.stCandiRange(AdRange).Range(1).ptY = Hairetsu.stCandiLine(AdRange).CnctLine1.EnPoint.ptY
                            ' Boundary vertices strictly between the two outer ends are taken in
                            ' index order. With NN = 5, Jnum1 = 1 and Jnum2 = 4, this adds 2 and
                            ' 3. When Jnum1 >= Jnum2 the walk wraps: Jnum1 = 4 and Jnum2 = 1 add
                            ' 5, then 0 and 1, because the second loop includes Jnum2 itself.
                            If JNum1r < JNum2r Then
                                For CnctRange1 = 0 To NN
                                    If CnctRange1 > JNum1r And CnctRange1 < JNum2r Then
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = stPltLnOt(CnctRange1).ptX
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = stPltLnOt(CnctRange1).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next
                            Else
                                For CnctRange1 = 0 To NN
                                    If CnctRange1 > JNum1r Then
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = stPltLnOt(CnctRange1).ptX
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = stPltLnOt(CnctRange1).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next
                                For CnctRange1 = 0 To JNum2r
                                    Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = stPltLnOt(CnctRange1).ptX
                                    Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = stPltLnOt(CnctRange1).ptY
                                    PntCnt = PntCnt + 1
                                Next
                            End If
                            ' The second bridge is added end first, so the list runs from the
                            ' boundary back to inner vertex Inum2.
                            Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = Hairetsu.stCandiLine(AdRange).CnctLine2.EnPoint.ptX
                            Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = Hairetsu.stCandiLine(AdRange).CnctLine2.EnPoint.ptY
                            PntCnt = PntCnt + 1
                            Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = Hairetsu.stCandiLine(AdRange).CnctLine2.StPoint.ptX
                            Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = Hairetsu.stCandiLine(AdRange).CnctLine2.StPoint.ptY
                            PntCnt = PntCnt + 1
                            ' Inner vertices are added walking down from UBdInPnt. With UBdInPnt =
                            ' 5, Inum1 = 1 and Inum2 = 4, the first branch adds 3 and 2. With
                            ' Inum1 = 4 and Inum2 = 1, the second branch adds 0 and then 5, going
                            ' from Inum2 around past the top index to just above Inum1.
                            If INum2r > RngIr Then
                                '正順
                                For x = 0 To UBdInPnt
                                    RvsIdx = UBdInPnt - x
                                    If RvsIdx > RngIr And RvsIdx < INum2r Then
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptX
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next x
                            Else
                                '逆順
                                For x = 0 To UBdInPnt
                                    RvsIdx = UBdInPnt - x
                                    If RvsIdx < INum2r Then
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptX
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next x
                                For x = 0 To UBdInPnt
                                    RvsIdx = UBdInPnt - x
                                    If RvsIdx > RngIr Then
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptX = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptX
                                        Hairetsu.stCandiRange(AdRange).Range(2 + PntCnt).ptY = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptY
                                        PntCnt = PntCnt + 1
                                    End If
                                Next x
                            End If
                            ' Trims Range to exactly 2 + PntCnt points; TstDel2 is then its
                            ' last index.
                            ReDim Preserve Hairetsu.stCandiRange(AdRange).Range(1 + PntCnt)
                            TstDel2 = UBound(Hairetsu.stCandiRange(AdRange).Range, 1)
                            Calculation2D.LineBoundary(TstDel2)

                            ' Edge i runs from point i to point i + 1, and edge TstDel2 closes the
                            ' piece back to point 0. These BoundX1..BoundY2 entries are written
                            ' just before the JdgPntInPoly3 tests below, which take only a point.
                            For i = 0 To TstDel2
                                If i <> TstDel2 Then
                                    ptLine1X = Hairetsu.stCandiRange(AdRange).Range(i).ptX
                                    ptLine1Y = Hairetsu.stCandiRange(AdRange).Range(i).ptY
                                    ptLine2X = Hairetsu.stCandiRange(AdRange).Range(i + 1).ptX
                                    ptLine2Y = Hairetsu.stCandiRange(AdRange).Range(i + 1).ptY
                                Else
                                    ptLine1X = Hairetsu.stCandiRange(AdRange).Range(TstDel2).ptX
                                    ptLine1Y = Hairetsu.stCandiRange(AdRange).Range(TstDel2).ptY
                                    ptLine2X = Hairetsu.stCandiRange(AdRange).Range(0).ptX
                                    ptLine2Y = Hairetsu.stCandiRange(AdRange).Range(0).ptY
                                End If
                                Hairetsu.MyCal.BoundX1(i) = ptLine1X
                                Hairetsu.MyCal.BoundY1(i) = ptLine1Y
                                Hairetsu.MyCal.BoundX2(i) = ptLine2X
                                Hairetsu.MyCal.BoundY2(i) = ptLine2Y
                            Next i
                            ' A piece is rejected when JdgPntInPoly3 returns True for any vertex
                            ' of any other inner outline. Columns are read up to this outline's
                            ' UBdInPnt, not each other row's own length.
                            InRange1 = 0
                            For x = 0 To UBdInRng
                                If TstDel <> x Then
                                    For y = 0 To UBdInPnt
                                        ptLine3X = Hairetsu.stPolylineIn(x, y).ptX
                                        ptLine3Y = Hairetsu.stPolylineIn(x, y).ptY
                                        If Hairetsu.MyCal.JdgPntInPoly3(ptLine3X, ptLine3Y) = True Then
                                            InRange1 = 1
                                        End If
                                    Next y
                                End If
                            Next x

                            ' The first passing candidate wins. Its indices and bridges are kept,
                            ' its points become row JNum of stRange1, and the outline is marked as
                            ' carved. The remaining candidates are not tried.
                            If InRange1 = 0 Then
                                RngIr = Hairetsu.stCandiLine(AdRange).Inum1
                                INum2r = Hairetsu.stCandiLine(AdRange).Inum2
                                JNum1r = Hairetsu.stCandiLine(AdRange).Jnum1
                                JNum2r = Hairetsu.stCandiLine(AdRange).Jnum2
                                Hairetsu.CnctLine1 = Hairetsu.stCandiLine(AdRange).CnctLine1
                                Hairetsu.CnctLine2 = Hairetsu.stCandiLine(AdRange).CnctLine2
                                ' Copies all 2 + PntCnt points of the piece into row JNum of
                                ' stRange1.
                                For i = 0 To 2 + PntCnt - 1
                                    Hairetsu.stIrekoRange(Num).stRange1(JNum, i).ptX = Hairetsu.stCandiRange(AdRange).Range(i).ptX
                                    Hairetsu.stIrekoRange(Num).stRange1(JNum, i).ptY = Hairetsu.stCandiRange(AdRange).Range(i).ptY
                                    ' The Contains check keeps the outline listed only once, even
                                    ' though this statement runs for every point.
                                    If LsrPlgLnLst.Contains(TstDel) = False Then LsrPlgLnLst.Add(TstDel)
                                Next i
                                JNum = JNum + 1
                                TstPN = 1
                                Exit For
                            End If

                        Next AdRange
                        ' The attempt fails when there were no candidates, or when every candidate
                        ' contained a vertex of another inner outline. The n loop then stops, and
                        ' the next m retries.
                        If TstPN = 0 Then
                            EndRangeFlg = 1
                            Exit For
                        End If

                        ' stRange2 is rebuilt as the other side of the two bridges. The order is
                        ' inner Inum2, outer Jnum2, the boundary onward from Jnum2 to Jnum1, outer
                        ' Jnum1, inner Inum1, and then the inner vertices back toward Inum2.
                        PntCnt = 0
                        ' A new array is allocated here with room to spare, and it is trimmed once
                        ' it has been filled.
                        ReDim Hairetsu.stIrekoRange(Num).stRange2(UBdInPnt * UBdInPnt + NN * 10 + 100)
                        Hairetsu.stIrekoRange(Num).stRange2(0).ptX = Hairetsu.CnctLine2.StPoint.ptX
                        Hairetsu.stIrekoRange(Num).stRange2(0).ptY = Hairetsu.CnctLine2.StPoint.ptY
                        Hairetsu.stIrekoRange(Num).stRange2(1).ptX = Hairetsu.CnctLine2.EnPoint.ptX
                        Hairetsu.stIrekoRange(Num).stRange2(1).ptY = Hairetsu.CnctLine2.EnPoint.ptY

                        ' This mirrors the piece's boundary walk with the two outer ends swapped.
                        ' With NN = 5, Jnum1 = 1 and Jnum2 = 4, the wrap branch adds 5, then 0 and
                        ' 1. The piece took 2 and 3, so the two lists split the boundary between
                        ' them.
                        If JNum2r < JNum1r Then
                            For CnctRange1 = 0 To NN
                                If CnctRange1 > JNum2r And CnctRange1 < JNum1r Then
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPltLnOt(CnctRange1).ptX
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPltLnOt(CnctRange1).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next
                        Else
                            For CnctRange1 = 0 To NN
                                If CnctRange1 > JNum2r Then
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPltLnOt(CnctRange1).ptX
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPltLnOt(CnctRange1).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next
                            For CnctRange1 = 0 To JNum1r
                                Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = stPltLnOt(CnctRange1).ptX
                                Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = stPltLnOt(CnctRange1).ptY
                                PntCnt = PntCnt + 1
                            Next
                        End If
                        ' The first bridge is also added end first, returning from the boundary to
                        ' inner vertex Inum1.
                        Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = Hairetsu.CnctLine1.EnPoint.ptX
                        Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = Hairetsu.CnctLine1.EnPoint.ptY
                        PntCnt = PntCnt + 1
                        Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = Hairetsu.CnctLine1.StPoint.ptX
                        Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = Hairetsu.CnctLine1.StPoint.ptY
                        PntCnt = PntCnt + 1

                        ' This mirrors the piece's inner walk. With UBdInPnt = 5, Inum1 = 1 and
                        ' Inum2 = 4, the second branch adds 0 and then 5, which are the inner
                        ' vertices the piece did not take.
                        If RngIr > INum2r Then
                            '正順
                            For x = 0 To UBdInPnt
                                RvsIdx = UBdInPnt - x
                                If RvsIdx > INum2r And RvsIdx < RngIr Then
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptX
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next x
                        Else
                            '逆順
                            For x = 0 To UBdInPnt
                                RvsIdx = UBdInPnt - x
                                If RvsIdx < RngIr Then
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptX
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next x
                            For x = 0 To UBdInPnt
                                RvsIdx = UBdInPnt - x
                                If RvsIdx > INum2r Then
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptX = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptX
                                    Hairetsu.stIrekoRange(Num).stRange2(2 + PntCnt).ptY = Hairetsu.stPolylineIn(TstDel, RvsIdx).ptY
                                    PntCnt = PntCnt + 1
                                End If
                            Next x
                        End If
                        ' Trims stRange2 to its 2 + PntCnt points; the next attempt reads its
                        ' upper bound as NN.
                        ReDim Preserve Hairetsu.stIrekoRange(Num).stRange2(1 + PntCnt)

                    End If
                Next n
            End If
        Next m
        ' EndRangeFlg is 1 here in two cases: the last attempt failed, or a retry found that
        ' enough outlines were already counted.
        If EndRangeFlg = 1 Then
            ' The Yes/No prompt shows the attempt number ChrngCnt + 1. Application.Exit returns to
            ' its caller, so the lines below still run and LstFlg becomes False whatever the user
            ' answers.
            errflg = MessageBox.Show("領域が複雑なためパラメーターを変えて再試行します。 " & (ChrngCnt + 1) & "回目", "通知",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Error)
            If errflg <> DialogResult.Yes Then Application.Exit()
            ' A one-point stRange2 discards the partial remainder.
            ReDim Hairetsu.stIrekoRange(Num).stRange2(0)
            LstFlg = False
            Exit Sub
        End If
        ' Reached only when the last attempt did not fail.
        LstFlg = True
    End Sub
    ''' <summary>
    ''' Splits stStrtPoly into triangles by repeatedly cutting off a corner, writing slots 0 to n -
    ''' 3 of Hairetsu.stTriAngle for n points. ChckFlg stays 0 for fewer than three points. It
    ''' returns 1 when the triangle areas add up to the polygon's area within 1.0. It returns -1
    ''' when neither the ordered pass nor the 11 random runs achieve that.
    ''' </summary>
    Public Sub SansyaMain(ByVal stStrtPoly() As Hairetsu.POINT, ByRef ChckFlg As Integer)
        Dim stPltLnOt() As Hairetsu.POINT
        Dim Cndi1X As Double, Cndi1Y As Double, Cndi2X As Double, Cndi2Y As Double, Cndi3X As Double, Cndi3Y As Double
        Dim cndi1R As Double, JNum As Integer, NNum As Integer, LoopFlg As Integer
        Dim strt As Integer, k As Integer
        Dim stTestMenseki As Double, stCutMenseki As Double, stTriMenseki As Double
        Dim PosCndiX As Double, PosCndiY As Double
        Dim CntrX As Double, CntrY As Double
        Dim stTopAry As New List(Of Integer)
        Dim stTopAryLen As New List(Of Integer)
        Dim stTestLnAry() As Hairetsu.POINT, stTestLnAry2() As Hairetsu.POINT
        ' AnsAry is reused as the three-point array for every triangle area.
        Dim AnsAry(2) As Hairetsu.POINT
        Dim AreaOr As Double
        Dim DiffAr As Double
        Dim errflg As DialogResult
        ChckFlg = 0

        ' AreaOr, the area of the whole polygon, is the target that every triangulation is checked
        ' against.
        AreaOr = AreaCal(stStrtPoly)
        'ランダム解析は切り取る前の多角形から始める
        Dim stOrgPoly() As Hairetsu.POINT = stStrtPoly

        ' stOrgPoly keeps the original array. The clipping below replaces stStrtPoly with new
        ' arrays rather than writing into the old one.
        k = UBound(stStrtPoly)

        Dim stTriLn() As Hairetsu.Triangle
        ' With fewer than three points, nothing is written and ChckFlg stays 0.
        If k < 2 Then
            Exit Sub
        Else
            ReDim stTestLnAry2(2)
            ' With more than three points, NNum = k - 2 is the last triangle slot. A pentagon (k =
            ' 4) gets slots 0 to 2: two clipped corners and the final triangle.
            If k > 2 Then
                NNum = k - 2
                ReDim Hairetsu.stTriAngle(NNum)
                ReDim stTriLn(NNum)
                ' Each l clips one corner into slot l. When no corner passes, the polygon is left
                ' unchanged and slot l is not written, so the area check below comes up short.
                For l = 0 To NNum
                    ' This is the area of the polygon as it stands now, before this corner is
                    ' removed.
                    stTestMenseki = AreaCal(stStrtPoly)

                    k = UBound(stStrtPoly)
                    LoopFlg = 1
                    ' stTopAry lists the vertices already tried for this corner, and it is cleared
                    ' for each l.
                    stTopAry.Clear()
                    If k > 2 Then
                        ' Vertices are tried farthest from the origin first, by the largest x² +
                        ' y². stTopAry keeps tried ones from being picked again. LoopFlg = 1 means
                        ' the current try failed and another vertex is needed.
                        For t = 0 To k
                            If LoopFlg = 1 Then
                                LoopFlg = 0
                                ' PosCndiX is reused here as the largest squared distance found so
                                ' far.
                                PosCndiX = 0.0#
                                For i = 0 To k
                                    If stTopAry.Contains(i) = False Then
                                        Cndi1X = stStrtPoly(i).ptX
                                        Cndi1Y = stStrtPoly(i).ptY
                                        cndi1R = Math.Pow(Cndi1X, 2) + Math.Pow(Cndi1Y, 2)
                                        If PosCndiX < cndi1R Then
                                            PosCndiX = cndi1R
                                            strt = i
                                        End If
                                    End If
                                Next i
                                ' The chosen vertex is recorded even if it then fails, so the next
                                ' try picks the next farthest vertex. A vertex exactly at the
                                ' origin never beats PosCndiX's starting value of 0, so it is
                                ' never chosen, and strt keeps its previous value.
                                stTopAry.Add(strt)
                                JNum = 0
                                ' stPltLnOt is the polygon with strt removed. Its area,
                                ' stCutMenseki, is compared with the current area minus the corner
                                ' triangle.
                                ReDim stPltLnOt(k)
                                For i = 0 To k
                                    If i <> strt Then
                                        stPltLnOt(JNum) = stStrtPoly(i)
                                        JNum = JNum + 1
                                    End If
                                Next i

                                ' Removing one vertex leaves k points, so the upper bound becomes
                                ' k - 1.
                                ReDim Preserve stPltLnOt(JNum - 1)
                                stCutMenseki = Math.Abs(AreaCal(stPltLnOt))

                                ' The three branches differ only in how strt's neighbours are
                                ' found. Index 0 takes k as its previous vertex, and index k takes
                                ' 0 as its next.
                                If strt = 0 Then
                                    Cndi1X = stStrtPoly(k).ptX
                                    Cndi1Y = stStrtPoly(k).ptY
                                    Cndi2X = stStrtPoly(0).ptX
                                    Cndi2Y = stStrtPoly(0).ptY
                                    Cndi3X = stStrtPoly(1).ptX
                                    Cndi3Y = stStrtPoly(1).ptY
                                    CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                    CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                    AnsAry(0).ptX = Cndi1X
                                    AnsAry(0).ptY = Cndi1Y
                                    AnsAry(1).ptX = Cndi2X
                                    AnsAry(1).ptY = Cndi2Y
                                    AnsAry(2).ptX = Cndi3X
                                    AnsAry(2).ptY = Cndi3Y
                                    stTriMenseki = AreaCal(AnsAry)
                                    ' For a convex corner, removing the vertex takes away exactly
                                    ' the triangle, so the difference is near 0. For a reflex
                                    ' corner, removal adds the triangle's area instead, which
                                    ' leaves a gap of twice that area. A corner whose triangle has
                                    ' area 3 gives |(A + 3) - (A - 3)| = 6, far above 0.1.
                                    If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                        ' Each other vertex must be separated from the triangle's
                                        ' centroid by one of the triangle's edges. A vertex for
                                        ' which none of the three JdgLineIntSec2 calls returns True
                                        ' lies inside the triangle, and the cut is rejected. The
                                        ' touching-inclusive test keeps a good corner when the
                                        ' segment to a vertex passes exactly through a corner.
                                        For i = 0 To k
                                            If i <> 0 And i <> k And i <> 1 Then
                                                PosCndiX = stStrtPoly(i).ptX
                                                PosCndiY = stStrtPoly(i).ptY
                                                JNum = 0
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                    JNum = 1
                                                End If
                                                If JNum = 0 Then
                                                    LoopFlg = 1
                                                End If
                                            End If
                                        Next

                                        ' The triangle is stored with the clipped vertex as TopPnt
                                        ' and its two neighbours as the base points.
                                        If LoopFlg = 0 Then
                                            Hairetsu.stTriAngle(l).TopPnt = stStrtPoly(0)
                                            Hairetsu.stTriAngle(l).BasePntA = stStrtPoly(k)
                                            Hairetsu.stTriAngle(l).BasePntB = stStrtPoly(1)
                                        End If
                                    Else
                                        ' A failed area test asks for another vertex.
                                        LoopFlg = 1
                                    End If
                                ElseIf strt = k Then
                                    Cndi1X = stStrtPoly(k - 1).ptX
                                    Cndi1Y = stStrtPoly(k - 1).ptY
                                    Cndi2X = stStrtPoly(k).ptX
                                    Cndi2Y = stStrtPoly(k).ptY
                                    Cndi3X = stStrtPoly(0).ptX
                                    Cndi3Y = stStrtPoly(0).ptY
                                    CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                    CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                    AnsAry(0).ptX = Cndi1X
                                    AnsAry(0).ptY = Cndi1Y
                                    AnsAry(1).ptX = Cndi2X
                                    AnsAry(1).ptY = Cndi2Y
                                    AnsAry(2).ptX = Cndi3X
                                    AnsAry(2).ptY = Cndi3Y
                                    stTriMenseki = AreaCal(AnsAry)
                                    If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                        For i = 0 To k
                                            If i <> k - 1 And i <> k And i <> 0 Then
                                                PosCndiX = stStrtPoly(i).ptX
                                                PosCndiY = stStrtPoly(i).ptY
                                                JNum = 0
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                    JNum = 1
                                                End If
                                                If JNum = 0 Then
                                                    LoopFlg = 1
                                                End If
                                            End If
                                        Next
                                        If LoopFlg = 0 Then
                                            Hairetsu.stTriAngle(l).TopPnt = stStrtPoly(k)
                                            Hairetsu.stTriAngle(l).BasePntA = stStrtPoly(k - 1)
                                            Hairetsu.stTriAngle(l).BasePntB = stStrtPoly(0)
                                        End If
                                    Else
                                        LoopFlg = 1
                                    End If
                                Else
                                    Cndi1X = stStrtPoly(strt - 1).ptX
                                    Cndi1Y = stStrtPoly(strt - 1).ptY
                                    Cndi2X = stStrtPoly(strt).ptX
                                    Cndi2Y = stStrtPoly(strt).ptY
                                    Cndi3X = stStrtPoly(strt + 1).ptX
                                    Cndi3Y = stStrtPoly(strt + 1).ptY
                                    CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                    CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                    AnsAry(0).ptX = Cndi1X
                                    AnsAry(0).ptY = Cndi1Y
                                    AnsAry(1).ptX = Cndi2X
                                    AnsAry(1).ptY = Cndi2Y
                                    AnsAry(2).ptX = Cndi3X
                                    AnsAry(2).ptY = Cndi3Y
                                    stTriMenseki = AreaCal(AnsAry)
                                    If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                        For i = 0 To k
                                            If i <> strt - 1 And i <> strt And i <> strt + 1 Then
                                                PosCndiX = stStrtPoly(i).ptX
                                                PosCndiY = stStrtPoly(i).ptY
                                                JNum = 0
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                    JNum = 1
                                                End If
                                                If JNum = 0 Then
                                                    LoopFlg = 1
                                                End If
                                            End If
                                        Next
                                        If LoopFlg = 0 Then
                                            Hairetsu.stTriAngle(l).TopPnt = stStrtPoly(strt)
                                            Hairetsu.stTriAngle(l).BasePntA = stStrtPoly(strt - 1)
                                            Hairetsu.stTriAngle(l).BasePntB = stStrtPoly(strt + 1)
                                        End If
                                    Else
                                        LoopFlg = 1
                                    End If
                                End If
                            End If
                        Next
                        ' A second, identical search runs while LoopFlg is still 1, giving up to k
                        ' + 1 more tries. stTopAry is not cleared between the two loops, so only
                        ' untried vertices can be newly chosen.
                        For t = 0 To k
                            If LoopFlg = 1 Then
                                LoopFlg = 0
                                PosCndiX = 0.0#
                                For i = 0 To k
                                    If stTopAry.Contains(i) = False Then
                                        Cndi1X = stStrtPoly(i).ptX
                                        Cndi1Y = stStrtPoly(i).ptY
                                        cndi1R = Math.Pow(Cndi1X, 2) + Math.Pow(Cndi1Y, 2)
                                        If PosCndiX < cndi1R Then
                                            PosCndiX = cndi1R
                                            strt = i
                                        End If
                                    End If
                                Next i
                                stTopAry.Add(strt)
                                JNum = 0
                                ReDim stPltLnOt(k)
                                For i = 0 To k
                                    If i <> strt Then
                                        stPltLnOt(JNum) = stStrtPoly(i)
                                        JNum = JNum + 1
                                    End If
                                Next i
                                ReDim Preserve stPltLnOt(JNum - 1)
                                stCutMenseki = Math.Abs(AreaCal(stPltLnOt))

                                If strt = 0 Then
                                    Cndi1X = stStrtPoly(k).ptX
                                    Cndi1Y = stStrtPoly(k).ptY
                                    Cndi2X = stStrtPoly(0).ptX
                                    Cndi2Y = stStrtPoly(0).ptY
                                    Cndi3X = stStrtPoly(1).ptX
                                    Cndi3Y = stStrtPoly(1).ptY
                                    CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                    CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                    AnsAry(0).ptX = Cndi1X
                                    AnsAry(0).ptY = Cndi1Y
                                    AnsAry(1).ptX = Cndi2X
                                    AnsAry(1).ptY = Cndi2Y
                                    AnsAry(2).ptX = Cndi3X
                                    AnsAry(2).ptY = Cndi3Y
                                    stTriMenseki = AreaCal(AnsAry)
                                    If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                        For i = 0 To k
                                            If i <> 0 And i <> k And i <> 1 Then
                                                PosCndiX = stStrtPoly(i).ptX
                                                PosCndiY = stStrtPoly(i).ptY
                                                JNum = 0
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                    JNum = 1
                                                End If
                                                If JNum = 0 Then
                                                    LoopFlg = 1
                                                End If
                                            End If
                                        Next
                                        If LoopFlg = 0 Then
                                            Hairetsu.stTriAngle(l).TopPnt = stStrtPoly(0)
                                            Hairetsu.stTriAngle(l).BasePntA = stStrtPoly(k)
                                            Hairetsu.stTriAngle(l).BasePntB = stStrtPoly(1)
                                        End If
                                    Else
                                        LoopFlg = 1
                                    End If
                                ElseIf strt = k Then
                                    Cndi1X = stStrtPoly(k - 1).ptX
                                    Cndi1Y = stStrtPoly(k - 1).ptY
                                    Cndi2X = stStrtPoly(k).ptX
                                    Cndi2Y = stStrtPoly(k).ptY
                                    Cndi3X = stStrtPoly(0).ptX
                                    Cndi3Y = stStrtPoly(0).ptY
                                    CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                    CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                    AnsAry(0).ptX = Cndi1X
                                    AnsAry(0).ptY = Cndi1Y
                                    AnsAry(1).ptX = Cndi2X
                                    AnsAry(1).ptY = Cndi2Y
                                    AnsAry(2).ptX = Cndi3X
                                    AnsAry(2).ptY = Cndi3Y
                                    stTriMenseki = AreaCal(AnsAry)
                                    If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                        For i = 0 To k
                                            If i <> k - 1 And i <> k And i <> 0 Then
                                                PosCndiX = stStrtPoly(i).ptX
                                                PosCndiY = stStrtPoly(i).ptY
                                                JNum = 0
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                    JNum = 1
                                                End If
                                                If JNum = 0 Then
                                                    LoopFlg = 1
                                                End If
                                            End If
                                        Next
                                        If LoopFlg = 0 Then
                                            Hairetsu.stTriAngle(l).TopPnt = stStrtPoly(k)
                                            Hairetsu.stTriAngle(l).BasePntA = stStrtPoly(k - 1)
                                            Hairetsu.stTriAngle(l).BasePntB = stStrtPoly(0)
                                        End If
                                    Else
                                        LoopFlg = 1
                                    End If
                                Else
                                    Cndi1X = stStrtPoly(strt - 1).ptX
                                    Cndi1Y = stStrtPoly(strt - 1).ptY
                                    Cndi2X = stStrtPoly(strt).ptX
                                    Cndi2Y = stStrtPoly(strt).ptY
                                    Cndi3X = stStrtPoly(strt + 1).ptX
                                    Cndi3Y = stStrtPoly(strt + 1).ptY
                                    CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                    CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                    AnsAry(0).ptX = Cndi1X
                                    AnsAry(0).ptY = Cndi1Y
                                    AnsAry(1).ptX = Cndi2X
                                    AnsAry(1).ptY = Cndi2Y
                                    AnsAry(2).ptX = Cndi3X
                                    AnsAry(2).ptY = Cndi3Y
                                    stTriMenseki = AreaCal(AnsAry)
                                    If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                        For i = 0 To k
                                            If i <> strt - 1 And i <> strt And i <> strt + 1 Then
                                                PosCndiX = stStrtPoly(i).ptX
                                                PosCndiY = stStrtPoly(i).ptY
                                                JNum = 0
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                    JNum = 1
                                                End If
                                                If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                    JNum = 1
                                                End If
                                                If JNum = 0 Then
                                                    LoopFlg = 1
                                                End If
                                            End If
                                        Next
                                        If LoopFlg = 0 Then
                                            Hairetsu.stTriAngle(l).TopPnt = stStrtPoly(strt)
                                            Hairetsu.stTriAngle(l).BasePntA = stStrtPoly(strt - 1)
                                            Hairetsu.stTriAngle(l).BasePntB = stStrtPoly(strt + 1)
                                        End If
                                    Else
                                        LoopFlg = 1
                                    End If
                                End If
                            End If
                        Next

                        ' Only a successful clip shrinks the polygon. The new array leaves out
                        ' strt and replaces stStrtPoly for the next l.
                        If LoopFlg = 0 Then
                            ReDim stTestLnAry(k - 1)
                            JNum = 0
                            For i = 0 To k
                                If i <> strt Then
                                    stTestLnAry(JNum) = stStrtPoly(i)
                                    JNum = JNum + 1
                                End If
                            Next i
                            ReDim Preserve stTestLnAry(JNum - 1)
                            stStrtPoly = stTestLnAry
                        End If
                    Else
                        ' When three points are left they form the last triangle, which fills slot
                        ' NNum.
                        Hairetsu.stTriAngle(NNum).TopPnt = stStrtPoly(0)
                        Hairetsu.stTriAngle(NNum).BasePntA = stStrtPoly(1)
                        Hairetsu.stTriAngle(NNum).BasePntB = stStrtPoly(2)
                    End If

                Next l

            Else
                ' A triangle input is its own single triangle, stored in slot 0.
                ReDim Hairetsu.stTriAngle(0)
                ReDim stTriLn(0)
                Hairetsu.stTriAngle(0).TopPnt = stStrtPoly(0)
                Hairetsu.stTriAngle(0).BasePntA = stStrtPoly(1)
                Hairetsu.stTriAngle(0).BasePntB = stStrtPoly(2)
            End If

            ' The areas of all slots are summed and compared with AreaOr, and a gap below 1.0
            ' counts as complete. With AreaOr = 100 and triangles of 60 and 39.5, the gap is 0.5
            ' and ChckFlg becomes 1.
            If (Not Hairetsu.stTriAngle Is Nothing) Then

                NNum = UBound(Hairetsu.stTriAngle)
                For strt = 0 To NNum
                    AnsAry(0) = Hairetsu.stTriAngle(strt).TopPnt
                    AnsAry(1) = Hairetsu.stTriAngle(strt).BasePntA
                    AnsAry(2) = Hairetsu.stTriAngle(strt).BasePntB
                    stTriMenseki = AreaCal(AnsAry)
                    ' DiffAr starts at its default of 0 here. The random phase resets it before
                    ' each of its own sums.
                    DiffAr = DiffAr + stTriMenseki
                Next strt
                If Math.Abs(AreaOr - DiffAr) < 1.0# Then
                    ChckFlg = 1
                Else
                    ChckFlg = -1
                End If
            End If
            If ChckFlg = -1 Then
                ' The random phase makes 11 runs. Each run is a full triangulation using a seeded
                ' random vertex order.
                MessageBox.Show("ランダム解析を行います。" & vbNewLine & "時間がかかる場合があります。", "通知")
                ' BestDst holds the score of the run last copied into stTriAngle. It is an
                ' Integer, so the score is rounded when it is stored.
                Dim BestDst As Integer = 1
                Dim MinDst As Double
                Dim stTestAry() As Hairetsu.POINT
                For i1 = 0 To 10
                    '実行ごとに種を変え、11回が同じ角を選ばないように
                    Dim rand As New System.Random(10000 + i1)
                    ' MinDst is reset to a large value for each run, so the first clipped triangle
                    ' sets it.
                    MinDst = 1000000
                    ' Each run replaces all triangles, so it starts from the whole polygon, not from
                    ' what the first phase left.
                    stTestAry = stOrgPoly
                    For l = 0 To NNum
                        ' Each run clips into stTriLn, not stTriAngle. stTriLn is not cleared
                        ' between runs, so a slot that a run fails to fill keeps whatever an
                        ' earlier run put there.
                        stTestMenseki = AreaCal(stTestAry)
                        k = UBound(stTestAry)
                        LoopFlg = 1
                        stTopAry.Clear()
                        If k > 2 Then
                            ' Allows up to 1001 tries per corner. LoopFlg = 1 means the current
                            ' try failed.
                            For t = 0 To 1000
                                If LoopFlg = 1 Then
                                    LoopFlg = 0
                                    strt = -1
                                    ' Up to 100 draws look for a vertex not tried yet. If all of
                                    ' them fail, vertex 1 is used even if it was tried before.
                                    For r = 0 To 99
                                        ' rand.Next(k + 1) draws an index from 0 to k of the
                                        ' current polygon.
                                        Dim rnd As Integer = rand.Next(k + 1)
                                        If stTopAry.Contains(rnd) = False Then
                                            strt = rnd
                                            Exit For
                                        End If
                                    Next
                                    If strt = -1 Then strt = 1
                                    stTopAry.Add(strt)
                                    JNum = 0
                                    ReDim stPltLnOt(k)
                                    For i = 0 To k
                                        If i <> strt Then
                                            stPltLnOt(JNum) = stTestAry(i)
                                            JNum = JNum + 1
                                        End If
                                    Next i
                                    ReDim Preserve stPltLnOt(JNum - 1)
                                    stCutMenseki = Math.Abs(AreaCal(stPltLnOt))

                                    If strt = 0 Then
                                        Cndi1X = stTestAry(k).ptX
                                        Cndi1Y = stTestAry(k).ptY
                                        Cndi2X = stTestAry(0).ptX
                                        Cndi2Y = stTestAry(0).ptY
                                        Cndi3X = stTestAry(1).ptX
                                        Cndi3Y = stTestAry(1).ptY
                                        CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                        CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                        AnsAry(0).ptX = Cndi1X
                                        AnsAry(0).ptY = Cndi1Y
                                        AnsAry(1).ptX = Cndi2X
                                        AnsAry(1).ptY = Cndi2Y
                                        AnsAry(2).ptX = Cndi3X
                                        AnsAry(2).ptY = Cndi3Y
                                        stTriMenseki = AreaCal(AnsAry)
                                        ' Applies the same area and containment tests as the
                                        ' ordered phase, this time to stTestAry.
                                        If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                            For i = 0 To k
                                                If i <> 0 And i <> k And i <> 1 Then
                                                    PosCndiX = stTestAry(i).ptX
                                                    PosCndiY = stTestAry(i).ptY
                                                    JNum = 0
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If JNum = 0 Then
                                                        LoopFlg = 1
                                                    End If
                                                End If
                                            Next

                                            If LoopFlg = 0 Then
                                                stTriLn(l).TopPnt = stTestAry(0)
                                                stTriLn(l).BasePntA = stTestAry(k)
                                                stTriLn(l).BasePntB = stTestAry(1)
                                            End If
                                        Else
                                            LoopFlg = 1
                                        End If
                                    ElseIf strt = k Then
                                        Cndi1X = stTestAry(k - 1).ptX
                                        Cndi1Y = stTestAry(k - 1).ptY
                                        Cndi2X = stTestAry(k).ptX
                                        Cndi2Y = stTestAry(k).ptY
                                        Cndi3X = stTestAry(0).ptX
                                        Cndi3Y = stTestAry(0).ptY
                                        CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                        CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                        AnsAry(0).ptX = Cndi1X
                                        AnsAry(0).ptY = Cndi1Y
                                        AnsAry(1).ptX = Cndi2X
                                        AnsAry(1).ptY = Cndi2Y
                                        AnsAry(2).ptX = Cndi3X
                                        AnsAry(2).ptY = Cndi3Y
                                        stTriMenseki = AreaCal(AnsAry)
                                        If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                            For i = 0 To k
                                                If i <> k - 1 And i <> k And i <> 0 Then
                                                    PosCndiX = stTestAry(i).ptX
                                                    PosCndiY = stTestAry(i).ptY
                                                    JNum = 0
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If JNum = 0 Then
                                                        LoopFlg = 1
                                                    End If
                                                End If
                                            Next
                                            If LoopFlg = 0 Then
                                                stTriLn(l).TopPnt = stTestAry(k)
                                                stTriLn(l).BasePntA = stTestAry(k - 1)
                                                stTriLn(l).BasePntB = stTestAry(0)
                                            End If
                                        Else
                                            LoopFlg = 1
                                        End If
                                    Else
                                        Cndi1X = stTestAry(strt - 1).ptX
                                        Cndi1Y = stTestAry(strt - 1).ptY
                                        Cndi2X = stTestAry(strt).ptX
                                        Cndi2Y = stTestAry(strt).ptY
                                        Cndi3X = stTestAry(strt + 1).ptX
                                        Cndi3Y = stTestAry(strt + 1).ptY
                                        CntrX = (Cndi1X + Cndi2X + Cndi3X) / 3.0#
                                        CntrY = (Cndi1Y + Cndi2Y + Cndi3Y) / 3.0#
                                        AnsAry(0).ptX = Cndi1X
                                        AnsAry(0).ptY = Cndi1Y
                                        AnsAry(1).ptX = Cndi2X
                                        AnsAry(1).ptY = Cndi2Y
                                        AnsAry(2).ptX = Cndi3X
                                        AnsAry(2).ptY = Cndi3Y
                                        stTriMenseki = AreaCal(AnsAry)
                                        If Math.Abs(stCutMenseki - (stTestMenseki - stTriMenseki)) < 0.1 Then
                                            For i = 0 To k
                                                If i <> strt - 1 And i <> strt And i <> strt + 1 Then
                                                    PosCndiX = stTestAry(i).ptX
                                                    PosCndiY = stTestAry(i).ptY
                                                    JNum = 0
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi1X, Cndi1Y, Cndi2X, Cndi2Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If Hairetsu.MyCal.JdgLineIntSec2(CntrX, CntrY, PosCndiX, PosCndiY, Cndi3X, Cndi3Y, Cndi1X, Cndi1Y) = True Then
                                                        JNum = 1
                                                    End If
                                                    If JNum = 0 Then
                                                        LoopFlg = 1
                                                    End If
                                                End If
                                            Next
                                            If LoopFlg = 0 Then
                                                stTriLn(l).TopPnt = stTestAry(strt)
                                                stTriLn(l).BasePntA = stTestAry(strt - 1)
                                                stTriLn(l).BasePntB = stTestAry(strt + 1)
                                            End If
                                        Else
                                            LoopFlg = 1
                                        End If
                                    End If
                                End If
                            Next
                            ' A successful clip shrinks stTestAry, and the new triangle is scored.
                            If LoopFlg = 0 Then
                                ReDim stTestLnAry(k - 1)
                                JNum = 0
                                For i = 0 To k
                                    If i <> strt Then
                                        stTestLnAry(JNum) = stTestAry(i)
                                        JNum = JNum + 1
                                    End If
                                Next i
                                ReDim Preserve stTestLnAry(JNum - 1)
                                stTestAry = stTestLnAry

                                Cndi1X = stTriLn(l).TopPnt.ptX
                                Cndi1Y = stTriLn(l).TopPnt.ptY
                                Cndi2X = stTriLn(l).BasePntA.ptX
                                Cndi2Y = stTriLn(l).BasePntA.ptY
                                Cndi3X = stTriLn(l).BasePntB.ptX
                                Cndi3Y = stTriLn(l).BasePntB.ptY

                                'ぐちゃぐちゃが無いかをチェック
                                Dim TriDst As Double = Hairetsu.MyCal.LineSegDst(Cndi1X, Cndi1Y, Cndi2X, Cndi2Y, Cndi3X, Cndi3Y)

                                ' MinDst ends as the smallest LineSegDst value among the triangles
                                ' cut in this run.
                                If MinDst > TriDst Then MinDst = TriDst
                            End If
                        Else
                            ' The last three points fill slot NNum of stTriLn.
                            stTriLn(NNum).TopPnt = stTestAry(0)
                            stTriLn(NNum).BasePntA = stTestAry(1)
                            stTriLn(NNum).BasePntB = stTestAry(2)
                        End If
                    Next l
                    ' BestDst starts at 1, so a run must score above 1 to be copied. It stores
                    ' the CInt-rounded value (half to even), so a run scoring 2.3 still replaces
                    ' an earlier 2.4, which was stored as 2.
                    If BestDst < MinDst Then
                        ' The copy overwrites every slot of stTriAngle with this run's triangles.
                        BestDst = CInt(MinDst)
                        For strt = 0 To NNum
                            Hairetsu.stTriAngle(strt).TopPnt.ptX = stTriLn(strt).TopPnt.ptX
                            Hairetsu.stTriAngle(strt).TopPnt.ptY = stTriLn(strt).TopPnt.ptY
                            Hairetsu.stTriAngle(strt).BasePntA.ptX = stTriLn(strt).BasePntA.ptX
                            Hairetsu.stTriAngle(strt).BasePntA.ptY = stTriLn(strt).BasePntA.ptY
                            Hairetsu.stTriAngle(strt).BasePntB.ptX = stTriLn(strt).BasePntB.ptX
                            Hairetsu.stTriAngle(strt).BasePntB.ptY = stTriLn(strt).BasePntB.ptY
                        Next strt
                    End If

                    ' The area test runs after every run, whether or not that run was copied. The
                    ' first run that makes stTriAngle add up within 1.0 sets ChckFlg to 1 and ends
                    ' the random phase.
                    If (Not Hairetsu.stTriAngle Is Nothing) Then
                        NNum = UBound(Hairetsu.stTriAngle)
                        DiffAr = 0
                        For strt = 0 To NNum
                            AnsAry(0) = Hairetsu.stTriAngle(strt).TopPnt
                            AnsAry(1) = Hairetsu.stTriAngle(strt).BasePntA
                            AnsAry(2) = Hairetsu.stTriAngle(strt).BasePntB
                            stTriMenseki = AreaCal(AnsAry)
                            DiffAr = DiffAr + stTriMenseki
                        Next strt
                        If Math.Abs(AreaOr - DiffAr) < 1.0# Then
                            ChckFlg = 1
                            Exit For
                        Else
                            ChckFlg = -1
                        End If
                    End If
                Next i1
            End If
            ' A failed random phase asks the user, as SolidMake does; any answer but Yes asks the
            ' application to exit.
            If ChckFlg = -1 Then
                errflg = MessageBox.Show("領域を三角形に分割できませんでした。処理を続けますか？", "通知",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                If errflg <> DialogResult.Yes Then Application.Exit()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Merges collinear runs in Hairetsu.stChckLine and offsets every edge by 100 with
    ''' MyCal.VecParaMoveRight. It then rejoins neighbouring edges at their new corners and compares
    ''' the two areas. Returns True when the offset outline has a non-zero area smaller than the
    ''' original, meaning the offset shrank it. stChckLine itself is compacted in place.
    ''' </summary>
    Public Function ChckLine() As Boolean
        Dim i As Integer, i2 As Integer, GyouCnt As Integer, Rtn As Integer, j As Integer
        Dim chkptX As Double = 0, chkptY As Double = 0, chkptX2 As Double = 0, chkptY2 As Double = 0
        Dim oncptX As Double = 0, oncptY As Double = 0, oncptX2 As Double = 0, oncptY2 As Double = 0
        Dim bckx1 As Double, bcky1 As Double, bckx2 As Double, bcky2 As Double
        Dim aryX(0) As Double, aryY(0) As Double, LineRAft As Object
        ' DstLn is the offset distance for the test. Only the comparison of the two areas is used;
        ' the offset outline is not kept.
        Dim DstLn As Single = 100
        Dim LnChkNum As Integer, LineXn As Object
        Dim serchPnt As Integer, CnctDelNum As Integer, LineYn As Integer
        Dim Areaup As Double, AreaDw As Double
        Dim stLnCnvt As Hairetsu.LineType

        GyouCnt = 0
        ' Runs 21 merging passes. Each pass can join a segment with one neighbour, so a run of
        ' several collinear segments needs several passes.
        Do
            ' LnChkNum is read from the array only on the first pass. Later passes use the count
            ' left by the previous pass.
            If GyouCnt = 0 Then
                LnChkNum = UBound(Hairetsu.stChckLine.X1, 1)
            End If
            serchPnt = 0
            For i = 0 To LnChkNum
                oncptX = Hairetsu.stChckLine.X1(i)
                oncptY = Hairetsu.stChckLine.Y1(i)
                oncptX2 = Hairetsu.stChckLine.X2(i)
                oncptY2 = Hairetsu.stChckLine.Y2(i)
                Rtn = 0
                ' Only the first j for which JdgLineIncruding returns True is examined, because
                ' both outcomes end the j loop. If both JdgLineSegPointL tests also return True,
                ' one segment from i's start to j's end replaces the pair.
                For j = 0 To LnChkNum
                    chkptX = Hairetsu.stChckLine.X1(j)
                    chkptY = Hairetsu.stChckLine.Y1(j)
                    chkptX2 = Hairetsu.stChckLine.X2(j)
                    chkptY2 = Hairetsu.stChckLine.Y2(j)
                    If i <> j And Hairetsu.MyCal.JdgLineIncruding(oncptX, oncptY, oncptX2, oncptY2, chkptX, chkptY, chkptX2, chkptY2) = True Then
                        If (Hairetsu.MyCal.JdgLineSegPointL(oncptX2, oncptY2, chkptX, chkptY, chkptX2, chkptY2) = True And Hairetsu.MyCal.JdgLineSegPointL(chkptX, chkptY, oncptX, oncptY, oncptX2, oncptY2) = True) Then
                            Rtn = 1
                            ' Results are written back at serchPnt, which never exceeds i, so the
                            ' array is compacted in place.
                            Hairetsu.stChckLine.X1(serchPnt) = oncptX
                            Hairetsu.stChckLine.Y1(serchPnt) = oncptY
                            Hairetsu.stChckLine.X2(serchPnt) = chkptX2
                            Hairetsu.stChckLine.Y2(serchPnt) = chkptY2
                            serchPnt = serchPnt + 1
                            ' Changing the For variable inside the loop takes effect at the next
                            ' Next, so the following segment is skipped.
                            If i < LnChkNum Then
                                i = i + 1
                            End If
                            Exit For
                        End If
                        Exit For
                    End If
                Next j
                If Rtn = 0 Then
                    Hairetsu.stChckLine.X1(serchPnt) = oncptX
                    Hairetsu.stChckLine.Y1(serchPnt) = oncptY
                    Hairetsu.stChckLine.X2(serchPnt) = oncptX2
                    Hairetsu.stChckLine.Y2(serchPnt) = oncptY2
                    serchPnt = serchPnt + 1
                End If
            Next i
            ' The four coordinate arrays are cut down to the merged count.
            ReDim Preserve Hairetsu.stChckLine.X1(serchPnt - 1)
            ReDim Preserve Hairetsu.stChckLine.Y1(serchPnt - 1)
            ReDim Preserve Hairetsu.stChckLine.X2(serchPnt - 1)
            ReDim Preserve Hairetsu.stChckLine.Y2(serchPnt - 1)
            LnChkNum = serchPnt - 1
            GyouCnt = GyouCnt + 1
        Loop Until GyouCnt > 20
        ' The wrap-around pair, the last segment and the first, is checked once after the passes.
        ' On a match, the last segment's end is set to the first segment's start point.
        oncptX = Hairetsu.stChckLine.X1(LnChkNum)
        oncptY = Hairetsu.stChckLine.Y1(LnChkNum)
        oncptX2 = Hairetsu.stChckLine.X2(LnChkNum)
        oncptY2 = Hairetsu.stChckLine.Y2(LnChkNum)
        chkptX = Hairetsu.stChckLine.X1(0)
        chkptY = Hairetsu.stChckLine.Y1(0)
        chkptX2 = Hairetsu.stChckLine.X2(0)
        chkptY2 = Hairetsu.stChckLine.Y2(0)
        If i <> j And Hairetsu.MyCal.JdgLineIncruding(oncptX, oncptY, oncptX2, oncptY2, chkptX, chkptY, chkptX2, chkptY2) = True Then
            If (Hairetsu.MyCal.JdgLineSegPointL(oncptX2, oncptY2, chkptX, chkptY, chkptX2, chkptY2) = True And Hairetsu.MyCal.JdgLineSegPointL(chkptX, chkptY, oncptX, oncptY, oncptX2, oncptY2) = True) Then
                Hairetsu.stChckLine.X1(LnChkNum) = oncptX
                Hairetsu.stChckLine.Y1(LnChkNum) = oncptY
                Hairetsu.stChckLine.X2(LnChkNum) = chkptX
                Hairetsu.stChckLine.Y2(LnChkNum) = chkptY
            End If
        End If
        ' From here, LnChkNum means the segment count rather than the last index. The offset
        ' arrays get twice that many slots, and only the first LnChkNum of them are filled.
        LnChkNum = serchPnt
        ReDim aryX(3)
        ReDim aryY(3)
        stLnCnvt.X1 = New Double(LnChkNum * 2 - 1) {}
        stLnCnvt.Y1 = New Double(LnChkNum * 2 - 1) {}
        stLnCnvt.X2 = New Double(LnChkNum * 2 - 1) {}
        stLnCnvt.Y2 = New Double(LnChkNum * 2 - 1) {}
        ' Areaup uses the segment start points and is divided by 1,000,000. AreaDw is scaled the
        ' same way, so the comparison between them is unaffected.
        Areaup = Math.Abs(AreaCalC(Hairetsu.stChckLine, serchPnt - 1) / 1000000.0#)

        ' For each pair of neighbouring edges, i - 1 and i, with the last pairing with 0, both
        ' edges are offset. Their new shared corner becomes the end of edge i - 1 and the start of
        ' edge i. If the offset ends already meet within 0.001, that point is used. Otherwise
        ' LineIntSecL gives the corner.
        For i = 1 To LnChkNum
            bckx1 = Hairetsu.stChckLine.X1(i - 1)
            bcky1 = Hairetsu.stChckLine.Y1(i - 1)
            bckx2 = Hairetsu.stChckLine.X2(i - 1)
            bcky2 = Hairetsu.stChckLine.Y2(i - 1)
            i2 = 0
            ' VecParaMoveRight yields four values, read in order as start x, start y, end x and
            ' end y of the offset edge.
            For Each LineRAft In Hairetsu.MyCal.VecParaMoveRight(bckx1, bcky1, bckx2, bcky2, DstLn)
                aryX(i2) = LineRAft
                i2 = i2 + 1
            Next LineRAft
            bckx1 = aryX(0)
            bcky1 = aryX(1)
            chkptX = aryX(2)
            chkptY = aryX(3)
            If i <> LnChkNum Then
                oncptX = Hairetsu.stChckLine.X1(i)
                oncptY = Hairetsu.stChckLine.Y1(i)
                oncptX2 = Hairetsu.stChckLine.X2(i)
                oncptY2 = Hairetsu.stChckLine.Y2(i)
                GyouCnt = 0
                ReDim aryX(3)
                For Each LineXn In Hairetsu.MyCal.VecParaMoveRight(oncptX, oncptY, oncptX2, oncptY2, DstLn)
                    aryX(GyouCnt) = LineXn
                    GyouCnt = GyouCnt + 1
                Next LineXn
                oncptX = aryX(0)
                oncptY = aryX(1)
                oncptX2 = aryX(2)
                oncptY2 = aryX(3)
                If Math.Abs(chkptX - oncptX) < 0.001 And Math.Abs(chkptY - oncptY) < 0.001 Then
                    stLnCnvt.X2(i - 1) = chkptX
                    stLnCnvt.Y2(i - 1) = chkptY
                    stLnCnvt.X1(i) = chkptX
                    stLnCnvt.Y1(i) = chkptY
                Else
                    j = 0
                    For Each LineXn In Hairetsu.MyCal.LineIntSecL(bckx1, bcky1, chkptX, chkptY, oncptX, oncptY, oncptX2, oncptY2)
                        aryY(j) = LineXn
                        j = j + 1
                    Next LineXn
                    stLnCnvt.X2(i - 1) = aryY(0)
                    stLnCnvt.Y2(i - 1) = aryY(1)
                    stLnCnvt.X1(i) = aryY(0)
                    stLnCnvt.Y1(i) = aryY(1)
                End If
            ElseIf i = LnChkNum Then
                '最後の辺の次は辺0
                oncptX = Hairetsu.stChckLine.X1(0)
                oncptY = Hairetsu.stChckLine.Y1(0)
                oncptX2 = Hairetsu.stChckLine.X2(0)
                oncptY2 = Hairetsu.stChckLine.Y2(0)
                GyouCnt = 0
                ReDim aryX(3)
                For Each LineXn In Hairetsu.MyCal.VecParaMoveRight(oncptX, oncptY, oncptX2, oncptY2, DstLn)
                    aryX(GyouCnt) = LineXn
                    GyouCnt = GyouCnt + 1
                Next LineXn
                oncptX = aryX(0)
                oncptY = aryX(1)
                oncptX2 = aryX(2)
                oncptY2 = aryX(3)
                If Math.Abs(chkptX - oncptX) < 0.001 And Math.Abs(chkptY - oncptY) < 0.001 Then
                    stLnCnvt.X2(i - 1) = chkptX
                    stLnCnvt.Y2(i - 1) = chkptY
                    stLnCnvt.X1(0) = chkptX
                    stLnCnvt.Y1(0) = chkptY
                Else
                    j = 0
                    For Each LineXn In Hairetsu.MyCal.LineIntSecL(bckx1, bcky1, chkptX, chkptY, oncptX, oncptY, oncptX2, oncptY2)
                        aryY(j) = LineXn
                        j = j + 1
                    Next LineXn
                    stLnCnvt.X2(i - 1) = aryY(0)
                    stLnCnvt.Y2(i - 1) = aryY(1)
                    stLnCnvt.X1(0) = aryY(0)
                    stLnCnvt.Y1(0) = aryY(1)
                End If
            End If
        Next i

        ' Unfilled slots have a (0, 0) start and are counted for trimming. With 4 edges there are
        ' 8 slots, 4 of them empty, so the arrays are cut to bound 3. A real corner at exactly (0,
        ' 0) is counted as empty too.
        CnctDelNum = 0
        LineYn = LnChkNum * 2 - 1
        For i2 = 0 To LineYn
            If stLnCnvt.X1(i2) = 0.0# And stLnCnvt.Y1(i2) = 0.0# Then
                CnctDelNum = CnctDelNum + 1
            End If
        Next i2

        ' When the count would leave nothing, one slot is kept.
        If LineYn - CnctDelNum > 0 Then
            ReDim Preserve stLnCnvt.X1(LineYn - CnctDelNum)
            ReDim Preserve stLnCnvt.Y1(LineYn - CnctDelNum)
            ReDim Preserve stLnCnvt.X2(LineYn - CnctDelNum)
            ReDim Preserve stLnCnvt.Y2(LineYn - CnctDelNum)
        Else
            ReDim Preserve stLnCnvt.X1(0)
            ReDim Preserve stLnCnvt.Y1(0)
            ReDim Preserve stLnCnvt.X2(0)
            ReDim Preserve stLnCnvt.Y2(0)
        End If

        ' LineYn - CnctDelNum is the last kept index, and it is passed as PointNm.
        AreaDw = Math.Abs(AreaCalC(stLnCnvt, LineYn - CnctDelNum) / 1000000.0#)

        ' True only when the offset outline is not degenerate and is smaller than the original.
        If AreaDw > 0.0# And Areaup > AreaDw Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the signed shoelace area of the points (X1(i), Y1(i)) for i = 0..PointNm, the same
    ''' sum as AreaCal2. PointNm is a last index, not a count, and entries past it are ignored. A
    ''' PointNm of 0 or less gives 0.
    ''' </summary>
    Public Function AreaCalC(ByVal stLine As Hairetsu.LineType, ByVal PointNm As Integer) As Double
        Dim Sm As Double
        Dim N As Integer
        Dim x1 As Double, y0 As Double, y2 As Double
        N = PointNm
        Sm = 0
        If N > 0 Then
            For i = 0 To N
                If i = 0 Then
                    x1 = stLine.X1(i)
                    y0 = stLine.Y1(N)
                    y2 = stLine.Y1(i + 1)
                ElseIf i < N Then
                    x1 = stLine.X1(i)
                    y0 = stLine.Y1(i - 1)
                    y2 = stLine.Y1(i + 1)
                Else
                    x1 = stLine.X1(N)
                    y0 = stLine.Y1(N - 1)
                    y2 = stLine.Y1(0)
                End If
                Sm = Sm + (x1 * (y2 - y0))
            Next i
        End If
        Return Sm / 2
    End Function
    ''' <summary>
    ''' Offsets the closed outline iLine by SetBckDst and rejoins the corners. Edges whose direction
    ''' flips are dropped and overlaps are merged. Closed loops are then traced from each starting
    ''' edge. Each distinct loop goes to Hairetsu.lnLstSum, with its area in SqareSum. The largest
    ''' loop goes to lnLst, and its area, divided by 1,000,000, goes to OffSqr. OffSqr keeps the
    ''' caller's value when no loop of positive area closes.
    ''' </summary>
    Public Sub OffsetMake(ByVal iLine() As Hairetsu.Line, SetBckDst As Single, ByRef OffSqr As Double)
        Dim i As Integer, iNum As Integer, Jnum As Integer, NNumber As Integer, Delnum As Integer, Delnum2 As Integer
        Dim JLoop As Integer, Oldii As Integer, strt As Integer, LoopFlg As Integer, RntCnt As Integer
        Dim StringDst As Single, StringDst2 As Single
        Dim ptLine1X As Double, ptLine1Y As Double
        Dim ptLine2X As Double, ptLine2Y As Double
        Dim ptLine3X As Double, ptLine3Y As Double
        Dim ptLine4X As Double, ptLine4Y As Double
        Dim aryX(0) As Double, aryY(0) As Double, LineRAft As Object
        Dim OfsX1 As Double, OfsY1 As Double, OfsX2 As Double, OfsY2 As Double
        Dim NbrX1 As Double, NbrY1 As Double, NbrX2 As Double, NbrY2 As Double
        Dim NbrOfsX1 As Double, NbrOfsY1 As Double, NbrOfsX2 As Double, NbrOfsY2 As Double
        Dim LineXn As Object
        Dim iLineCnvt() As Hairetsu.Line, iLineCnvt2() As Hairetsu.Line, iLineCnvt3() As Hairetsu.Line
        Dim SqareSumRet As Double = 0.0
        Dim Sqarebng As Double
        Dim PtCndi1X As Double, PtCndi1Y As Double
        Dim CndiLine As Hairetsu.Line
        Dim StVecLn As Double, EdVecLn As Double
        Dim lnLstSumR() As Hairetsu.Line
        Dim PtPnLine() As Hairetsu.Line
        Dim LsrPlgLn() As Hairetsu.Line
        Dim PlgLnCndi() As Hairetsu.POINT
        Dim GryZero As Integer = 0
        Dim PtStrPnL As Integer = 0
        Dim EndFlg As Integer
        Dim CrsFlg As Integer

        i = 0
        ' Eleven passes merge collinear neighbours, as ChckLine does. An array parameter passes a
        ' reference even ByVal, so writes in the first pass land in the caller's array until ReDim
        ' Preserve allocates a new one.
        Do
            Delnum = 0
            NNumber = UBound(iLine)
            For iNum = 0 To NNumber
                ptLine1X = iLine(iNum).StPoint.ptX
                ptLine1Y = iLine(iNum).StPoint.ptY
                ptLine2X = iLine(iNum).EnPoint.ptX
                ptLine2Y = iLine(iNum).EnPoint.ptY
                Delnum2 = 0
                For Jnum = 0 To NNumber
                    ptLine3X = iLine(Jnum).StPoint.ptX
                    ptLine3Y = iLine(Jnum).StPoint.ptY
                    ptLine4X = iLine(Jnum).EnPoint.ptX
                    ptLine4Y = iLine(Jnum).EnPoint.ptY
                    ' As in ChckLine, only the first Jnum for which JdgLineIncruding returns True
                    ' is examined.
                    If iNum <> Jnum And Hairetsu.MyCal.JdgLineIncruding(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True Then
                        If (Hairetsu.MyCal.JdgLineSegPointL(ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True And Hairetsu.MyCal.JdgLineSegPointL(ptLine3X, ptLine3Y, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True) Then
                            Delnum2 = 1
                            iLine(Delnum).StPoint.ptX = ptLine1X
                            iLine(Delnum).StPoint.ptY = ptLine1Y
                            iLine(Delnum).EnPoint.ptX = ptLine4X
                            iLine(Delnum).EnPoint.ptY = ptLine4Y
                            Delnum = Delnum + 1
                            ' When the merge happens, iNum is advanced by one, so the next segment
                            ' is skipped.
                            If iNum >= NNumber Then
                                Exit For
                            Else
                                iNum = iNum + 1
                                Exit For
                            End If
                        End If
                        Exit For
                    End If
                Next Jnum
                If Delnum2 = 0 Then
                    iLine(Delnum).StPoint.ptX = ptLine1X
                    iLine(Delnum).StPoint.ptY = ptLine1Y
                    iLine(Delnum).EnPoint.ptX = ptLine2X
                    iLine(Delnum).EnPoint.ptY = ptLine2Y
                    Delnum = Delnum + 1
                End If
            Next iNum
            ReDim Preserve iLine(Delnum - 1)
            i = i + 1
        Loop Until i > 10
        ' The wrap check compares entry NNumber, the bound read at the start of the last pass,
        ' with entry 0. On a match, that entry's end is set to entry 0's start point.
        ptLine1X = iLine(NNumber).StPoint.ptX
        ptLine1Y = iLine(NNumber).StPoint.ptY
        ptLine2X = iLine(NNumber).EnPoint.ptX
        ptLine2Y = iLine(NNumber).EnPoint.ptY
        ptLine3X = iLine(0).StPoint.ptX
        ptLine3Y = iLine(0).StPoint.ptY
        ptLine4X = iLine(0).EnPoint.ptX
        ptLine4Y = iLine(0).EnPoint.ptY
        If iNum <> Jnum And Hairetsu.MyCal.JdgLineIncruding(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True Then
            If (Hairetsu.MyCal.JdgLineSegPointL(ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True And Hairetsu.MyCal.JdgLineSegPointL(ptLine3X, ptLine3Y, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True) Then
                iLine(NNumber).StPoint.ptX = ptLine1X
                iLine(NNumber).StPoint.ptY = ptLine1Y
                iLine(NNumber).EnPoint.ptX = ptLine3X
                iLine(NNumber).EnPoint.ptY = ptLine3Y
            End If
        End If
        ' NNumber here is the segment count. iLineCnvt holds the offset edges and iLineCnvt2 the
        ' originals; each gets twice that many slots, and the first NNumber are filled.
        NNumber = UBound(iLine) + 1
        ReDim iLineCnvt(NNumber * 2 - 1)
        ReDim iLineCnvt2(NNumber * 2 - 1)
        ReDim aryX(3)
        ReDim aryY(3)
        ' Uses the same corner rule as ChckLine: offset ends that meet within 0.001 are used as
        ' they are, and otherwise LineIntSecL gives the corner. iLineCnvt(0).StPoint is filled
        ' only on the last pass, from the last edge.
        For iNum = 1 To NNumber
            ptLine1X = iLine(iNum - 1).StPoint.ptX
            ptLine1Y = iLine(iNum - 1).StPoint.ptY
            ptLine2X = iLine(iNum - 1).EnPoint.ptX
            ptLine2Y = iLine(iNum - 1).EnPoint.ptY
            Jnum = 0
            For Each LineRAft In Hairetsu.MyCal.VecParaMoveRight(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, SetBckDst)
                aryX(Jnum) = LineRAft
                Jnum = Jnum + 1
            Next LineRAft
            OfsX1 = aryX(0)
            OfsY1 = aryX(1)
            OfsX2 = aryX(2)
            OfsY2 = aryX(3)
            If iNum <> NNumber Then
                NbrX1 = iLine(iNum).StPoint.ptX
                NbrY1 = iLine(iNum).StPoint.ptY
                NbrX2 = iLine(iNum).EnPoint.ptX
                NbrY2 = iLine(iNum).EnPoint.ptY
                i = 0
                ReDim aryX(3)
                For Each LineRAft In Hairetsu.MyCal.VecParaMoveRight(NbrX1, NbrY1, NbrX2, NbrY2, SetBckDst)
                    aryX(i) = LineRAft
                    i = i + 1
                Next LineRAft
                NbrOfsX1 = aryX(0)
                NbrOfsY1 = aryX(1)
                NbrOfsX2 = aryX(2)
                NbrOfsY2 = aryX(3)
                If Math.Abs(OfsX2 - NbrOfsX1) < 0.001 And Math.Abs(OfsY2 - NbrOfsY1) < 0.001 Then
                    iLineCnvt(iNum - 1).EnPoint.ptX = OfsX2
                    iLineCnvt(iNum - 1).EnPoint.ptY = OfsY2
                    iLineCnvt(iNum).StPoint.ptX = OfsX2
                    iLineCnvt(iNum).StPoint.ptY = OfsY2
                Else
                    Jnum = 0
                    For Each LineXn In Hairetsu.MyCal.LineIntSecL(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2)
                        aryY(Jnum) = LineXn
                        Jnum = Jnum + 1
                    Next LineXn
                    iLineCnvt(iNum - 1).EnPoint.ptX = aryY(0)
                    iLineCnvt(iNum - 1).EnPoint.ptY = aryY(1)
                    iLineCnvt(iNum).StPoint.ptX = aryY(0)
                    iLineCnvt(iNum).StPoint.ptY = aryY(1)
                End If
                iLineCnvt2(iNum - 1).StPoint.ptX = ptLine1X
                iLineCnvt2(iNum - 1).StPoint.ptY = ptLine1Y
                iLineCnvt2(iNum - 1).EnPoint.ptX = ptLine2X
                iLineCnvt2(iNum - 1).EnPoint.ptY = ptLine2Y
            ElseIf iNum = NNumber Then
                NbrX1 = iLine(0).StPoint.ptX
                NbrY1 = iLine(0).StPoint.ptY
                NbrX2 = iLine(0).EnPoint.ptX
                NbrY2 = iLine(0).EnPoint.ptY
                i = 0
                ReDim aryX(3)
                For Each LineRAft In Hairetsu.MyCal.VecParaMoveRight(NbrX1, NbrY1, NbrX2, NbrY2, SetBckDst)
                    aryX(i) = LineRAft
                    i = i + 1
                Next LineRAft
                NbrOfsX1 = aryX(0)
                NbrOfsY1 = aryX(1)
                NbrOfsX2 = aryX(2)
                NbrOfsY2 = aryX(3)
                If Math.Abs(OfsX2 - NbrOfsX1) < 0.001 And Math.Abs(OfsY2 - NbrOfsY1) < 0.001 Then
                    iLineCnvt(iNum - 1).EnPoint.ptX = OfsX2
                    iLineCnvt(iNum - 1).EnPoint.ptY = OfsY2
                    iLineCnvt(0).StPoint.ptX = OfsX2
                    iLineCnvt(0).StPoint.ptY = OfsY2
                Else
                    Jnum = 0
                    For Each LineXn In Hairetsu.MyCal.LineIntSecL(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2)
                        aryY(Jnum) = LineXn
                        Jnum = Jnum + 1
                    Next LineXn
                    iLineCnvt(iNum - 1).EnPoint.ptX = aryY(0)
                    iLineCnvt(iNum - 1).EnPoint.ptY = aryY(1)
                    iLineCnvt(0).StPoint.ptX = aryY(0)
                    iLineCnvt(0).StPoint.ptY = aryY(1)
                End If

                iLineCnvt2(iNum - 1).StPoint.ptX = ptLine1X
                iLineCnvt2(iNum - 1).StPoint.ptY = ptLine1Y
                iLineCnvt2(iNum - 1).EnPoint.ptX = ptLine2X
                iLineCnvt2(iNum - 1).EnPoint.ptY = ptLine2Y
            End If
        Next iNum
        ' Slots with a (0, 0) start are counted and cut from the end. With 5 edges, 10 slots and 5
        ' of them empty, the bound becomes 4.
        Delnum2 = 0
        NNumber = UBound(iLineCnvt)
        For Delnum = 0 To NNumber
            If iLineCnvt(Delnum).StPoint.ptX = 0.0# AndAlso iLineCnvt(Delnum).StPoint.ptY = 0.0# Then
                Delnum2 = Delnum2 + 1
            End If
        Next Delnum

        If NNumber - Delnum2 > 0 Then
            ReDim Preserve iLineCnvt(NNumber - Delnum2)
        Else
            ReDim Preserve iLineCnvt(0)
        End If

        ' When the setback is deeper than an edge can take, the corners from its neighbouring
        ' joins pass each other and its offset points another way. Such segments are zeroed for
        ' removal. The 0.01 tolerance on unit-vector components rejects a turn of more than about
        ' 0.01 radian, roughly 0.6 degrees. iNum runs to NNumber + 1 so that the last segment is
        ' tested too.
        NNumber = UBound(iLineCnvt)
        For iNum = 1 To NNumber + 1
            ptLine1X = iLineCnvt2(iNum - 1).StPoint.ptX
            ptLine1Y = iLineCnvt2(iNum - 1).StPoint.ptY
            ptLine2X = iLineCnvt2(iNum - 1).EnPoint.ptX
            ptLine2Y = iLineCnvt2(iNum - 1).EnPoint.ptY
            ptLine3X = iLineCnvt(iNum - 1).StPoint.ptX
            ptLine3Y = iLineCnvt(iNum - 1).StPoint.ptY
            ptLine4X = iLineCnvt(iNum - 1).EnPoint.ptX
            ptLine4Y = iLineCnvt(iNum - 1).EnPoint.ptY
            '変換前のベクトル単位           変換後のベクトル単位
            Dim GzoA = Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y)).amtX
            Dim GzoB = Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y)).amtY
            Dim GzoC = Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(ptLine3X, ptLine3Y, ptLine4X, ptLine4Y)).amtX
            Dim GzoD = Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(ptLine3X, ptLine3Y, ptLine4X, ptLine4Y)).amtY

            If Math.Abs(GzoA - GzoC) < 0.01 And Math.Abs(GzoB - GzoD) < 0.01 Then Continue For
            iLineCnvt(iNum - 1).StPoint.ptX = 0.0#
            iLineCnvt(iNum - 1).StPoint.ptY = 0.0#
            iLineCnvt(iNum - 1).EnPoint.ptX = 0.0#
            iLineCnvt(iNum - 1).EnPoint.ptY = 0.0#
        Next iNum

        ' Zeroed edges are moved toward the end. A zero slot takes the next slot's edge and passes
        ' its zeros on, so [A, 0, B, C] becomes [A, B, C, 0] within one pass.
        NNumber = UBound(iLineCnvt)
        For i2 = 1 To NNumber - 1
            For iNum = 0 To NNumber - 1
                If iLineCnvt(iNum).StPoint.ptX = 0.0# And iLineCnvt(iNum).StPoint.ptY = 0.0# Then
                    iLineCnvt(iNum).StPoint.ptX = iLineCnvt(iNum + 1).StPoint.ptX
                    iLineCnvt(iNum).StPoint.ptY = iLineCnvt(iNum + 1).StPoint.ptY
                    iLineCnvt(iNum).EnPoint.ptX = iLineCnvt(iNum + 1).EnPoint.ptX
                    iLineCnvt(iNum).EnPoint.ptY = iLineCnvt(iNum + 1).EnPoint.ptY
                    iLineCnvt(iNum + 1).StPoint.ptX = 0.0#
                    iLineCnvt(iNum + 1).StPoint.ptY = 0.0#
                    iLineCnvt(iNum + 1).EnPoint.ptX = 0.0#
                    iLineCnvt(iNum + 1).EnPoint.ptY = 0.0#
                End If
            Next iNum
        Next i2

        ' The trim counts zeros anywhere but cuts them from the end. This matches once the zeros
        ' have been moved to the tail.
        Delnum2 = 0
        For Delnum = 0 To NNumber
            If iLineCnvt(Delnum).StPoint.ptX = 0.0# AndAlso iLineCnvt(Delnum).StPoint.ptY = 0.0# Then
                Delnum2 = Delnum2 + 1
            End If
        Next Delnum

        If NNumber - Delnum2 > 0 Then
            ReDim Preserve iLineCnvt(NNumber - Delnum2)
        Else
            ReDim Preserve iLineCnvt(0)
        End If

        ' The surviving edges are rejoined with their predecessors into iLineCnvt3, with entry 0
        ' pairing with the last. Each entry gets its start on its own pass and its end on the next
        ' pass; the last entry gets its end on pass 0.
        NNumber = UBound(iLineCnvt)
        ReDim iLineCnvt3(NNumber)
        For iNum = 0 To NNumber
            OfsX1 = iLineCnvt(iNum).StPoint.ptX
            OfsY1 = iLineCnvt(iNum).StPoint.ptY
            OfsX2 = iLineCnvt(iNum).EnPoint.ptX
            OfsY2 = iLineCnvt(iNum).EnPoint.ptY
            If iNum > 0 Then
                NbrOfsX1 = iLineCnvt(iNum - 1).StPoint.ptX
                NbrOfsY1 = iLineCnvt(iNum - 1).StPoint.ptY
                NbrOfsX2 = iLineCnvt(iNum - 1).EnPoint.ptX
                NbrOfsY2 = iLineCnvt(iNum - 1).EnPoint.ptY
                Jnum = 0
                ' Ends within 0.000001 are taken as already joined. Otherwise, if JdgLineExtendEnd
                ' returns True in either argument order, both edges are given their LineIntSec
                ' point. If neither order does, both edges keep their own ends.
                If Math.Abs(OfsX1 - NbrOfsX2) < 0.000001 And Math.Abs(OfsY1 - NbrOfsY2) < 0.000001 Then
                    iLineCnvt3(iNum - 1).EnPoint.ptX = OfsX1
                    iLineCnvt3(iNum - 1).EnPoint.ptY = OfsY1
                    iLineCnvt3(iNum).StPoint.ptX = OfsX1
                    iLineCnvt3(iNum).StPoint.ptY = OfsY1
                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2) = True Then
                    For Each LineXn In Hairetsu.MyCal.LineIntSec(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2)
                        aryY(Jnum) = LineXn
                        Jnum = Jnum + 1
                    Next LineXn
                    iLineCnvt3(iNum - 1).EnPoint.ptX = aryY(0)
                    iLineCnvt3(iNum - 1).EnPoint.ptY = aryY(1)
                    iLineCnvt3(iNum).StPoint.ptX = aryY(0)
                    iLineCnvt3(iNum).StPoint.ptY = aryY(1)
                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2, OfsX2, OfsY2, OfsX1, OfsY1) = True Then
                    For Each LineXn In Hairetsu.MyCal.LineIntSec(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2)
                        aryY(Jnum) = LineXn
                        Jnum = Jnum + 1
                    Next LineXn
                    iLineCnvt3(iNum - 1).EnPoint.ptX = aryY(0)
                    iLineCnvt3(iNum - 1).EnPoint.ptY = aryY(1)
                    iLineCnvt3(iNum).StPoint.ptX = aryY(0)
                    iLineCnvt3(iNum).StPoint.ptY = aryY(1)
                Else
                    iLineCnvt3(iNum - 1).EnPoint.ptX = NbrOfsX2
                    iLineCnvt3(iNum - 1).EnPoint.ptY = NbrOfsY2
                    iLineCnvt3(iNum).StPoint.ptX = OfsX1
                    iLineCnvt3(iNum).StPoint.ptY = OfsY1
                End If
            ElseIf iNum = 0 Then
                NbrOfsX1 = iLineCnvt(NNumber).StPoint.ptX
                NbrOfsY1 = iLineCnvt(NNumber).StPoint.ptY
                NbrOfsX2 = iLineCnvt(NNumber).EnPoint.ptX
                NbrOfsY2 = iLineCnvt(NNumber).EnPoint.ptY
                Jnum = 0
                If Math.Abs(OfsX1 - NbrOfsX2) < 0.000001 And Math.Abs(OfsY1 - NbrOfsY2) < 0.000001 Then
                    iLineCnvt3(NNumber).EnPoint.ptX = OfsX1
                    iLineCnvt3(NNumber).EnPoint.ptY = OfsY1
                    iLineCnvt3(iNum).StPoint.ptX = OfsX1
                    iLineCnvt3(iNum).StPoint.ptY = OfsY1
                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2) = True Then
                    For Each LineXn In Hairetsu.MyCal.LineIntSec(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2)
                        aryY(Jnum) = LineXn
                        Jnum = Jnum + 1
                    Next LineXn
                    iLineCnvt3(iNum).StPoint.ptX = aryY(0)
                    iLineCnvt3(iNum).StPoint.ptY = aryY(1)
                    iLineCnvt3(NNumber).EnPoint.ptX = aryY(0)
                    iLineCnvt3(NNumber).EnPoint.ptY = aryY(1)
                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2, OfsX2, OfsY2, OfsX1, OfsY1) = True Then
                    For Each LineXn In Hairetsu.MyCal.LineIntSec(OfsX1, OfsY1, OfsX2, OfsY2, NbrOfsX1, NbrOfsY1, NbrOfsX2, NbrOfsY2)
                        aryY(Jnum) = LineXn
                        Jnum = Jnum + 1
                    Next LineXn
                    iLineCnvt3(iNum).StPoint.ptX = aryY(0)
                    iLineCnvt3(iNum).StPoint.ptY = aryY(1)
                    iLineCnvt3(NNumber).EnPoint.ptX = aryY(0)
                    iLineCnvt3(NNumber).EnPoint.ptY = aryY(1)
                Else
                    iLineCnvt3(NNumber).EnPoint.ptX = NbrOfsX2
                    iLineCnvt3(NNumber).EnPoint.ptY = NbrOfsY2
                    iLineCnvt3(iNum).StPoint.ptX = OfsX1
                    iLineCnvt3(iNum).StPoint.ptY = OfsY1
                End If
            End If
        Next iNum

        ' Edges overlapping on one line are merged into iLineCnvt2. When one end of each lies on
        ' the other, a single edge spans their outer ends, and the other entry is zeroed so it is
        ' not used again. An overlap that fits neither pattern sets CrsFlg.
        NNumber = UBound(iLineCnvt3)
        CrsFlg = 0
        ReDim iLineCnvt2(NNumber)
        Delnum = 0
        For iNum = 0 To NNumber
            ptLine1X = iLineCnvt3(iNum).StPoint.ptX
            ptLine1Y = iLineCnvt3(iNum).StPoint.ptY
            ptLine2X = iLineCnvt3(iNum).EnPoint.ptX
            ptLine2Y = iLineCnvt3(iNum).EnPoint.ptY
            ' Entries zeroed by an earlier merge are skipped, both as iNum and as Jnum.
            If Not (ptLine1X = 0.0# And ptLine1Y = 0.0# And ptLine2X = 0.0# And ptLine2Y = 0.0#) Then
                Delnum2 = 0
                For Jnum = 0 To NNumber
                    ptLine3X = iLineCnvt3(Jnum).StPoint.ptX
                    ptLine3Y = iLineCnvt3(Jnum).StPoint.ptY
                    ptLine4X = iLineCnvt3(Jnum).EnPoint.ptX
                    ptLine4Y = iLineCnvt3(Jnum).EnPoint.ptY
                    If Not (ptLine3X = 0.0# And ptLine3Y = 0.0# And ptLine4X = 0.0# And ptLine4Y = 0.0#) Then
                        If iNum <> Jnum And Hairetsu.MyCal.JdgLineIncruding(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True Then
                            If Hairetsu.MyCal.JdgLineSegPoint(ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True And Hairetsu.MyCal.JdgLineSegPoint(ptLine3X, ptLine3Y, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True Then
                                Delnum2 = 1
                                iLineCnvt2(Delnum).StPoint.ptX = ptLine1X
                                iLineCnvt2(Delnum).StPoint.ptY = ptLine1Y
                                iLineCnvt2(Delnum).EnPoint.ptX = ptLine4X
                                iLineCnvt2(Delnum).EnPoint.ptY = ptLine4Y
                                Delnum = Delnum + 1
                                iLineCnvt3(Jnum).StPoint.ptX = 0.0#
                                iLineCnvt3(Jnum).StPoint.ptY = 0.0#
                                iLineCnvt3(Jnum).EnPoint.ptX = 0.0#
                                iLineCnvt3(Jnum).EnPoint.ptY = 0.0#
                            ElseIf Hairetsu.MyCal.JdgLineSegPoint(ptLine1X, ptLine1Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True And Hairetsu.MyCal.JdgLineSegPoint(ptLine4X, ptLine4Y, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True Then
                                Delnum2 = 1
                                iLineCnvt2(Delnum).StPoint.ptX = ptLine3X
                                iLineCnvt2(Delnum).StPoint.ptY = ptLine3Y
                                iLineCnvt2(Delnum).EnPoint.ptX = ptLine2X
                                iLineCnvt2(Delnum).EnPoint.ptY = ptLine2Y
                                Delnum = Delnum + 1
                                iLineCnvt3(Jnum).StPoint.ptX = 0.0#
                                iLineCnvt3(Jnum).StPoint.ptY = 0.0#
                                iLineCnvt3(Jnum).EnPoint.ptX = 0.0#
                                iLineCnvt3(Jnum).EnPoint.ptY = 0.0#
                            Else
                                CrsFlg = 1
                            End If
                        End If
                    End If
                Next Jnum
                ' An edge that merged with nothing is copied unchanged. Slots past Delnum stay (0,
                ' 0), and the tracing below treats them as empty.
                If Delnum2 = 0 Then
                    iLineCnvt2(Delnum).StPoint.ptX = ptLine1X
                    iLineCnvt2(Delnum).StPoint.ptY = ptLine1Y
                    iLineCnvt2(Delnum).EnPoint.ptX = ptLine2X
                    iLineCnvt2(Delnum).EnPoint.ptY = ptLine2Y
                    Delnum = Delnum + 1
                End If
            End If
        Next iNum
        ' The warning only informs the user; the tracing below runs regardless.
        If CrsFlg = 1 Then
            MessageBox.Show("後退が深くなると適切に描画できない場合があります。" & vbCrLf & "開始点を変えることで改善する場合があります。", "通知", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        ' Loop tracing: from each starting edge, the trace moves to the nearest accepted crossing
        ' along the current edge, then follows the hit edge. It continues until it returns to its
        ' first point or runs out of steps.
        Sqarebng = 0.0#
        ReDim aryX(3)
        NNumber = UBound(iLineCnvt2)
        ' lnLstSum has a row for each possible loop and 2 * NNumber columns, enough for the most
        ' steps a trace can take.
        ReDim lnLstSumR(NNumber)
        ReDim Hairetsu.SqareSum(NNumber)
        ReDim Hairetsu.lnLstSum(NNumber, NNumber * 2 - 1)
        ' i = 1..NNumber starts the trace from edge i - 1 by rotating the list so that edge comes
        ' first. With NNumber = 3 and i = 2, the order is 1, 2, 3, 0. Edge NNumber is never a
        ' starting edge.
        For i = 1 To NNumber
            PtPnLine = iLineCnvt2
            PtStrPnL = i
            For iNum = 0 To NNumber
                ' An index iNum + i - 1 past NNumber wraps to iNum - NNumber + i - 2, which is 0
                ' for the first wrapped entry.
                If iNum + PtStrPnL - 1 < NNumber + 1 Then
                    lnLstSumR(iNum).StPoint.ptX = PtPnLine(iNum + PtStrPnL - 1).StPoint.ptX
                    lnLstSumR(iNum).StPoint.ptY = PtPnLine(iNum + PtStrPnL - 1).StPoint.ptY
                    lnLstSumR(iNum).EnPoint.ptX = PtPnLine(iNum + PtStrPnL - 1).EnPoint.ptX
                    lnLstSumR(iNum).EnPoint.ptY = PtPnLine(iNum + PtStrPnL - 1).EnPoint.ptY
                Else
                    lnLstSumR(iNum).StPoint.ptX = PtPnLine(iNum - NNumber + PtStrPnL - 2).StPoint.ptX
                    lnLstSumR(iNum).StPoint.ptY = PtPnLine(iNum - NNumber + PtStrPnL - 2).StPoint.ptY
                    lnLstSumR(iNum).EnPoint.ptX = PtPnLine(iNum - NNumber + PtStrPnL - 2).EnPoint.ptX
                    lnLstSumR(iNum).EnPoint.ptY = PtPnLine(iNum - NNumber + PtStrPnL - 2).EnPoint.ptY
                End If
            Next iNum
            ' Per-start state: EndFlg ends the trace on closure, Jnum counts steps and indexes
            ' LsrPlgLn, JLoop flags a revisited crossing, and strt is the edge last hit.
            EndFlg = 0
            strt = 1
            Jnum = 1
            iNum = 1
            JLoop = 0
            ' Fresh arrays are made for each start: LsrPlgLn for the steps and PlgLnCndi for the
            ' crossings, both filled from index 0.
            ReDim LsrPlgLn(NNumber * 2 - 1)
            ReDim PlgLnCndi(NNumber)
            ' A trace takes at most 2 * NNumber - 1 steps. A trace that never closes stores
            ' nothing.
            Do Until Jnum > NNumber * 2 - 1 Or EndFlg > 0
                StringDst = 10000000.0!
                LoopFlg = 0
                ' Only the x coordinate is tested for the empty marker, here and in the Test1
                ' loop. A real edge that starts at x = 0 is therefore treated as empty.
                If lnLstSumR(0).StPoint.ptX <> 0.0# Then
                    ' The first step follows the rotated edge 0. Later steps follow CndiLine,
                    ' which runs from the last crossing toward the end chosen on the edge it hit.
                    If Jnum = 1 Then
                        ptLine1X = lnLstSumR(iNum - 1).StPoint.ptX
                        ptLine1Y = lnLstSumR(iNum - 1).StPoint.ptY
                        ptLine2X = lnLstSumR(iNum - 1).EnPoint.ptX
                        ptLine2Y = lnLstSumR(iNum - 1).EnPoint.ptY
                    Else
                        ptLine1X = CndiLine.StPoint.ptX
                        ptLine1Y = CndiLine.StPoint.ptY
                        ptLine2X = CndiLine.EnPoint.ptX
                        ptLine2Y = CndiLine.EnPoint.ptY
                    End If
                    ' Another edge is a candidate when it is not the current edge, neither edge
                    ' lies wholly on the other, and JdgLineIntSec2 returns True.
                    For Test1 = 1 To NNumber + 1
                        If lnLstSumR(Test1 - 1).StPoint.ptX <> 0.0# Then
                            ptLine3X = lnLstSumR(Test1 - 1).StPoint.ptX
                            ptLine3Y = lnLstSumR(Test1 - 1).StPoint.ptY
                            ptLine4X = lnLstSumR(Test1 - 1).EnPoint.ptX
                            ptLine4Y = lnLstSumR(Test1 - 1).EnPoint.ptY
                            If (Not (Math.Abs(ptLine1X - ptLine3X) < 0.00001 And Math.Abs(ptLine1Y - ptLine3Y) < 0.00001 And
                                Math.Abs(ptLine2X - ptLine4X) < 0.00001 And Math.Abs(ptLine2Y - ptLine4Y) < 0.00001)) Then
                                If Not (Hairetsu.MyCal.JdgLineSegPoint(ptLine3X, ptLine3Y, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True And Hairetsu.MyCal.JdgLineSegPoint(ptLine4X, ptLine4Y, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True) Then
                                    If Not (Hairetsu.MyCal.JdgLineSegPoint(ptLine1X, ptLine1Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True And Hairetsu.MyCal.JdgLineSegPoint(ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True) Then
                                        If (Hairetsu.MyCal.JdgLineIntSec2(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = True) Then
                                            RntCnt = 0
                                            If (Math.Abs(ptLine2X - ptLine3X) < 0.00001 And Math.Abs(ptLine2Y - ptLine3Y) < 0.00001) Then
                                                If Hairetsu.MyCal.JdgLineSegPoint(ptLine1X, ptLine1Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = False Then
                                                    aryX(0) = ptLine2X
                                                    aryX(1) = ptLine2Y
                                                End If
                                            ElseIf (Math.Abs(ptLine2X - ptLine4X) < 0.00001 And Math.Abs(ptLine2Y - ptLine4Y) < 0.00001) Then
                                                If Hairetsu.MyCal.JdgLineSegPoint(ptLine1X, ptLine1Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) = False Then
                                                    aryX(0) = ptLine2X
                                                    aryX(1) = ptLine2Y
                                                End If
                                            Else
                                                RntCnt = 0
                                                ' LineIntSec yields the crossing as x and then y,
                                                ' into aryX(0) and aryX(1).
                                                For Each LineRAft In Hairetsu.MyCal.LineIntSec(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y)
                                                    aryX(RntCnt) = LineRAft
                                                    RntCnt = RntCnt + 1
                                                Next LineRAft
                                            End If

                                            ' Some crossings score StringDst + 10 and can never
                                            ' win: one at the current start, one at the
                                            ' candidate's end, and one at the candidate's start
                                            ' when SegAngle is above π. A crossing at the current
                                            ' end that is also the candidate's start scores its
                                            ' distance plus 10. Any other crossing scores its
                                            ' distance from the current start, so of crossings at
                                            ' 3 and 5 units, 3 wins.
                                            If (Math.Abs(aryX(0) - ptLine1X) < 0.00001 And Math.Abs(aryX(1) - ptLine1Y) < 0.00001) Then
                                                StringDst2 = StringDst + 10.0!
                                            ElseIf (Math.Abs(aryX(0) - ptLine2X) < 0.00001 And Math.Abs(aryX(1) - ptLine2Y) < 0.00001 And
                                                Math.Abs(ptLine3X - ptLine2X) < 0.00001 And Math.Abs(ptLine3Y - ptLine2Y) < 0.00001) Then
                                                '２番目に近いとき
                                                StringDst2 = Math.Sqrt((aryX(0) - ptLine1X) ^ 2.0# + (aryX(1) - ptLine1Y) ^ 2.0#) + 10.0#
                                            ElseIf (Math.Abs(aryX(0) - ptLine3X) < 0.00001 And Math.Abs(aryX(1) - ptLine3Y) < 0.00001) And
                                                    Hairetsu.MyCal.SegAngle(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, ptLine3X, ptLine3Y, ptLine4X, ptLine4Y) > Math.PI Then
                                                '角度が広がってる場合
                                                StringDst2 = StringDst + 10.0!
                                            ElseIf (Math.Abs(aryX(0) - ptLine4X) < 0.00001 And Math.Abs(aryX(1) - ptLine4Y) < 0.00001) Then
                                                StringDst2 = StringDst + 10.0!
                                            Else
                                                StringDst2 = Math.Sqrt((aryX(0) - ptLine1X) ^ 2.0# + (aryX(1) - ptLine1Y) ^ 2.0#)
                                            End If
                                            ' Only a strictly smaller score replaces the best, so
                                            ' among equal scores the first edge in rotated order
                                            ' is kept.
                                            If StringDst2 < StringDst Then
                                                strt = Test1
                                                StringDst = StringDst2
                                                PtCndi1X = aryX(0)
                                                PtCndi1Y = aryX(1)
                                                LoopFlg = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next Test1
                    ' The step from the current start to the chosen crossing is stored unless it
                    ' has zero length. The crossing then becomes the start of the next CndiLine.
                    If LoopFlg = 1 Then
                        If (Math.Abs(ptLine1X - PtCndi1X) > 0.00001 Or Math.Abs(ptLine1Y - PtCndi1Y) > 0.00001) Then
                            LsrPlgLn(Jnum - 1).StPoint.ptX = ptLine1X
                            LsrPlgLn(Jnum - 1).StPoint.ptY = ptLine1Y
                            LsrPlgLn(Jnum - 1).EnPoint.ptX = PtCndi1X
                            LsrPlgLn(Jnum - 1).EnPoint.ptY = PtCndi1Y
                        End If
                        CndiLine.StPoint.ptX = PtCndi1X
                        CndiLine.StPoint.ptY = PtCndi1Y

                        ' SegAngle values toward the hit edge's start and end. When the start's
                        ' value is the larger, the trace heads for the hit edge's end; otherwise
                        ' it heads for the start.
                        StVecLn = Hairetsu.MyCal.SegAngle(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, PtCndi1X, PtCndi1Y, lnLstSumR(strt - 1).StPoint.ptX, lnLstSumR(strt - 1).StPoint.ptY)
                        EdVecLn = Hairetsu.MyCal.SegAngle(ptLine1X, ptLine1Y, ptLine2X, ptLine2Y, PtCndi1X, PtCndi1Y, lnLstSumR(strt - 1).EnPoint.ptX, lnLstSumR(strt - 1).EnPoint.ptY)

                        ' The direction is chosen only when the hit edge's end lies neither on the
                        ' current edge nor on the step just taken. Otherwise CndiLine keeps its
                        ' previous end point.
                        If Not (Hairetsu.MyCal.JdgLineSegPoint(lnLstSumR(strt - 1).EnPoint.ptX, lnLstSumR(strt - 1).EnPoint.ptY, ptLine1X, ptLine1Y, ptLine2X, ptLine2Y) = True) AndAlso
                             Not (Hairetsu.MyCal.JdgLineSegPoint(ptLine1X, ptLine1Y, PtCndi1X, PtCndi1Y, lnLstSumR(strt - 1).EnPoint.ptX, lnLstSumR(strt - 1).EnPoint.ptY) = True) Then
                            ' A crossing at one end of the hit edge sends the trace toward that
                            ' edge's other end.
                            If (Math.Abs(PtCndi1X - lnLstSumR(strt - 1).EnPoint.ptX) < 0.00001 And Math.Abs(PtCndi1Y - lnLstSumR(strt - 1).EnPoint.ptY) < 0.00001) Then
                                CndiLine.EnPoint.ptX = lnLstSumR(strt - 1).StPoint.ptX
                                CndiLine.EnPoint.ptY = lnLstSumR(strt - 1).StPoint.ptY
                            ElseIf (Math.Abs(PtCndi1X - lnLstSumR(strt - 1).StPoint.ptX) < 0.00001 And Math.Abs(PtCndi1Y - lnLstSumR(strt - 1).StPoint.ptY) < 0.00001) Then
                                CndiLine.EnPoint.ptX = lnLstSumR(strt - 1).EnPoint.ptX
                                CndiLine.EnPoint.ptY = lnLstSumR(strt - 1).EnPoint.ptY
                            Else
                                If StVecLn > EdVecLn Then
                                    CndiLine.EnPoint.ptX = lnLstSumR(strt - 1).EnPoint.ptX
                                    CndiLine.EnPoint.ptY = lnLstSumR(strt - 1).EnPoint.ptY
                                Else
                                    CndiLine.EnPoint.ptX = lnLstSumR(strt - 1).StPoint.ptX
                                    CndiLine.EnPoint.ptY = lnLstSumR(strt - 1).StPoint.ptY
                                End If

                                '通った交点の一覧：同じ交点に戻ればJLoop、無ければ最初の空きに加える
                                For Jnum2 = 0 To UBound(PlgLnCndi)
                                    ' A match earlier in the list sets JLoop, and the first empty
                                    ' slot receives the crossing. A crossing at exactly (0, 0)
                                    ' would look like an empty slot.
                                    If Not (PlgLnCndi(Jnum2).ptX = 0.0# And PlgLnCndi(Jnum2).ptY = 0.0#) Then
                                        If Math.Abs(PlgLnCndi(Jnum2).ptX - PtCndi1X) < 0.0001 And
                                             Math.Abs(PlgLnCndi(Jnum2).ptY - PtCndi1Y) < 0.0001 Then
                                            JLoop = 1
                                        End If
                                    Else
                                        PlgLnCndi(Jnum2).ptX = PtCndi1X
                                        PlgLnCndi(Jnum2).ptY = PtCndi1Y
                                        Exit For
                                    End If
                                Next Jnum2
                            End If

                        End If
                        ' Closure requires three things: LsrPlgLn(0) holds a step with a non-zero
                        ' start x, the last stored step ends where that first step began within
                        ' 0.0001, and no crossing was passed twice. The loop is then trimmed to
                        ' Jnum steps and its area is measured.
                        If Not (LsrPlgLn(0).StPoint.ptX = 0.0#) And
                            Math.Abs(LsrPlgLn(0).StPoint.ptX - LsrPlgLn(Jnum - 1).EnPoint.ptX) < 0.0001 And
                             Math.Abs(LsrPlgLn(0).StPoint.ptY - LsrPlgLn(Jnum - 1).EnPoint.ptY) < 0.0001 And JLoop = 0 Then
                            EndFlg = 1
                            ReDim Preserve LsrPlgLn(Jnum - 1)
                            ' AreaCal2 uses only segment start points and returns 0 for fewer than
                            ' three steps. Dividing by 1,000,000 gives the scale stored in
                            ' SqareSum and OffSqr.
                            SqareSumRet = Math.Abs(AreaCal2(LsrPlgLn) / 1000000.0#)

                            ' The first loop found is always stored in row 0.
                            If GryZero = 0 Then
                                Hairetsu.SqareSum(0) = SqareSumRet
                                For iNum = 0 To Jnum - 1
                                    Hairetsu.lnLstSum(GryZero, iNum).StPoint.ptX = LsrPlgLn(iNum).StPoint.ptX
                                    Hairetsu.lnLstSum(GryZero, iNum).StPoint.ptY = LsrPlgLn(iNum).StPoint.ptY
                                    Hairetsu.lnLstSum(GryZero, iNum).EnPoint.ptX = LsrPlgLn(iNum).EnPoint.ptX
                                    Hairetsu.lnLstSum(GryZero, iNum).EnPoint.ptY = LsrPlgLn(iNum).EnPoint.ptY
                                Next iNum
                            Else
                                ' A loop whose area matches an earlier one within 0.0001 is not
                                ' stored again, and GryZero does not advance, so no slot is left
                                ' at 0 between stored loops.
                                Oldii = 0
                                For iNum = 0 To GryZero - 1
                                    If Math.Abs(Hairetsu.SqareSum(iNum) - SqareSumRet) < 0.0001 Then Oldii = 1
                                Next iNum
                                If Oldii = 0 Then
                                    Hairetsu.SqareSum(GryZero) = SqareSumRet
                                    For iNum = 0 To Jnum - 1
                                        Hairetsu.lnLstSum(GryZero, iNum).StPoint.ptX = LsrPlgLn(iNum).StPoint.ptX
                                        Hairetsu.lnLstSum(GryZero, iNum).StPoint.ptY = LsrPlgLn(iNum).StPoint.ptY
                                        Hairetsu.lnLstSum(GryZero, iNum).EnPoint.ptX = LsrPlgLn(iNum).EnPoint.ptX
                                        Hairetsu.lnLstSum(GryZero, iNum).EnPoint.ptY = LsrPlgLn(iNum).EnPoint.ptY
                                    Next iNum
                                End If
                            End If
                            ' GryZero advances only when a new row was stored.
                            If Oldii = 0 Then GryZero = GryZero + 1
                            ' The largest loop so far wins, and an area equal within 0.00001 keeps
                            ' the earlier loop. ReDim allocates a fresh LsrPlgLn for each start,
                            ' so later traces do not overwrite the array held in lnLst.
                            If SqareSumRet > Sqarebng + 0.00001 Then
                                Sqarebng = SqareSumRet
                                Hairetsu.lnLst = LsrPlgLn
                                OffSqr = Sqarebng
                            End If
                        End If
                    End If
                End If
                ' Jnum advances whether or not a crossing was found. A step with no crossing still
                ' uses up one of the allowed steps and leaves its LsrPlgLn slot empty.
                Jnum = Jnum + 1
            Loop

        Next i
        ' SqareSum is cut to the number of non-zero areas, and becomes empty when no loop was
        ' stored. A stored loop whose area is exactly 0 counts as empty, so [5, 0, 7] is cut to
        ' [5, 0]. lnLstSum keeps its full size.
        JLoop = -1
        For Test2 = 0 To UBound(Hairetsu.SqareSum)
            If Not Hairetsu.SqareSum(Test2) = 0.0# Then
                JLoop = JLoop + 1
            End If
        Next Test2
        ReDim Preserve Hairetsu.SqareSum(JLoop)
    End Sub


End Module

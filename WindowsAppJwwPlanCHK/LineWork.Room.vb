Imports ClassLibraryThings

Partial Public Class LineWork

    ''' <summary>
    ''' Turns the wall lines in Hairetsu.stWall into closed loops of wall faces, keeps one copy of
    ''' each loop, and labels each loop from the text entries as corridor, stair, chosen room or
    ''' ordinary room. It then builds walking routes from each room entrance to a corridor. CrdrDist
    ''' is the first offset distance passed to ModelWork.OffsetMake; half, a quarter and 100 are
    ''' tried after it. Results go to shared Hairetsu arrays. A segment whose start point is the
    ''' origin marks an unused cell throughout, so every count loop stops there. The method returns
    ''' early with a message when labels, rooms, a corridor or stairs are missing.
    ''' </summary>
    Public Sub RoomMake(ByVal CrdrDist As Single)
        'Hairetsu.stWall()の各々の壁を左右の壁質線に配列し直す
        Dim n As Integer = UBound(Hairetsu.stWall)
        Dim i, j, k, m, p, q, r As Integer
        ' Scratch coordinates follow one pattern. The a group holds the line being traced or
        ' tested, d a candidate line, and s the frozen start line or a corridor offset line. The
        ' t, p and q groups hold relay or neighbouring points, and g and h hold perpendicular
        ' feet.
        Dim ax1, ay1, ax2, ay2 As Double
        Dim dx1, dy1, dx2, dy2 As Double
        Dim sx1, sy1, sx2, sy2 As Double
        Dim tx1, ty1, tx2, ty2 As Double
        Dim px1, py1, px2, py2, px3, py3 As Double
        Dim qx, qy As Double
        Dim rx0, ry0 As Double
        Dim mpX, mpY As Double
        Dim gx, gy, hx, hy As Double
        Dim jcnt As Integer
        Dim d1, d2, d3, d4 As Double
        Dim d0 As Double
        Dim crDistA As Double
        Dim OffSqr As Double
        Dim flg, flg2, flg3 As Integer
        Dim flgA, flgB As Integer
        Dim d10 As Integer
        Dim hit As Integer
        Dim kn, kn2, kno, kzu, ptn, b, k2, k2t As Integer
        ' sWall keeps its full n + 1 length after the first pass. Slots that were never written
        ' stay at the origin, which is why the tracing loop later skips any start at (0, 0).
        Dim sWall(n) As Hairetsu.Line
        Dim sWall2(n) As Hairetsu.Line
        Dim cnt As Integer
        Dim Temp(3) As Double
        Dim Wall() As Hairetsu.Line
        Dim Wall2() As Hairetsu.Line
        Dim LastWall As Hairetsu.Line
        Dim NearWall As Hairetsu.Line
        Dim Tb() As Hairetsu.Line
        Dim Tb2() As Hairetsu.Line
        ' routeLen is declared once here so RoukaOfstMake can fill it on each call; the caller
        ' reads it back to choose the shorter walking direction.
        Dim routeLen As Double = 0
        cnt = 0
        ' First pass over Line1 of each wall. Only lines no longer than MaxWallWdth + 0.01 can be
        ' dropped; every longer line is copied to sWall unchanged.
        For i = 0 To n
            '1の線を基準
            ax1 = Hairetsu.stWall(i).Line1.StPoint.ptX
            ay1 = Hairetsu.stWall(i).Line1.StPoint.ptY
            ax2 = Hairetsu.stWall(i).Line1.EnPoint.ptX
            ay2 = Hairetsu.stWall(i).Line1.EnPoint.ptY
            ' d2, the length of the line under test, gives both the short-line threshold and the
            ' length each twin must match within 0.1.
            d2 = Math.Sqrt((ax2 - ax1) ^ 2 + (ay2 - ay1) ^ 2)

            jcnt = 0
            If d2 <= MaxWallWdth + 0.01 Then
                '片方の壁しかない時
                For j = 0 To n
                    ' The Line1 loop skips the wall's own Line1, but the Line2 loop below includes
                    ' the same wall, so a wall's own opposite face can count as a twin.
                    If i <> j Then
                        '1と比較
                        dx1 = Hairetsu.stWall(j).Line1.StPoint.ptX
                        dy1 = Hairetsu.stWall(j).Line1.StPoint.ptY
                        dx2 = Hairetsu.stWall(j).Line1.EnPoint.ptX
                        dy2 = Hairetsu.stWall(j).Line1.EnPoint.ptY
                        ' d1 is the candidate's length and d3 the distance between the two start
                        ' points. The line is kept only when no candidate is parallel, of nearly
                        ' equal length and started more than MaxWallWdth away.
                        d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                        d3 = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                        ' AndAlso checks the start-point distance first. Inside the parentheses,
                        ' And evaluates both JdgParallelL and the length comparison. Any single
                        ' match is enough to leave the line out.
                        If d3 > MaxWallWdth AndAlso (Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True And Math.Abs(d1 - d2) < 0.1) Then
                            jcnt = 1
                        End If
                    End If
                Next j
                For j = 0 To n
                    '2と比較
                    dx1 = Hairetsu.stWall(j).Line2.StPoint.ptX
                    dy1 = Hairetsu.stWall(j).Line2.StPoint.ptY
                    dx2 = Hairetsu.stWall(j).Line2.EnPoint.ptX
                    dy2 = Hairetsu.stWall(j).Line2.EnPoint.ptY
                    d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                    d3 = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                    If d3 > MaxWallWdth AndAlso (Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True And Math.Abs(d1 - d2) < 0.1) Then
                        ' jcnt 1 or 2 records which face list produced the last match. Only its
                        ' being non-zero matters for the copy below.
                        jcnt = 2
                    End If
                Next j
            End If
            ' Survivors are packed from index 0 with cnt, so an sWall index no longer equals the
            ' stWall index of the same wall.
            If jcnt = 0 Then
                '左の壁の取り込み
                sWall(cnt).StPoint.ptX = ax1
                sWall(cnt).StPoint.ptY = ay1
                sWall(cnt).EnPoint.ptX = ax2
                sWall(cnt).EnPoint.ptY = ay2
                cnt = cnt + 1
            End If
        Next i
        ' Second pass mirrors the first for Line2 and fills sWall2. Here the Line1 loop includes
        ' the wall itself and the Line2 loop skips it.
        cnt = 0
        For i = 0 To n
            '2の線を基準
            ax1 = Hairetsu.stWall(i).Line2.StPoint.ptX
            ay1 = Hairetsu.stWall(i).Line2.StPoint.ptY
            ax2 = Hairetsu.stWall(i).Line2.EnPoint.ptX
            ay2 = Hairetsu.stWall(i).Line2.EnPoint.ptY
            d2 = Math.Sqrt((ax2 - ax1) ^ 2 + (ay2 - ay1) ^ 2)

            jcnt = 0
            ' The same short-line threshold applies: only lines up to MaxWallWdth + 0.01 long are
            ' candidates for removal.
            If d2 <= MaxWallWdth + 0.01 Then
                For j = 0 To n
                    '1と比較
                    dx1 = Hairetsu.stWall(j).Line1.StPoint.ptX
                    dy1 = Hairetsu.stWall(j).Line1.StPoint.ptY
                    dx2 = Hairetsu.stWall(j).Line1.EnPoint.ptX
                    dy2 = Hairetsu.stWall(j).Line1.EnPoint.ptY
                    d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                    d3 = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                    If d3 > MaxWallWdth AndAlso (Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True And Math.Abs(d1 - d2) < 0.1) Then
                        jcnt = 1
                    End If
                Next j
                For j = 0 To n
                    If i <> j Then
                        '2と比較
                        dx1 = Hairetsu.stWall(j).Line2.StPoint.ptX
                        dy1 = Hairetsu.stWall(j).Line2.StPoint.ptY
                        dx2 = Hairetsu.stWall(j).Line2.EnPoint.ptX
                        dy2 = Hairetsu.stWall(j).Line2.EnPoint.ptY
                        d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                        d3 = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                        If d3 > MaxWallWdth AndAlso (Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True And Math.Abs(d1 - d2) < 0.1) Then
                            jcnt = 2
                        End If
                    End If
                Next j
            End If
            If jcnt = 0 Then
                '右の壁の取り込み
                sWall2(cnt).StPoint.ptX = ax1
                sWall2(cnt).StPoint.ptY = ay1
                sWall2(cnt).EnPoint.ptX = ax2
                sWall2(cnt).EnPoint.ptY = ay2
                cnt = cnt + 1
            End If
        Next i
        ' Unlike sWall, sWall2 is trimmed to its filled length. With no survivors it becomes an
        ' empty array, and every loop over it does nothing.
        ReDim Preserve sWall2(cnt - 1)

        ' Both tables get 2n + 3 rows and columns. For rows, each start line closes at most one
        ' loop, and sWall and sWall2 hold at most n + 1 lines each, so at most 2n + 2 rows are
        ' used. For columns, a trace stops once pcnt exceeds 2n, and a step adds at most two
        ' segments (three on the first), so indices stay below 2n + 3.
        ReDim Hairetsu.stRoomAll(n * 2 + 2, n * 2 + 2)
        ' stRoomKaiko keeps, for each stored loop, only the bridging segments a trace inserted to
        ' jump a gap. It uses the same row numbers as stRoomAll.
        ReDim Hairetsu.stRoomKaiko(n * 2 + 2, n * 2 + 2)
        ' sPnt records the first start point of every stored loop, indexed like the stRoomAll
        ' rows.
        Dim sPnt(n * 2 + 2) As Hairetsu.POINT
        Dim sRoom2(n * 2 + 2, n * 2 + 2) As Integer '各々の部屋に作られるリストからの戻り
        Dim pPnts As Integer
        Dim kazu As Integer = 0
        ' list1 and list2 hold sWall and sWall2 indices already taken during the current step.
        ' They are cleared at the top of each step of the While loop.
        Dim list1 As New List(Of Integer)
        Dim list2 As New List(Of Integer)
        Dim ko, scnt, pcnt, kcnt, new_id, new_id2, j2 As Integer
        Dim AL As Double
        list1.Clear()
        list2.Clear()
        ' Third pass traces a loop from every sWall line. Wall collects the loop's segments in
        ' walking order and Wall2 its bridging segments. Both are reallocated with n * 10 + 1
        ' slots for each start line.
        For i = 0 To UBound(sWall)
            pPnts = 0
            list1.Clear()
            If list1.Contains(i) <> True Then
                ReDim Wall(n * 10)
                ReDim Wall2(n * 10)
                ax1 = sWall(i).StPoint.ptX
                ay1 = sWall(i).StPoint.ptY
                ax2 = sWall(i).EnPoint.ptX
                ay2 = sWall(i).EnPoint.ptY
                ' sx1..sy2 freeze the start line's endpoints. The trace counts as closed as soon
                ' as the newest segment ends within 0.01 of either of them.
                sx1 = ax1
                sy1 = ay1
                sx2 = ax2
                sy2 = ay2

                ' ko counts steps and scnt is 1 while the last step found a next segment. pcnt
                ' counts segments in Wall and kcnt counts bridging segments in Wall2. new_id and
                ' new_id2 hold the index of a line reached by a jump.
                ko = 0
                scnt = 1
                pcnt = 0
                kcnt = 0
                new_id = -1
                new_id2 = -1
                ' A start line at the origin is an unfilled sWall slot. It is not traced, pcnt
                ' stays 0, and nothing is stored for it.
                If ax1 <> 0 Or ay1 <> 0 Then
                    ' The loop ends when a step finds nothing (scnt 0) or when the step or segment
                    ' count passes 2n. This stops an open chain from running forever and keeps
                    ' Wall within the stRoomAll column count.
                    While scnt = 1 And pcnt <= n * 2 And ko <= n * 2
                        scnt = 0
                        list1.Clear()
                        list2.Clear()
                        ' Closure uses a 0.01 tolerance, tighter than the 0.1 used to join
                        ' segments. Example: start line (100,100)-(500,100); when the newest
                        ' segment ends at (100.004, 99.998), pPnts becomes 1 and the trace stops.
                        If Math.Abs(LastWall.EnPoint.ptX - sx1) < 0.01 And Math.Abs(LastWall.EnPoint.ptY - sy1) < 0.01 Then
                            pPnts = 1
                            Exit While
                        End If
                        ' Closing at the start line's far end is also accepted, so a trace that
                        ' comes back round to (500,100) in the example above is stored as well.
                        If Math.Abs(LastWall.EnPoint.ptX - sx2) < 0.01 And Math.Abs(LastWall.EnPoint.ptY - sy2) < 0.01 Then
                            pPnts = 1
                            Exit While
                        End If
                        ' From the second step on, the line being extended is the newest segment.
                        ' Every stored segment is oriented outward, so its end point is the open
                        ' end that is searched from.
                        If ko <> 0 Then
                            ax1 = LastWall.StPoint.ptX
                            ay1 = LastWall.StPoint.ptY
                            ax2 = LastWall.EnPoint.ptX
                            ay2 = LastWall.EnPoint.ptY
                        End If
                        ' First choice is an sWall line with an endpoint within 0.1 of the open
                        ' end (ax2, ay2), taken in index order. The first hit ends the search for
                        ' this step through the GoTo.
                        For j = 0 To UBound(sWall)
                            dx1 = sWall(j).StPoint.ptX
                            dy1 = sWall(j).StPoint.ptY
                            dx2 = sWall(j).EnPoint.ptX
                            dy2 = sWall(j).EnPoint.ptY
                            '同一座標チェック
                            If (Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                    Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01)) Or list1.Contains(j) Then
                                ' Skips a candidate equal to the line being extended in either
                                ' direction, so the walk never steps back onto the segment it
                                ' stands on.
                                GoTo NextStep6
                            End If
                            ' Candidate touching at its start: it is appended as stored. On the
                            ' first step the start line is written first, so whenever a loop is
                            ' stored, Wall(0) is its start line.
                            If Math.Abs(ax2 - dx1) < 0.1 And Math.Abs(ay2 - dy1) < 0.1 Then
                                If ko = 0 Then
                                    Wall(pcnt).StPoint.ptX = ax1
                                    Wall(pcnt).StPoint.ptY = ay1
                                    Wall(pcnt).EnPoint.ptX = ax2
                                    Wall(pcnt).EnPoint.ptY = ay2
                                    pcnt = pcnt + 1
                                End If
                                Wall(pcnt).StPoint.ptX = dx1
                                Wall(pcnt).StPoint.ptY = dy1
                                Wall(pcnt).EnPoint.ptX = dx2
                                Wall(pcnt).EnPoint.ptY = dy2
                                scnt = 1
                                pcnt = pcnt + 1
                                list1.Add(j)
                                GoTo NextStep7
                            End If
                            ' Candidate touching at its end: it is appended reversed, so its end
                            ' point becomes the next open end. Example: open end (500,100) and
                            ' candidate (500,400)-(500,100) are stored as (500,100)-(500,400).
                            If Math.Abs(ax2 - dx2) < 0.1 And Math.Abs(ay2 - dy2) < 0.1 Then
                                If ko = 0 Then
                                    Wall(pcnt).StPoint.ptX = ax1
                                    Wall(pcnt).StPoint.ptY = ay1
                                    Wall(pcnt).EnPoint.ptX = ax2
                                    Wall(pcnt).EnPoint.ptY = ay2
                                    pcnt = pcnt + 1
                                End If
                                Wall(pcnt).StPoint.ptX = dx2
                                Wall(pcnt).StPoint.ptY = dy2
                                Wall(pcnt).EnPoint.ptX = dx1
                                Wall(pcnt).EnPoint.ptY = dy1
                                scnt = 1
                                pcnt = pcnt + 1
                                list1.Add(j)
                                GoTo NextStep7
                            End If
NextStep6:
                        Next j
                        ' sWall2 lines are tried only when no sWall line touches the open end,
                        ' with the same rules. A loop can therefore mix faces from both passes.
                        If scnt = 0 Then
                            For j = 0 To UBound(sWall2)
                                dx1 = sWall2(j).StPoint.ptX
                                dy1 = sWall2(j).StPoint.ptY
                                dx2 = sWall2(j).EnPoint.ptX
                                dy2 = sWall2(j).EnPoint.ptY
                                '同一座標チェック
                                If (Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                        Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01)) Or list2.Contains(j) Then
                                    GoTo NextStep4
                                End If
                                ' Same joining rules as for sWall; a hit is remembered in list2
                                ' instead of list1.
                                If Math.Abs(ax2 - dx1) < 0.1 And Math.Abs(ay2 - dy1) < 0.1 Then
                                    If ko = 0 Then
                                        Wall(pcnt).StPoint.ptX = ax1
                                        Wall(pcnt).StPoint.ptY = ay1
                                        Wall(pcnt).EnPoint.ptX = ax2
                                        Wall(pcnt).EnPoint.ptY = ay2
                                        pcnt = pcnt + 1
                                    End If
                                    Wall(pcnt).StPoint.ptX = dx1
                                    Wall(pcnt).StPoint.ptY = dy1
                                    Wall(pcnt).EnPoint.ptX = dx2
                                    Wall(pcnt).EnPoint.ptY = dy2
                                    scnt = 1
                                    pcnt = pcnt + 1
                                    list2.Add(j)
                                    GoTo NextStep7
                                End If
                                If Math.Abs(ax2 - dx2) < 0.1 And Math.Abs(ay2 - dy2) < 0.1 Then
                                    If ko = 0 Then
                                        Wall(pcnt).StPoint.ptX = ax1
                                        Wall(pcnt).StPoint.ptY = ay1
                                        Wall(pcnt).EnPoint.ptX = ax2
                                        Wall(pcnt).EnPoint.ptY = ay2
                                        pcnt = pcnt + 1
                                    End If
                                    Wall(pcnt).StPoint.ptX = dx2
                                    Wall(pcnt).StPoint.ptY = dy2
                                    Wall(pcnt).EnPoint.ptX = dx1
                                    Wall(pcnt).EnPoint.ptY = dy1
                                    scnt = 1
                                    pcnt = pcnt + 1
                                    list2.Add(j)
                                    GoTo NextStep7
                                End If
NextStep4:
                            Next j
                        End If
                        ' No line of either list touches the open end, so the trace looks for a
                        ' line to jump to. Candidates are lines of both lists for which
                        ' Hairetsu.JdgLineHolizonL returns True against the current segment and
                        ' which are not identical to it.
                        If scnt = 0 Then
                            j2 = 0
                            AL = 1000000
                            For j = 0 To UBound(sWall)
                                dx1 = sWall(j).StPoint.ptX
                                dy1 = sWall(j).StPoint.ptY
                                dx2 = sWall(j).EnPoint.ptX
                                dy2 = sWall(j).EnPoint.ptY
                                '同一座標チェック
                                If Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                        Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01) Then
                                    GoTo NextStep5
                                End If
                                ' Lines already taken in this step (list1) are excluded, and the
                                ' candidate must pass JdgLineHolizonL before its distances are
                                ' measured.
                                If list1.Contains(j) <> True And Hairetsu.JdgLineHolizonL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True Then
                                    '辺と辺が重なる時
                                    'まず、延長したい辺の選定
                                    Temp(0) = Math.Sqrt((ax2 - dx1) ^ 2 + (ay2 - dy1) ^ 2)
                                    ' Temp(0) and Temp(1) are the distances from the open end to
                                    ' the candidate's start and end. Temp(2) and Temp(3) are the
                                    ' distances from the current segment's start to the same two
                                    ' points.
                                    Temp(1) = Math.Sqrt((ax2 - dx2) ^ 2 + (ay2 - dy2) ^ 2)
                                    Temp(2) = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                                    Temp(3) = Math.Sqrt((ax1 - dx2) ^ 2 + (ay1 - dy2) ^ 2)
                                    ' An endpoint qualifies only if it is nearer the open end than
                                    ' the segment's start, that is, ahead of the open end. It must
                                    ' also beat the best so far (AL). Example: current
                                    ' (100,100)-(500,100) and candidate (700,100)-(1000,100) give
                                    ' Temp(0) 200 < Temp(2) 600, so (700,100) is chosen with AL
                                    ' 200. Temp(1) is 500, which does not beat AL.
                                    If Temp(0) < AL And Temp(0) < Temp(2) Then
                                        AL = Temp(0)
                                        NearWall.StPoint.ptX = dx1
                                        NearWall.StPoint.ptY = dy1
                                        NearWall.EnPoint.ptX = dx2
                                        NearWall.EnPoint.ptY = dy2
                                        new_id = j
                                        j2 = 1
                                    End If
                                    ' The chosen endpoint always becomes NearWall's start point,
                                    ' so a candidate reached at its end is flipped, as in the
                                    ' touching case.
                                    If Temp(1) < AL And Temp(1) < Temp(3) Then
                                        AL = Temp(1)
                                        NearWall.StPoint.ptX = dx2
                                        NearWall.StPoint.ptY = dy2
                                        NearWall.EnPoint.ptX = dx1
                                        NearWall.EnPoint.ptY = dy1
                                        new_id = j
                                        j2 = 1
                                    End If
                                End If
NextStep5:
                            Next j
                            ' sWall2 candidates compete through the same AL, so the nearest
                            ' endpoint over both lists wins. new_id2 records the index when an
                            ' sWall2 line wins.
                            For j = 0 To UBound(sWall2)
                                dx1 = sWall2(j).StPoint.ptX
                                dy1 = sWall2(j).StPoint.ptY
                                dx2 = sWall2(j).EnPoint.ptX
                                dy2 = sWall2(j).EnPoint.ptY
                                '同一座標チェック
                                If Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                        Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01) Then
                                    GoTo NextStep4A
                                End If
                                ' list2 excludes sWall2 lines already taken in this step, matching
                                ' the list1 check above.
                                If list2.Contains(j) <> True And Hairetsu.JdgLineHolizonL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True Then
                                    '辺と辺が重なる時
                                    'まず、延長したい辺の選定
                                    Temp(0) = Math.Sqrt((ax2 - dx1) ^ 2 + (ay2 - dy1) ^ 2)
                                    Temp(1) = Math.Sqrt((ax2 - dx2) ^ 2 + (ay2 - dy2) ^ 2)
                                    Temp(2) = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                                    Temp(3) = Math.Sqrt((ax1 - dx2) ^ 2 + (ay1 - dy2) ^ 2)
                                    If Temp(0) < AL And Temp(0) < Temp(2) Then
                                        AL = Temp(0)
                                        NearWall.StPoint.ptX = dx1
                                        NearWall.StPoint.ptY = dy1
                                        NearWall.EnPoint.ptX = dx2
                                        NearWall.EnPoint.ptY = dy2
                                        new_id2 = j
                                        j2 = 1
                                    End If
                                    If Temp(1) < AL And Temp(1) < Temp(3) Then
                                        AL = Temp(1)
                                        NearWall.StPoint.ptX = dx2
                                        NearWall.StPoint.ptY = dy2
                                        NearWall.EnPoint.ptX = dx1
                                        NearWall.EnPoint.ptY = dy1
                                        new_id2 = j
                                        j2 = 1
                                    End If
                                End If
NextStep4A:
                            Next j
                            ' Jump step. The gap from the open end to NearWall's start is stored
                            ' as its own segment, followed by NearWall. The gap alone is also
                            ' copied to Wall2, so the stRoomKaiko row later lists just these
                            ' jumps. pcnt grows by two, or by three on the first step.
                            If j2 = 1 Then
                                '延長終了
                                If ko = 0 Then
                                    ' On the first step the start line takes Wall(0); at that
                                    ' point pcnt is still 0, so this is the same slot the touching
                                    ' branches would use.
                                    Wall(0).StPoint.ptX = ax1
                                    Wall(0).StPoint.ptY = ay1
                                    Wall(0).EnPoint.ptX = ax2
                                    Wall(0).EnPoint.ptY = ay2
                                    pcnt = pcnt + 1
                                End If
                                ' The bridging segment runs from the open end (ax2, ay2) to
                                ' NearWall's start, so the loop stays continuous point to point.
                                Wall(pcnt).StPoint.ptX = ax2
                                Wall(pcnt).StPoint.ptY = ay2
                                Wall(pcnt).EnPoint.ptX = NearWall.StPoint.ptX
                                Wall(pcnt).EnPoint.ptY = NearWall.StPoint.ptY
                                Wall(pcnt + 1).StPoint.ptX = NearWall.StPoint.ptX
                                Wall(pcnt + 1).StPoint.ptY = NearWall.StPoint.ptY
                                Wall(pcnt + 1).EnPoint.ptX = NearWall.EnPoint.ptX
                                Wall(pcnt + 1).EnPoint.ptY = NearWall.EnPoint.ptY
                                ' Wall2 gets the same bridging segment as Wall(pcnt), indexed by
                                ' kcnt, which counts only jumps.
                                Wall2(kcnt).StPoint.ptX = ax2
                                Wall2(kcnt).StPoint.ptY = ay2
                                Wall2(kcnt).EnPoint.ptX = NearWall.StPoint.ptX
                                Wall2(kcnt).EnPoint.ptY = NearWall.StPoint.ptY
                                pcnt = pcnt + 2
                                kcnt = kcnt + 1
                                scnt = 1

                                ' new_id is tested first, so when both indices are set, only the
                                ' sWall index is added to a list.
                                If new_id <> -1 Then
                                    list1.Add(new_id)
                                ElseIf new_id2 <> -1 Then
                                    list2.Add(new_id2)
                                End If
                            End If
                        End If
NextStep7:
                        ' LastWall is reloaded from the newest segment in Wall. Both the closure
                        ' test and the next step's search read it.
                        If pcnt > 0 Then
                            LastWall.StPoint.ptX = Wall(pcnt - 1).StPoint.ptX
                            LastWall.StPoint.ptY = Wall(pcnt - 1).StPoint.ptY
                            LastWall.EnPoint.ptX = Wall(pcnt - 1).EnPoint.ptX
                            LastWall.EnPoint.ptY = Wall(pcnt - 1).EnPoint.ptY
                        End If
                        ko = ko + 1
                    End While
                End If
                ' Trims Wall to the segments actually written. With pcnt 0, nothing is written to
                ' the tables below.
                ReDim Preserve Wall(pcnt - 1)
                ' Only closed traces (pPnts 1) are stored, and open chains are dropped. kazu
                ' counts stored loops across both passes. Example: a four-wall room traced from
                ' its bottom line stores four segments in row kazu and no bridging segments.
                If pcnt > 0 And pPnts = 1 Then
                    For j = 0 To pcnt - 1
                        Hairetsu.stRoomAll(kazu, j).StPoint.ptX = Wall(j).StPoint.ptX
                        Hairetsu.stRoomAll(kazu, j).StPoint.ptY = Wall(j).StPoint.ptY
                        Hairetsu.stRoomAll(kazu, j).EnPoint.ptX = Wall(j).EnPoint.ptX
                        Hairetsu.stRoomAll(kazu, j).EnPoint.ptY = Wall(j).EnPoint.ptY
                        If j = 0 Then
                            sPnt(kazu).ptX = Wall(j).StPoint.ptX
                            sPnt(kazu).ptY = Wall(j).StPoint.ptY
                        End If
                    Next j
                    If kcnt > 0 Then
                        For j = 0 To kcnt - 1
                            Hairetsu.stRoomKaiko(kazu, j).StPoint.ptX = Wall2(j).StPoint.ptX
                            Hairetsu.stRoomKaiko(kazu, j).StPoint.ptY = Wall2(j).StPoint.ptY
                            Hairetsu.stRoomKaiko(kazu, j).EnPoint.ptX = Wall2(j).EnPoint.ptX
                            Hairetsu.stRoomKaiko(kazu, j).EnPoint.ptY = Wall2(j).EnPoint.ptY
                        Next j
                    End If
                    kazu = kazu + 1
                End If
            End If
        Next i
        list1.Clear()
        list2.Clear()

        'Wall2側の始め
        For i = 0 To UBound(sWall2)
            ' Fourth pass repeats the trace from every sWall2 line and appends to the same tables
            ' after the sWall results. The same room can therefore be stored once for each start
            ' line that closes it; the duplicate removal below handles that.
            ReDim Wall(n * 10)
            ReDim Wall2(n * 10)
            pPnts = 0
            list2.Clear()
            If list2.Contains(i) <> True Then
                ax1 = sWall2(i).StPoint.ptX
                ay1 = sWall2(i).StPoint.ptY
                ax2 = sWall2(i).EnPoint.ptX
                ay2 = sWall2(i).EnPoint.ptY
                sx1 = ax1
                sy1 = ay1
                sx2 = ax2
                sy2 = ay2

                ko = 0
                scnt = 1
                pcnt = 0
                kcnt = 0
                new_id = -1
                new_id2 = -1
                ' As in the first trace, a start line at the origin is treated as an empty slot
                ' and is not traced.
                If ax1 <> 0 Or ay1 <> 0 Then
                    While scnt = 1 And pcnt <= n * 2 And ko <= n * 2
                        list1.Clear()
                        list2.Clear()
                        scnt = 0
                        If Math.Abs(LastWall.EnPoint.ptX - sx1) < 0.01 And Math.Abs(LastWall.EnPoint.ptY - sy1) < 0.01 Then
                            pPnts = 1
                            Exit While
                        End If
                        If Math.Abs(LastWall.EnPoint.ptX - sx2) < 0.01 And Math.Abs(LastWall.EnPoint.ptY - sy2) < 0.01 Then
                            pPnts = 1
                            Exit While
                        End If
                        If ko <> 0 Then
                            ax1 = LastWall.StPoint.ptX
                            ay1 = LastWall.StPoint.ptY
                            ax2 = LastWall.EnPoint.ptX
                            ay2 = LastWall.EnPoint.ptY
                        End If
                        ' Search order matches the first trace: sWall lines touching the open end,
                        ' then sWall2 lines, then a bridging jump to the nearest line ahead.
                        For j = 0 To UBound(sWall)
                            dx1 = sWall(j).StPoint.ptX
                            dy1 = sWall(j).StPoint.ptY
                            dx2 = sWall(j).EnPoint.ptX
                            dy2 = sWall(j).EnPoint.ptY
                            '同一座標チェック
                            If (Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                    Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01)) Or list1.Contains(j) Then
                                GoTo NextStep5B
                            End If
                            If Math.Abs(ax2 - dx1) < 0.1 And Math.Abs(ay2 - dy1) < 0.1 Then
                                If ko = 0 Then
                                    Wall(pcnt).StPoint.ptX = ax1
                                    Wall(pcnt).StPoint.ptY = ay1
                                    Wall(pcnt).EnPoint.ptX = ax2
                                    Wall(pcnt).EnPoint.ptY = ay2
                                    pcnt = pcnt + 1
                                End If
                                Wall(pcnt).StPoint.ptX = dx1
                                Wall(pcnt).StPoint.ptY = dy1
                                Wall(pcnt).EnPoint.ptX = dx2
                                Wall(pcnt).EnPoint.ptY = dy2
                                scnt = 1
                                pcnt = pcnt + 1
                                list1.Add(j)
                                GoTo NextStep7B
                            End If
                            If Math.Abs(ax2 - dx2) < 0.1 And Math.Abs(ay2 - dy2) < 0.1 Then
                                If ko = 0 Then
                                    Wall(pcnt).StPoint.ptX = ax1
                                    Wall(pcnt).StPoint.ptY = ay1
                                    Wall(pcnt).EnPoint.ptX = ax2
                                    Wall(pcnt).EnPoint.ptY = ay2
                                    pcnt = pcnt + 1
                                End If
                                Wall(pcnt).StPoint.ptX = dx2
                                Wall(pcnt).StPoint.ptY = dy2
                                Wall(pcnt).EnPoint.ptX = dx1
                                Wall(pcnt).EnPoint.ptY = dy1
                                scnt = 1
                                pcnt = pcnt + 1
                                list1.Add(j)
                                GoTo NextStep7B
                            End If
NextStep5B:
                        Next j
                        If scnt = 0 Then
                            For j = 0 To UBound(sWall2)
                                dx1 = sWall2(j).StPoint.ptX
                                dy1 = sWall2(j).StPoint.ptY
                                dx2 = sWall2(j).EnPoint.ptX
                                dy2 = sWall2(j).EnPoint.ptY
                                '同一座標チェック
                                If (Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                        Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01)) Or list2.Contains(j) Then
                                    GoTo NextStep4B
                                End If
                                If Math.Abs(ax2 - dx1) < 0.1 And Math.Abs(ay2 - dy1) < 0.1 Then
                                    If ko = 0 Then
                                        Wall(pcnt).StPoint.ptX = ax1
                                        Wall(pcnt).StPoint.ptY = ay1
                                        Wall(pcnt).EnPoint.ptX = ax2
                                        Wall(pcnt).EnPoint.ptY = ay2
                                        pcnt = pcnt + 1
                                    End If
                                    Wall(pcnt).StPoint.ptX = dx1
                                    Wall(pcnt).StPoint.ptY = dy1
                                    Wall(pcnt).EnPoint.ptX = dx2
                                    Wall(pcnt).EnPoint.ptY = dy2
                                    scnt = 1
                                    pcnt = pcnt + 1
                                    list2.Add(j)
                                    GoTo NextStep7B
                                End If
                                If Math.Abs(ax2 - dx2) < 0.1 And Math.Abs(ay2 - dy2) < 0.1 Then
                                    If ko = 0 Then
                                        Wall(pcnt).StPoint.ptX = ax1
                                        Wall(pcnt).StPoint.ptY = ay1
                                        Wall(pcnt).EnPoint.ptX = ax2
                                        Wall(pcnt).EnPoint.ptY = ay2
                                        pcnt = pcnt + 1
                                    End If
                                    Wall(pcnt).StPoint.ptX = dx2
                                    Wall(pcnt).StPoint.ptY = dy2
                                    Wall(pcnt).EnPoint.ptX = dx1
                                    Wall(pcnt).EnPoint.ptY = dy1
                                    scnt = 1
                                    pcnt = pcnt + 1
                                    list2.Add(j)
                                    GoTo NextStep7B
                                End If
NextStep4B:
                            Next j
                        End If
                        ' The bridging rules, the AL comparison and the flipping of NearWall are
                        ' the same as in the first trace.
                        If scnt = 0 Then
                            j2 = 0
                            AL = 1000000
                            For j = 0 To UBound(sWall)
                                dx1 = sWall(j).StPoint.ptX
                                dy1 = sWall(j).StPoint.ptY
                                dx2 = sWall(j).EnPoint.ptX
                                dy2 = sWall(j).EnPoint.ptY
                                '同一座標チェック
                                If Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                        Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01) Then
                                    GoTo NextStep5C
                                End If
                                If list1.Contains(j) <> True And Hairetsu.JdgLineHolizonL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True Then
                                    '辺と辺が重なる時
                                    'まず、延長したい辺の選定
                                    Temp(0) = Math.Sqrt((ax2 - dx1) ^ 2 + (ay2 - dy1) ^ 2)
                                    Temp(1) = Math.Sqrt((ax2 - dx2) ^ 2 + (ay2 - dy2) ^ 2)
                                    Temp(2) = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                                    Temp(3) = Math.Sqrt((ax1 - dx2) ^ 2 + (ay1 - dy2) ^ 2)
                                    If Temp(0) < AL And Temp(0) < Temp(2) Then
                                        AL = Temp(0)
                                        NearWall.StPoint.ptX = dx1
                                        NearWall.StPoint.ptY = dy1
                                        NearWall.EnPoint.ptX = dx2
                                        NearWall.EnPoint.ptY = dy2
                                        new_id = j
                                        j2 = 1
                                    End If
                                    If Temp(1) < AL And Temp(1) < Temp(3) Then
                                        AL = Temp(1)
                                        NearWall.StPoint.ptX = dx2
                                        NearWall.StPoint.ptY = dy2
                                        NearWall.EnPoint.ptX = dx1
                                        NearWall.EnPoint.ptY = dy1
                                        new_id = j
                                        j2 = 1
                                    End If
                                End If
NextStep5C:
                            Next j
                            For j = 0 To UBound(sWall2)
                                dx1 = sWall2(j).StPoint.ptX
                                dy1 = sWall2(j).StPoint.ptY
                                dx2 = sWall2(j).EnPoint.ptX
                                dy2 = sWall2(j).EnPoint.ptY
                                '同一座標チェック
                                If Math.Abs(dx1 - ax1) < 0.01 And Math.Abs(dy1 - ay1) < 0.01 And (Math.Abs(dx2 - ax2) < 0.01 And Math.Abs(dy2 - ay2) < 0.01) Or
                                        Math.Abs(dx2 - ax1) < 0.01 And Math.Abs(dy2 - ay1) < 0.01 And (Math.Abs(dx1 - ax2) < 0.01 And Math.Abs(dy1 - ay2) < 0.01) Then
                                    GoTo NextStep4C
                                End If
                                If list2.Contains(j) <> True And Hairetsu.JdgLineHolizonL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True Then
                                    '辺と辺が重なる時
                                    'まず、延長したい辺の選定
                                    Temp(0) = Math.Sqrt((ax2 - dx1) ^ 2 + (ay2 - dy1) ^ 2)
                                    Temp(1) = Math.Sqrt((ax2 - dx2) ^ 2 + (ay2 - dy2) ^ 2)
                                    Temp(2) = Math.Sqrt((ax1 - dx1) ^ 2 + (ay1 - dy1) ^ 2)
                                    Temp(3) = Math.Sqrt((ax1 - dx2) ^ 2 + (ay1 - dy2) ^ 2)
                                    If Temp(0) < AL And Temp(0) < Temp(2) Then
                                        AL = Temp(0)
                                        NearWall.StPoint.ptX = dx1
                                        NearWall.StPoint.ptY = dy1
                                        NearWall.EnPoint.ptX = dx2
                                        NearWall.EnPoint.ptY = dy2
                                        new_id2 = j
                                        j2 = 1
                                    End If
                                    If Temp(1) < AL And Temp(1) < Temp(3) Then
                                        AL = Temp(1)
                                        NearWall.StPoint.ptX = dx2
                                        NearWall.StPoint.ptY = dy2
                                        NearWall.EnPoint.ptX = dx1
                                        NearWall.EnPoint.ptY = dy1
                                        new_id2 = j
                                        j2 = 1
                                    End If
                                End If
NextStep4C:
                            Next j
                            If j2 = 1 Then
                                '延長終了
                                If ko = 0 Then
                                    Wall(0).StPoint.ptX = ax1
                                    Wall(0).StPoint.ptY = ay1
                                    Wall(0).EnPoint.ptX = ax2
                                    Wall(0).EnPoint.ptY = ay2
                                    pcnt = pcnt + 1
                                End If
                                Wall(pcnt).StPoint.ptX = ax2
                                Wall(pcnt).StPoint.ptY = ay2
                                Wall(pcnt).EnPoint.ptX = NearWall.StPoint.ptX
                                Wall(pcnt).EnPoint.ptY = NearWall.StPoint.ptY
                                Wall(pcnt + 1).StPoint.ptX = NearWall.StPoint.ptX
                                Wall(pcnt + 1).StPoint.ptY = NearWall.StPoint.ptY
                                Wall(pcnt + 1).EnPoint.ptX = NearWall.EnPoint.ptX
                                Wall(pcnt + 1).EnPoint.ptY = NearWall.EnPoint.ptY
                                Wall2(kcnt).StPoint.ptX = ax2
                                Wall2(kcnt).StPoint.ptY = ay2
                                Wall2(kcnt).EnPoint.ptX = NearWall.StPoint.ptX
                                Wall2(kcnt).EnPoint.ptY = NearWall.StPoint.ptY
                                pcnt = pcnt + 2
                                kcnt = kcnt + 1
                                scnt = 1

                                If new_id <> -1 Then
                                    list1.Add(new_id)
                                ElseIf new_id2 <> -1 Then
                                    list2.Add(new_id2)
                                End If
                            End If
                        End If
' Same bookkeeping as NextStep7: LastWall follows the newest segment before the next closure test.
NextStep7B:
                        If pcnt > 0 Then
                            LastWall.StPoint.ptX = Wall(pcnt - 1).StPoint.ptX
                            LastWall.StPoint.ptY = Wall(pcnt - 1).StPoint.ptY
                            LastWall.EnPoint.ptX = Wall(pcnt - 1).EnPoint.ptX
                            LastWall.EnPoint.ptY = Wall(pcnt - 1).EnPoint.ptY
                        End If
                        ko = ko + 1
                    End While
                End If
                ReDim Preserve Wall(pcnt - 1)
                ' Closed traces started from sWall2 continue the kazu numbering after those
                ' started from sWall, in the same stRoomAll and stRoomKaiko tables.
                If pcnt > 0 And pPnts = 1 Then
                    For j = 0 To pcnt - 1
                        Hairetsu.stRoomAll(kazu, j).StPoint.ptX = Wall(j).StPoint.ptX
                        Hairetsu.stRoomAll(kazu, j).StPoint.ptY = Wall(j).StPoint.ptY
                        Hairetsu.stRoomAll(kazu, j).EnPoint.ptX = Wall(j).EnPoint.ptX
                        Hairetsu.stRoomAll(kazu, j).EnPoint.ptY = Wall(j).EnPoint.ptY
                        If j = 0 Then
                            sPnt(kazu).ptX = Wall(j).StPoint.ptX
                            sPnt(kazu).ptY = Wall(j).StPoint.ptY
                        End If
                    Next j
                    If kcnt > 0 Then
                        For j = 0 To kcnt - 1
                            Hairetsu.stRoomKaiko(kazu, j).StPoint.ptX = Wall2(j).StPoint.ptX
                            Hairetsu.stRoomKaiko(kazu, j).StPoint.ptY = Wall2(j).StPoint.ptY
                            Hairetsu.stRoomKaiko(kazu, j).EnPoint.ptX = Wall2(j).EnPoint.ptX
                            Hairetsu.stRoomKaiko(kazu, j).EnPoint.ptY = Wall2(j).EnPoint.ptY
                        Next j
                    End If
                    kazu = kazu + 1
                End If
            End If
        Next i

        '重複壁面の除去(1)****************************************************
        ReDim Hairetsu.stRoomAll2(kazu - 1, Hairetsu.stRoomAll.GetLength(1) - 1)
        ' stRoomKaiko2 gets one row per stored loop (kazu rows) and as many columns as stRoomAll,
        ' the same shape as stRoomAll2 above.
        ReDim Hairetsu.stRoomKaiko2(kazu - 1, Hairetsu.stRoomAll.GetLength(1) - 1)
        If Hairetsu.stRoomAll IsNot Nothing Then
            ' Every row of stRoomAll is scanned, not just the kazu filled ones. Empty rows give
            ' ptn -1 and their vertex loop does not run.
            b = Hairetsu.stRoomAll.GetLength(0) - 1
            For i = 0 To b
                ptn = -1
                ' ptn becomes the index of the last segment in row i. The count stops at the first
                ' segment that starts at the origin.
                For j = 0 To Hairetsu.stRoomAll.GetLength(1) - 1
                    If Hairetsu.stRoomAll(i, j).StPoint.ptX = 0 And Hairetsu.stRoomAll(i, j).StPoint.ptY = 0 Then Exit For
                    ptn = ptn + 1
                Next j
                For j = 0 To ptn
                    ax1 = Hairetsu.stRoomAll(i, j).StPoint.ptX
                    ay1 = Hairetsu.stRoomAll(i, j).StPoint.ptY
                    If ax1 = 0 And ay1 = 0 Then GoTo NextScan1
                    k2 = 0
                    ' For one vertex of loop i, every other loop k with a segment starting or
                    ' ending within 0.01 of that vertex is recorded in sRoom2(i, ...) as k + 1.
                    ' The plus one lets 0 mean an empty cell.
                    For k = 0 To Hairetsu.stRoomAll.GetLength(0) - 1
                        flg = 0
                        If k <> i Then
                            kzu = -1
                            For m = 0 To Hairetsu.stRoomAll.GetLength(1) - 1
                                If Hairetsu.stRoomAll(k, m).StPoint.ptX = 0 And Hairetsu.stRoomAll(k, m).StPoint.ptY = 0 Then Exit For
                                kzu = kzu + 1
                            Next m
                            For m = 0 To kzu
                                dx1 = Hairetsu.stRoomAll(k, m).StPoint.ptX
                                dy1 = Hairetsu.stRoomAll(k, m).StPoint.ptY
                                dx2 = Hairetsu.stRoomAll(k, m).EnPoint.ptX
                                dy2 = Hairetsu.stRoomAll(k, m).EnPoint.ptY

                                ' Both the start and the end point of each segment of loop k are
                                ' compared, so reversed walking order does not hide a shared
                                ' vertex.
                                If Math.Abs(ax1 - dx1) < 0.01 And Math.Abs(ay1 - dy1) < 0.01 Then
                                    flg = 1
                                    Exit For
                                End If
                                If Math.Abs(ax1 - dx2) < 0.01 And Math.Abs(ay1 - dy2) < 0.01 Then
                                    flg = 1
                                    Exit For
                                End If
                            Next m
                            If flg = 1 Then
                                ' k2 restarts at 0 for every vertex j, so the entries for a later
                                ' vertex overwrite those of an earlier one, starting from column
                                ' 0.
                                sRoom2(i, k2) = k + 1
                                k2 = k2 + 1
                            End If
                        End If
                    Next k
                    ' flg here holds the value left by the last k examined in the loop above, not
                    ' by the whole scan.
                    If flg = 1 Then Exit For
NextScan1:
                Next j
            Next i
        End If
        ' Second step of the duplicate removal. Loops are kept in row order, and each kept loop
        ' puts every loop recorded in its sRoom2 row into list1, so those are not kept later.
        ' Example: if rows 0, 3 and 5 share vertices, row 0 is copied and rows 3 and 5 are
        ' skipped.
        list1.Clear()
        If Hairetsu.stRoomAll IsNot Nothing Then
            b = Hairetsu.stRoomAll.GetLength(0) - 1
            k2t = 0
            For i = 0 To b
                If list1.Contains(i) <> True Then
                    ' sRoom2 entries are 1-based, so the stored value minus one is the stRoomAll
                    ' row to skip.
                    For j = 0 To sRoom2.GetLength(1) - 1
                        If sRoom2(i, j) > 0 Then
                            list1.Add(sRoom2(i, j) - 1)
                        End If
                    Next j
                    ptn = -1
                    For j = 0 To Hairetsu.stRoomAll.GetLength(1) - 1
                        If Hairetsu.stRoomAll(i, j).StPoint.ptX = 0 And Hairetsu.stRoomAll(i, j).StPoint.ptY = 0 Then Exit For
                        ptn = ptn + 1
                    Next j
                    For j = 0 To ptn
                        ax1 = Hairetsu.stRoomAll(i, j).StPoint.ptX
                        ay1 = Hairetsu.stRoomAll(i, j).StPoint.ptY
                        ax2 = Hairetsu.stRoomAll(i, j).EnPoint.ptX
                        ay2 = Hairetsu.stRoomAll(i, j).EnPoint.ptY
                        ' The kept loop is copied into the next free row k2t of stRoomAll2,
                        ' keeping its segment order.
                        Hairetsu.stRoomAll2(k2t, j).StPoint.ptX = ax1
                        Hairetsu.stRoomAll2(k2t, j).StPoint.ptY = ay1
                        Hairetsu.stRoomAll2(k2t, j).EnPoint.ptX = ax2
                        Hairetsu.stRoomAll2(k2t, j).EnPoint.ptY = ay2
                    Next j

                    ' Bridging segments are copied for the same count ptn as the loop's segments.
                    ' Cells beyond the real jumps are origin cells in stRoomKaiko and stay so in
                    ' stRoomKaiko2.
                    For j = 0 To ptn
                        ax1 = Hairetsu.stRoomKaiko(i, j).StPoint.ptX
                        ay1 = Hairetsu.stRoomKaiko(i, j).StPoint.ptY
                        ax2 = Hairetsu.stRoomKaiko(i, j).EnPoint.ptX
                        ay2 = Hairetsu.stRoomKaiko(i, j).EnPoint.ptY
                        Hairetsu.stRoomKaiko2(k2t, j).StPoint.ptX = ax1
                        Hairetsu.stRoomKaiko2(k2t, j).StPoint.ptY = ay1
                        Hairetsu.stRoomKaiko2(k2t, j).EnPoint.ptX = ax2
                        Hairetsu.stRoomKaiko2(k2t, j).EnPoint.ptY = ay2
                    Next j
                    ' k2t also advances for empty rows past kazu, but those rows have ptn -1 and
                    ' write nothing.
                    k2t = k2t + 1
                End If
            Next i
        End If

        '(2)の始め

        'stRoomAll2()には、廊下・通路、居室、階段、会議室、談話室、特別室の区別がなく、重複壁が除去されている

        '座標を元にした室名との関連づけ
        n = UBound(Hairetsu.stEnterMojiH) + UBound(Hairetsu.stEnterMojiV) + 1
        ' n is the total number of text entries minus one. Example: 3 horizontal and 2 vertical
        ' entries give 2 + 1 + 1 = 4, so EnterMoji gets five slots. n falls below 0 only when both
        ' lists are empty, and then the method ends after a message.
        If n < 0 Then
            MessageBox.Show("室名が入力されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ReDim Hairetsu.EnterMoji(n)
        cnt = 0
        Dim EchMoji As String
        ' Horizontal entries are taken first, then vertical ones, packed with cnt. Each keeps its
        ' Scale and position so it can be placed against the loops later.
        For i = 0 To UBound(Hairetsu.stEnterMojiH)
            EchMoji = Hairetsu.stEnterMojiH(i).Moji.EchMoji
            ' Entries that IsNumeric accepts are left out, so a purely numeric text never names a
            ' room.
            If IsNumeric(EchMoji) <> True Then
                Hairetsu.EnterMoji(cnt).Scale = Hairetsu.stEnterMojiH(i).Scale
                Hairetsu.EnterMoji(cnt).Moji.EchMoji = EchMoji
                Hairetsu.EnterMoji(cnt).Moji.ptX = Hairetsu.stEnterMojiH(i).Moji.ptX
                Hairetsu.EnterMoji(cnt).Moji.ptY = Hairetsu.stEnterMojiH(i).Moji.ptY
                cnt = cnt + 1
            End If
        Next i
        For i = 0 To UBound(Hairetsu.stEnterMojiV)
            EchMoji = Hairetsu.stEnterMojiV(i).Moji.EchMoji
            If IsNumeric(EchMoji) <> True Then
                Hairetsu.EnterMoji(cnt).Scale = Hairetsu.stEnterMojiV(i).Scale
                Hairetsu.EnterMoji(cnt).Moji.EchMoji = Hairetsu.stEnterMojiV(i).Moji.EchMoji
                Hairetsu.EnterMoji(cnt).Moji.ptX = Hairetsu.stEnterMojiV(i).Moji.ptX
                Hairetsu.EnterMoji(cnt).Moji.ptY = Hairetsu.stEnterMojiV(i).Moji.ptY
                cnt = cnt + 1
            End If
        Next i
        ' Trims EnterMoji to the kept entries. If every entry was numeric, it becomes empty and no
        ' loop gets a label.
        ReDim Preserve Hairetsu.EnterMoji(cnt - 1)

        Dim Rouka As Integer
        Dim Kaidan As Integer
        Dim Room As Integer
        Dim OK As Integer
        Dim sc1 As Double

        Rouka = -1 '廊下・通路数
        Kaidan = -1 '階段数
        Room = -1 '居室数

        'stRoomAll2()を廊下・通路、階段、会議室、談話室、特別室、居室に区別して、格納
        'stRoomRouka、stRoomRoukaOfst、stKaikan、stKaikanOfst、stDanwa、stDanwaOfst、stTokubetu、stTokubetuOfstの作成
        ReDim Hairetsu.stRoomRouka(1, Hairetsu.stRoomAll2.GetLength(1) - 1)
        ' Corridor tables have two rows (0 and 1) and stair tables three, matching the limits
        ' enforced below. All share the column count of stRoomAll2, so cell j of any table lines
        ' up with segment j of a loop.
        ReDim Hairetsu.stRoomRoukaOfst(1, Hairetsu.stRoomAll2.GetLength(1) - 1)
        ReDim Hairetsu.stRoomKaidan(2, Hairetsu.stRoomAll2.GetLength(1) - 1)
        '*************
        ReDim Hairetsu.stRoomEach(Hairetsu.stRoomAll2.GetLength(0) - 1, Hairetsu.stRoomAll2.GetLength(1) - 1)
        ' stRoomEach and stKaikoEach get one row per loop in stRoomAll2. stRoomChoice and
        ' stKaikoChoice are single rows.
        ReDim Hairetsu.stRoomChoice(Hairetsu.stRoomAll2.GetLength(1) - 1)
        '*************
        ReDim Hairetsu.stKaikoRouka(1, Hairetsu.stRoomAll2.GetLength(1) - 1)
        ReDim Hairetsu.stKaikoKaidan(2, Hairetsu.stRoomAll2.GetLength(1) - 1)
        ReDim Hairetsu.stKaikoEach(Hairetsu.stRoomAll2.GetLength(0) - 1, Hairetsu.stRoomAll2.GetLength(1) - 1)
        ReDim Hairetsu.stKaikoChoice(Hairetsu.stRoomAll2.GetLength(1) - 1)

        '*************
        ReDim Hairetsu.stKaikoENTEach(Hairetsu.stRoomAll2.GetLength(0) - 1, 2)
        ' stKaikoENTEach holds up to three entrance openings per room (columns 0 to 2).
        ' stKaikoENTKaidan holds one per stair (column 0).
        ReDim Hairetsu.stKaikoENTKaidan(2, 0)
        '*************
        Dim stRoomRouka2(1, Hairetsu.stRoomAll2.GetLength(1) - 1) As Hairetsu.Line
        ' stRoomAll3 receives, in order, the loops that pass the containment test below.
        ' stRoomRouka2 is a scratch copy of the corridor offset lines that is split at each room
        ' entrance without touching stRoomRoukaOfst.
        ReDim Hairetsu.stRoomAll3(Hairetsu.stRoomAll2.GetLength(0) - 1, Hairetsu.stRoomAll2.GetLength(1) - 1)

        ' cnt now counts loops copied into stRoomAll3, and b is the last row index of stRoomAll2.
        cnt = 0
        b = Hairetsu.stRoomAll2.GetLength(0) - 1
        For i = 0 To b
            ptn = -1
            For j = 0 To Hairetsu.stRoomAll2.GetLength(1) - 1
                If Hairetsu.stRoomAll2(i, j).StPoint.ptX = 0 And Hairetsu.stRoomAll2(i, j).StPoint.ptY = 0 Then Exit For
                ptn = ptn + 1
            Next j
            ' Loops of a single segment (ptn 0) are not classified. Calculation2D.LineBoundary is
            ' called with the last segment index before MyCal's Bound arrays receive this loop's
            ' segments, which the JdgPntInPoly3 calls below test against.
            If ptn > 0 Then
                Calculation2D.LineBoundary(ptn)
                For j = 0 To ptn
                    ax1 = Hairetsu.stRoomAll2(i, j).StPoint.ptX
                    ay1 = Hairetsu.stRoomAll2(i, j).StPoint.ptY
                    ax2 = Hairetsu.stRoomAll2(i, j).EnPoint.ptX
                    ay2 = Hairetsu.stRoomAll2(i, j).EnPoint.ptY
                    Hairetsu.MyCal.BoundX1(j) = ax1
                    Hairetsu.MyCal.BoundY1(j) = ay1
                    Hairetsu.MyCal.BoundX2(j) = ax2
                    Hairetsu.MyCal.BoundY2(j) = ay2
                Next j
                '近接する部屋の壁と壁の間で陰面処理をする
                OK = 0
                ' The loop is dropped when any start point of any other loop passes JdgPntInPoly3
                ' against it. Only loops with no other loop's vertex inside them go on to
                ' labelling.
                For k = 0 To b
                    If k <> i Then
                        kzu = -1
                        For m = 0 To Hairetsu.stRoomAll2.GetLength(1) - 1
                            If Hairetsu.stRoomAll2(k, m).StPoint.ptX = 0 And Hairetsu.stRoomAll2(k, m).StPoint.ptY = 0 Then Exit For
                            kzu = kzu + 1
                        Next m
                        For m = 0 To kzu
                            ax1 = Hairetsu.stRoomAll2(k, m).StPoint.ptX
                            ay1 = Hairetsu.stRoomAll2(k, m).StPoint.ptY
                            If Hairetsu.MyCal.JdgPntInPoly3(ax1, ay1) = True Then
                                OK = 1
                            End If
                        Next m
                    End If
                Next k
                ' A kept loop is copied to stRoomAll3 and then tested against every label point. A
                ' loop holding two labels is therefore classified twice.
                If OK = 0 Then
                    For j = 0 To ptn
                        Hairetsu.stRoomAll3(cnt, j).StPoint.ptX = Hairetsu.stRoomAll2(i, j).StPoint.ptX
                        Hairetsu.stRoomAll3(cnt, j).StPoint.ptY = Hairetsu.stRoomAll2(i, j).StPoint.ptY
                        Hairetsu.stRoomAll3(cnt, j).EnPoint.ptX = Hairetsu.stRoomAll2(i, j).EnPoint.ptX
                        Hairetsu.stRoomAll3(cnt, j).EnPoint.ptY = Hairetsu.stRoomAll2(i, j).EnPoint.ptY
                    Next j
                    cnt = cnt + 1
                    ' OK is reset but is not read again for this loop.
                    OK = 0
                    For k = 0 To UBound(Hairetsu.EnterMoji)
                        ' Label coordinates are scaled by the label's Scale over MainScale before
                        ' the test. Example: Scale 100 with a MainScale of 50 gives factor 2, so a
                        ' label at (1200, 800) is tested at (2400, 1600).
                        sc1 = Hairetsu.EnterMoji(k).Scale / MainScale
                        ax1 = Hairetsu.EnterMoji(k).Moji.ptX * sc1
                        ay1 = Hairetsu.EnterMoji(k).Moji.ptY * sc1
                        If Hairetsu.MyCal.JdgPntInPoly3(ax1, ay1) Then
                            EchMoji = Hairetsu.EnterMoji(k).Moji.EchMoji
                            ' The patterns are tried in order: corridor, stair, ChoiceRoom. A text
                            ' matching both the corridor pattern and ChoiceRoom becomes a
                            ' corridor, and a text matching none becomes an ordinary room.
                            If System.Text.RegularExpressions.Regex.IsMatch(EchMoji, "廊下|通路") = True Then
                                Rouka = Rouka + 1
                                ' Only corridors 0 and 1 are stored. Unlike Kaidan below, Rouka is
                                ' not decremented for a refused corridor, so a third corridor
                                ' label leaves it at 2.
                                If Rouka < 2 Then
                                    ReDim Tb(ptn)
                                    For j = 0 To ptn
                                        Hairetsu.stRoomRouka(Rouka, j).StPoint.ptX = Hairetsu.stRoomAll2(i, j).StPoint.ptX 'stRoomRouka、stRoomRoukaOfst　廊下・通路としてStPoint.ptX側の右側に設定する
                                        Hairetsu.stRoomRouka(Rouka, j).StPoint.ptY = Hairetsu.stRoomAll2(i, j).StPoint.ptY
                                        Hairetsu.stRoomRouka(Rouka, j).EnPoint.ptX = Hairetsu.stRoomAll2(i, j).EnPoint.ptX
                                        Hairetsu.stRoomRouka(Rouka, j).EnPoint.ptY = Hairetsu.stRoomAll2(i, j).EnPoint.ptY
                                        Tb(j).StPoint.ptX = Hairetsu.stRoomRouka(Rouka, j).StPoint.ptX
                                        Tb(j).StPoint.ptY = Hairetsu.stRoomRouka(Rouka, j).StPoint.ptY
                                        Tb(j).EnPoint.ptX = Hairetsu.stRoomRouka(Rouka, j).EnPoint.ptX
                                        Tb(j).EnPoint.ptY = Hairetsu.stRoomRouka(Rouka, j).EnPoint.ptY
                                    Next j
                                    ' The corridor outline is loaded into MyCal with LengthDft 100
                                    ' before ChckLine is evaluated on it.
                                    n = UBound(Tb)
                                    Calculation2D.LineBoundary(n)
                                    Hairetsu.MyCal.LengthDft = 100
                                    For j = 0 To n
                                        Hairetsu.MyCal.BoundX1(j) = Tb(j).StPoint.ptX
                                        Hairetsu.MyCal.BoundY1(j) = Tb(j).StPoint.ptY
                                        Hairetsu.MyCal.BoundX2(j) = Tb(j).EnPoint.ptX
                                        Hairetsu.MyCal.BoundY2(j) = Tb(j).EnPoint.ptY
                                    Next j
                                    ' When ChckLine returns False, Tb2 is Tb walked backwards:
                                    ' segment order is reversed and each segment is flipped.
                                    ' Example: A→B, B→C, C→A becomes A→C, C→B, B→A.
                                    If Hairetsu.MyCal.ChckLine = True Then
                                        Tb2 = Tb
                                    Else
                                        n = UBound(Tb)
                                        ReDim Tb2(n)
                                        For j = 0 To n
                                            ax1 = Tb(j).StPoint.ptX
                                            ay1 = Tb(j).StPoint.ptY
                                            ax2 = Tb(j).EnPoint.ptX
                                            ay2 = Tb(j).EnPoint.ptY
                                            Tb2(n - j).StPoint.ptX = ax2
                                            Tb2(n - j).StPoint.ptY = ay2
                                            Tb2(n - j).EnPoint.ptX = ax1
                                            Tb2(n - j).EnPoint.ptY = ay1
                                        Next j
                                    End If
                                    ' OffsetMake is tried with CrdrDist, then half, a quarter and
                                    ' finally 100. A try fails when OffSqr stays 0 or SqareSum has
                                    ' more than one element. crDistA keeps the distance that
                                    ' worked, or 0 if none did. Example: CrdrDist 600 tries 600,
                                    ' 300, 150 and 100.
                                    OffSqr = 0
                                    crDistA = 0
                                    ModelWork.OffsetMake(Tb2, CrdrDist, OffSqr)
                                    If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                                        MessageBox.Show("廊下通行位置を壁から1/2に調整しました。")
                                        OffSqr = 0
                                        ModelWork.OffsetMake(Tb2, CrdrDist / 2, OffSqr)
                                        If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                                            MessageBox.Show("１／４をトライ")
                                            OffSqr = 0
                                            ModelWork.OffsetMake(Tb2, CrdrDist / 4, OffSqr)
                                            If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                                                MessageBox.Show("１００をトライ")
                                                OffSqr = 0
                                                ModelWork.OffsetMake(Tb2, 100, OffSqr)
                                                If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                                                    ' When all four tries fail, only a message is shown.
                                                    ' crDistA stays 0 and the code goes on to copy
                                                    ' lnLstSum below.
                                                    MessageBox.Show("No." & i & "　有効な領域を算出できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                Else
                                                    crDistA = 100
                                                End If
                                            Else
                                                crDistA = CrdrDist / 4
                                            End If
                                        Else
                                            crDistA = CrdrDist / 2
                                        End If
                                    Else
                                        crDistA = CrdrDist
                                    End If
                                    '廊下(通路）のオフセット壁をstRoomRoukaOfst()へ登録
                                    kzu = -1
                                    ' lnLstSum row 0 is read as the offset result of the last
                                    ' OffsetMake call. It is counted up to its first origin
                                    ' segment and copied into this corridor's row of
                                    ' stRoomRoukaOfst.
                                    For m = 0 To Hairetsu.lnLstSum.GetLength(1) - 1
                                        If Hairetsu.lnLstSum(0, m).StPoint.ptX = 0 And Hairetsu.lnLstSum(0, m).StPoint.ptY = 0 Then Exit For
                                        kzu = kzu + 1
                                    Next m
                                    For m = 0 To kzu
                                        Hairetsu.stRoomRoukaOfst(Rouka, m).StPoint.ptX = Hairetsu.lnLstSum(0, m).StPoint.ptX
                                        Hairetsu.stRoomRoukaOfst(Rouka, m).StPoint.ptY = Hairetsu.lnLstSum(0, m).StPoint.ptY
                                        Hairetsu.stRoomRoukaOfst(Rouka, m).EnPoint.ptX = Hairetsu.lnLstSum(0, m).EnPoint.ptX
                                        Hairetsu.stRoomRoukaOfst(Rouka, m).EnPoint.ptY = Hairetsu.lnLstSum(0, m).EnPoint.ptY
                                    Next m
                                    ' The corridor's bridging segments are copied to stKaikoRouka.
                                    ' The stair and room steps below compare their own openings
                                    ' against these to find openings that face a corridor.
                                    For j = 0 To ptn
                                        Hairetsu.stKaikoRouka(Rouka, j).StPoint.ptX = Hairetsu.stRoomKaiko2(i, j).StPoint.ptX
                                        Hairetsu.stKaikoRouka(Rouka, j).StPoint.ptY = Hairetsu.stRoomKaiko2(i, j).StPoint.ptY
                                        Hairetsu.stKaikoRouka(Rouka, j).EnPoint.ptX = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptX
                                        Hairetsu.stKaikoRouka(Rouka, j).EnPoint.ptY = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptY
                                    Next j
                                Else
                                    MessageBox.Show("廊下（通路）は２カ所まで登録できます。", "注意")
                                End If
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(EchMoji, "階段") = True Then
                                ' Stair loops go to rows 0 to 2 of stRoomKaidan, and their
                                ' bridging segments to the same rows of stKaikoKaidan.
                                Kaidan = Kaidan + 1
                                If Kaidan < 3 Then
                                    For j = 0 To ptn
                                        Hairetsu.stRoomKaidan(Kaidan, j).StPoint.ptX = Hairetsu.stRoomAll2(i, j).StPoint.ptX
                                        Hairetsu.stRoomKaidan(Kaidan, j).StPoint.ptY = Hairetsu.stRoomAll2(i, j).StPoint.ptY
                                        Hairetsu.stRoomKaidan(Kaidan, j).EnPoint.ptX = Hairetsu.stRoomAll2(i, j).EnPoint.ptX
                                        Hairetsu.stRoomKaidan(Kaidan, j).EnPoint.ptY = Hairetsu.stRoomAll2(i, j).EnPoint.ptY
                                    Next j
                                    For j = 0 To ptn
                                        Hairetsu.stKaikoKaidan(Kaidan, j).StPoint.ptX = Hairetsu.stRoomKaiko2(i, j).StPoint.ptX
                                        Hairetsu.stKaikoKaidan(Kaidan, j).StPoint.ptY = Hairetsu.stRoomKaiko2(i, j).StPoint.ptY
                                        Hairetsu.stKaikoKaidan(Kaidan, j).EnPoint.ptX = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptX
                                        Hairetsu.stKaikoKaidan(Kaidan, j).EnPoint.ptY = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptY
                                    Next j
                                Else
                                    Kaidan = Kaidan - 1 '登録しなかった階段は数えない
                                    MessageBox.Show("階段は３カ所まで登録できます。", "注意")
                                End If
                            ElseIf Hairetsu.ChoiceRoom <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(EchMoji, Hairetsu.ChoiceRoom) = True Then
                                '会議室・談話室・特別室の作成
                                For j = 0 To ptn
                                    ' Chosen rooms share one row, so each later match writes over
                                    ' columns 0 to ptn of the previous one.
                                    Hairetsu.stRoomChoice(j).StPoint.ptX = Hairetsu.stRoomAll2(i, j).StPoint.ptX
                                    Hairetsu.stRoomChoice(j).StPoint.ptY = Hairetsu.stRoomAll2(i, j).StPoint.ptY
                                    Hairetsu.stRoomChoice(j).EnPoint.ptX = Hairetsu.stRoomAll2(i, j).EnPoint.ptX
                                    Hairetsu.stRoomChoice(j).EnPoint.ptY = Hairetsu.stRoomAll2(i, j).EnPoint.ptY
                                Next j
                                'stKaikoChoice用
                                For j = 0 To ptn
                                    Hairetsu.stKaikoChoice(j).StPoint.ptX = Hairetsu.stRoomKaiko2(i, j).StPoint.ptX
                                    Hairetsu.stKaikoChoice(j).StPoint.ptY = Hairetsu.stRoomKaiko2(i, j).StPoint.ptY
                                    Hairetsu.stKaikoChoice(j).EnPoint.ptX = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptX
                                    Hairetsu.stKaikoChoice(j).EnPoint.ptY = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptY
                                Next j
                            Else
                                '居室
                                Room = Room + 1
                                ' Any other labelled loop is an ordinary room, stored at row Room
                                ' of stRoomEach together with its bridging segments in
                                ' stKaikoEach.
                                For j = 0 To ptn
                                    Hairetsu.stRoomEach(Room, j).StPoint.ptX = Hairetsu.stRoomAll2(i, j).StPoint.ptX 'stRoomEach
                                    Hairetsu.stRoomEach(Room, j).StPoint.ptY = Hairetsu.stRoomAll2(i, j).StPoint.ptY
                                    Hairetsu.stRoomEach(Room, j).EnPoint.ptX = Hairetsu.stRoomAll2(i, j).EnPoint.ptX
                                    Hairetsu.stRoomEach(Room, j).EnPoint.ptY = Hairetsu.stRoomAll2(i, j).EnPoint.ptY
                                Next j
                                For j = 0 To ptn
                                    Hairetsu.stKaikoEach(Room, j).StPoint.ptX = Hairetsu.stRoomKaiko2(i, j).StPoint.ptX
                                    Hairetsu.stKaikoEach(Room, j).StPoint.ptY = Hairetsu.stRoomKaiko2(i, j).StPoint.ptY
                                    Hairetsu.stKaikoEach(Room, j).EnPoint.ptX = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptX
                                    Hairetsu.stKaikoEach(Room, j).EnPoint.ptY = Hairetsu.stRoomKaiko2(i, j).EnPoint.ptY
                                Next j
                            End If
                        End If
                    Next k
                End If
            End If
        Next i

        ' The route steps below need at least one room, one corridor and one stair. If any is
        ' missing, the method ends after a message and the tables already filled keep their
        ' contents.
        If Room < 0 Then
            MessageBox.Show("部屋がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If Rouka < 0 Then
            MessageBox.Show("廊下がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If Kaidan < 0 Then
            MessageBox.Show("階段がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' ChTmp and ChNTmp are indexed (corridor, stair). Row 1 is written only when the second
        ' corridor has offset lines, which requires Rouka to have reached 1.
        Dim ChTmp(Rouka, Kaidan) As Hairetsu.Line
        Dim ChNTmp(Rouka, Kaidan) As Hairetsu.Line

        ' For each stair, find the opening in its loop that faces a corridor opening. Then split
        ' that corridor's offset lines at the foot from the opening, so routes can meet the stair
        ' there.
        b = Kaidan
        If b > -1 Then
            For i = 0 To b
                cnt = 0
                flg2 = 0
                ptn = -1
                ' stKaikoEach and stKaikoKaidan have the same column count, since both were sized
                ' from stRoomAll2.GetLength(1).
                For m = 0 To Hairetsu.stKaikoEach.GetLength(1) - 1
                    If Hairetsu.stKaikoKaidan(i, m).StPoint.ptX = 0 And Hairetsu.stKaikoKaidan(i, m).StPoint.ptY = 0 Then Exit For
                    ptn = ptn + 1
                Next m
                For j = 0 To ptn
                    ax1 = Hairetsu.stKaikoKaidan(i, j).StPoint.ptX
                    ay1 = Hairetsu.stKaikoKaidan(i, j).StPoint.ptY
                    ax2 = Hairetsu.stKaikoKaidan(i, j).EnPoint.ptX
                    ay2 = Hairetsu.stKaikoKaidan(i, j).EnPoint.ptY
                    ' d2, the opening length, is compared with each corridor opening's length. The
                    ' two may differ by up to 200 and still match.
                    d2 = Math.Sqrt((ax2 - ax1) ^ 2 + (ay2 - ay1) ^ 2)
                    mpX = (ax1 + ax2) / 2 '元の線分の中点
                    mpY = (ay1 + ay2) / 2 '元の線分の中点
                    flg = 0
                    kn = -1
                    For m = 0 To Hairetsu.stKaikoRouka.GetLength(1) - 1
                        If Hairetsu.stKaikoRouka(0, m).StPoint.ptX = 0 And Hairetsu.stKaikoRouka(0, m).StPoint.ptY = 0 Then Exit For
                        kn = kn + 1
                    Next m
                    For k = 0 To kn
                        dx1 = Hairetsu.stKaikoRouka(0, k).StPoint.ptX
                        dy1 = Hairetsu.stKaikoRouka(0, k).StPoint.ptY
                        dx2 = Hairetsu.stKaikoRouka(0, k).EnPoint.ptX
                        dy2 = Hairetsu.stKaikoRouka(0, k).EnPoint.ptY
                        d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                        ' NormalPntToSegLineC is called once for each coordinate with the same
                        ' arguments. (gx, gy) is the foot from the opening's midpoint onto the
                        ' corridor opening.
                        gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptX
                        gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptY
                        d3 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2) '距離
                        ' Example: with a MaxWallWdth of 150, a corridor opening whose foot lies
                        ' up to 150.99 from the midpoint still matches, if it is also parallel and
                        ' the foot falls on it.
                        If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True AndAlso d3 < MaxWallWdth + 1 AndAlso Math.Abs(d1 - d2) < 200 AndAlso Hairetsu.MyCal.JdgLineSegPointL(gx, gy, dx1, dy1, dx2, dy2) = True Then '正射影が向かいの開口の上にあること
                            flg = 1
                            flg2 = 1
                            Exit For
                        End If
                    Next k '階段の入り口が廊下に接しているかのチェック
                    ' The second corridor's openings are tried only when no opening of the first
                    ' corridor matched.
                    If flg = 0 Then
                        kn = -1
                        For m = 0 To Hairetsu.stKaikoRouka.GetLength(1) - 1
                            If Hairetsu.stKaikoRouka(1, m).StPoint.ptX = 0 And Hairetsu.stKaikoRouka(1, m).StPoint.ptY = 0 Then Exit For
                            kn = kn + 1
                        Next m
                        For k = 0 To kn
                            dx1 = Hairetsu.stKaikoRouka(1, k).StPoint.ptX
                            dy1 = Hairetsu.stKaikoRouka(1, k).StPoint.ptY
                            dx2 = Hairetsu.stKaikoRouka(1, k).EnPoint.ptX
                            dy2 = Hairetsu.stKaikoRouka(1, k).EnPoint.ptY
                            d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                            gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptX
                            gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptY
                            d3 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2) '距離
                            If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True AndAlso d3 < MaxWallWdth + 1 AndAlso Math.Abs(d1 - d2) < 200 AndAlso Hairetsu.MyCal.JdgLineSegPointL(gx, gy, dx1, dy1, dx2, dy2) = True Then '正射影が向かいの開口の上にあること
                                flg = 1
                                flg2 = 1
                                Exit For
                            End If
                        Next k
                    End If
                    If flg = 1 Then  '出入口と廊下の接続を判定
                        ' Only the first matching opening is stored in stKaikoENTKaidan(i, 0).
                        ' Each later match only shows a notice.
                        If cnt < 1 Then
                            Hairetsu.stKaikoENTKaidan(i, 0).StPoint.ptX = ax1
                            Hairetsu.stKaikoENTKaidan(i, 0).StPoint.ptY = ay1
                            Hairetsu.stKaikoENTKaidan(i, 0).EnPoint.ptX = ax2
                            Hairetsu.stKaikoENTKaidan(i, 0).EnPoint.ptY = ay2
                            cnt = cnt + 1
                            mpX = (ax1 + ax2) / 2 '元の線分の中点
                            mpY = (ay1 + ay2) / 2 '元の線分の中点
                        Else
                            MessageBox.Show("階段の出入口は１カ所まで登録できます。", "通知")
                        End If
                    End If
                Next j
                ' flg2 is set when any opening of this stair matched, so stairs without a
                ' corridor-facing opening add no split.
                If flg2 <> 0 Then
                    '後の開口で上書きされた座標と中点を、登録した階段の出入口に戻す
                    ax1 = Hairetsu.stKaikoENTKaidan(i, 0).StPoint.ptX
                    ay1 = Hairetsu.stKaikoENTKaidan(i, 0).StPoint.ptY
                    ax2 = Hairetsu.stKaikoENTKaidan(i, 0).EnPoint.ptX
                    ay2 = Hairetsu.stKaikoENTKaidan(i, 0).EnPoint.ptY
                    mpX = (ax1 + ax2) / 2
                    mpY = (ay1 + ay2) / 2
                    flg = 0
                    ' kno becomes the index of the last filled offset line of corridor 0. It grows
                    ' below as lines are split.
                    kno = -1
                    For m = 0 To Hairetsu.stRoomRoukaOfst.GetLength(1) - 1
                        If Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptX = 0 And Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptY = 0 Then Exit For
                        kno = kno + 1
                    Next m
                    If kno > -1 Then
                        ' The For bound kno is read once on entry, so lines appended during the
                        ' scan are not visited by this loop.
                        For m = 0 To kno
                            sx1 = Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptX
                            sy1 = Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptY
                            sx2 = Hairetsu.stRoomRoukaOfst(0, m).EnPoint.ptX
                            sy2 = Hairetsu.stRoomRoukaOfst(0, m).EnPoint.ptY
                            gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptX '正射影
                            gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptY '正射影
                            d2 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2) '距離
                            ' Offset line m is accepted when it is parallel to the entrance, the
                            ' foot g falls on it, and g lies within crDistA + MaxWallWdth + 1 of
                            ' the midpoint. crDistA is the value from the last corridor offset.
                            ' Example: crDistA 600 with a MaxWallWdth of 150 accepts feet up to
                            ' 750.99 away.
                            If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, sx1, sy1, sx2, sy2) = True AndAlso
                               Hairetsu.MyCal.JdgLineSegPoint(gx, gy, sx1, sy1, sx2, sy2) = True AndAlso d2 < crDistA + MaxWallWdth + 1 Then
                                ChTmp(0, i).StPoint.ptX = mpX '階段の出入口座標
                                ChTmp(0, i).StPoint.ptY = mpY
                                ChTmp(0, i).EnPoint.ptX = gx '出入口-廊下壁正射影
                                ChTmp(0, i).EnPoint.ptY = gy
                                ' Line m is split at g: it now ends at g, and a new line from g to
                                ' its old end is appended at index kno + 1. g thus becomes a
                                ' shared vertex.
                                Hairetsu.stRoomRoukaOfst(0, m).EnPoint.ptX = gx '廊下右側を正射影座標から開始
                                Hairetsu.stRoomRoukaOfst(0, m).EnPoint.ptY = gy
                                kno = kno + 1
                                Hairetsu.stRoomRoukaOfst(0, kno).StPoint.ptX = gx
                                Hairetsu.stRoomRoukaOfst(0, kno).StPoint.ptY = gy
                                Hairetsu.stRoomRoukaOfst(0, kno).EnPoint.ptX = sx2
                                Hairetsu.stRoomRoukaOfst(0, kno).EnPoint.ptY = sy2
                                flg = 1

                                ' Among the other lines parallel to m whose foot from g falls on
                                ' them, the nearest (kn2) is taken as the opposite side. The newly
                                ' appended half at index kno is outside this search.
                                AL = 1000000
                                kn2 = -1
                                For p = 0 To kno - 1
                                    tx1 = Hairetsu.stRoomRoukaOfst(0, p).StPoint.ptX
                                    ty1 = Hairetsu.stRoomRoukaOfst(0, p).StPoint.ptY
                                    tx2 = Hairetsu.stRoomRoukaOfst(0, p).EnPoint.ptX
                                    ty2 = Hairetsu.stRoomRoukaOfst(0, p).EnPoint.ptY
                                    If m <> p Then '同一ではない時
                                        hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptX
                                        hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptY
                                        If Hairetsu.MyCal.JdgParallelL(tx1, ty1, tx2, ty2, sx1, sy1, sx2, sy2) = True AndAlso Hairetsu.MyCal.JdgLineSegPoint(hx, hy, tx1, ty1, tx2, ty2) = True Then
                                            d1 = Math.Sqrt((gx - hx) ^ 2 + (gy - hy) ^ 2) '距離
                                            If AL > d1 Then
                                                AL = d1
                                                kn2 = p '若番の始まり
                                            End If
                                        End If
                                    End If
                                Next p
                                ' When an opposite line exists, ChNTmp(0, i) spans the corridor
                                ' from g to the foot h, and line kn2 is split at h in the same
                                ' way, with its tail appended at the next index.
                                If AL < 1000000 Then
                                    px1 = Hairetsu.stRoomRoukaOfst(0, kn2).StPoint.ptX
                                    py1 = Hairetsu.stRoomRoukaOfst(0, kn2).StPoint.ptY
                                    px2 = Hairetsu.stRoomRoukaOfst(0, kn2).EnPoint.ptX
                                    py2 = Hairetsu.stRoomRoukaOfst(0, kn2).EnPoint.ptY
                                    hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptX
                                    hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptY
                                    ChNTmp(0, i).StPoint.ptX = gx
                                    ChNTmp(0, i).StPoint.ptY = gy
                                    ChNTmp(0, i).EnPoint.ptX = hx '対面壁への正射影
                                    ChNTmp(0, i).EnPoint.ptY = hy
                                    Hairetsu.stRoomRoukaOfst(0, kn2).StPoint.ptX = px1
                                    Hairetsu.stRoomRoukaOfst(0, kn2).StPoint.ptY = py1
                                    Hairetsu.stRoomRoukaOfst(0, kn2).EnPoint.ptX = hx
                                    Hairetsu.stRoomRoukaOfst(0, kn2).EnPoint.ptY = hy
                                    kno = kno + 1
                                    Hairetsu.stRoomRoukaOfst(0, kno).StPoint.ptX = hx
                                    Hairetsu.stRoomRoukaOfst(0, kno).StPoint.ptY = hy
                                    Hairetsu.stRoomRoukaOfst(0, kno).EnPoint.ptX = px2
                                    Hairetsu.stRoomRoukaOfst(0, kno).EnPoint.ptY = py2
                                End If
                            End If
                        Next m
                    End If
                    '次の壁面
                    If flg = 0 Then
                        ' The second corridor's offset lines are searched only when the first gave
                        ' no accepted line. The steps mirror the block above on row 1 of
                        ' stRoomRoukaOfst, ChTmp and ChNTmp.
                        kno = -1
                        For m = 0 To Hairetsu.stRoomRoukaOfst.GetLength(1) - 1
                            If Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptX = 0 And Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptY = 0 Then Exit For
                            kno = kno + 1
                        Next m
                        If kno > -1 Then
                            For m = 0 To kno
                                sx1 = Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptX
                                sy1 = Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptY
                                sx2 = Hairetsu.stRoomRoukaOfst(1, m).EnPoint.ptX
                                sy2 = Hairetsu.stRoomRoukaOfst(1, m).EnPoint.ptY
                                gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptX '正射影
                                gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptY '正射影
                                d2 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2) '距離
                                If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, sx1, sy1, sx2, sy2) = True AndAlso
                                   Hairetsu.MyCal.JdgLineSegPoint(gx, gy, sx1, sy1, sx2, sy2) = True AndAlso d2 < crDistA + MaxWallWdth + 1 Then
                                    ChTmp(1, i).StPoint.ptX = mpX '階段の出入口座標
                                    ChTmp(1, i).StPoint.ptY = mpY
                                    ChTmp(1, i).EnPoint.ptX = gx '出入口-廊下壁正射影
                                    ChTmp(1, i).EnPoint.ptY = gy
                                    Hairetsu.stRoomRoukaOfst(1, m).EnPoint.ptX = gx '廊下右側を正射影座標から開始
                                    Hairetsu.stRoomRoukaOfst(1, m).EnPoint.ptY = gy
                                    kno = kno + 1
                                    Hairetsu.stRoomRoukaOfst(1, kno).StPoint.ptX = gx
                                    Hairetsu.stRoomRoukaOfst(1, kno).StPoint.ptY = gy
                                    Hairetsu.stRoomRoukaOfst(1, kno).EnPoint.ptX = sx2
                                    Hairetsu.stRoomRoukaOfst(1, kno).EnPoint.ptY = sy2

                                    AL = 1000000
                                    kn2 = -1
                                    For p = 0 To kno - 1
                                        tx1 = Hairetsu.stRoomRoukaOfst(1, p).StPoint.ptX
                                        ty1 = Hairetsu.stRoomRoukaOfst(1, p).StPoint.ptY
                                        tx2 = Hairetsu.stRoomRoukaOfst(1, p).EnPoint.ptX
                                        ty2 = Hairetsu.stRoomRoukaOfst(1, p).EnPoint.ptY
                                        If m <> p Then '同一ではない時
                                            hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptX
                                            hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptY
                                            If Hairetsu.MyCal.JdgParallelL(tx1, ty1, tx2, ty2, sx1, sy1, sx2, sy2) = True AndAlso Hairetsu.MyCal.JdgLineSegPoint(hx, hy, tx1, ty1, tx2, ty2) = True Then
                                                d1 = Math.Sqrt((gx - hx) ^ 2 + (gy - hy) ^ 2) '距離
                                                If AL > d1 Then
                                                    AL = d1
                                                    kn2 = p '若番の始まり
                                                End If
                                            End If
                                        End If
                                    Next p
                                    If AL < 1000000 Then
                                        px1 = Hairetsu.stRoomRoukaOfst(1, kn2).StPoint.ptX
                                        py1 = Hairetsu.stRoomRoukaOfst(1, kn2).StPoint.ptY
                                        px2 = Hairetsu.stRoomRoukaOfst(1, kn2).EnPoint.ptX
                                        py2 = Hairetsu.stRoomRoukaOfst(1, kn2).EnPoint.ptY
                                        hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptX
                                        hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptY
                                        ChNTmp(1, i).StPoint.ptX = gx
                                        ChNTmp(1, i).StPoint.ptY = gy
                                        ChNTmp(1, i).EnPoint.ptX = hx '対面壁への正射影
                                        ChNTmp(1, i).EnPoint.ptY = hy
                                        Hairetsu.stRoomRoukaOfst(1, kn2).StPoint.ptX = px1
                                        Hairetsu.stRoomRoukaOfst(1, kn2).StPoint.ptY = py1
                                        Hairetsu.stRoomRoukaOfst(1, kn2).EnPoint.ptX = hx
                                        Hairetsu.stRoomRoukaOfst(1, kn2).EnPoint.ptY = hy
                                        kno = kno + 1
                                        Hairetsu.stRoomRoukaOfst(1, kno).StPoint.ptX = hx
                                        Hairetsu.stRoomRoukaOfst(1, kno).StPoint.ptY = hy
                                        Hairetsu.stRoomRoukaOfst(1, kno).EnPoint.ptX = px2
                                        Hairetsu.stRoomRoukaOfst(1, kno).EnPoint.ptY = py2
                                    End If
                                End If
                            Next m
                        End If
                    End If
                End If
            Next i
        End If

        '居室の出入口から廊下への歩行経路
        b = Room
        ' Route step for ordinary rooms. For each room with an opening facing a corridor, the code
        ' finds the point of the room's offset outline with the longest obstacle-free path to the
        ' entrance. It then continues the route along the corridor through RoukaOfstMake.
        If b > -1 Then
            '部屋ごとに出入口3カ所分の行（Roomは最後の添字なので部屋数はRoom + 1）
            ReDim Hairetsu.stHokouEach(b * 3 + 2, 10)
            ' stHokouEach rows hold up to 11 points of the in-room part of a route. stHokou rows
            ' hold up to 31 points of the whole route, including the corridor part.
            ReDim Hairetsu.stHokou(b * 3 + 2, 30)
            Dim f1 As Hairetsu.POINT
            Dim f2 As Hairetsu.POINT
            Dim f3 As Hairetsu.POINT
            Dim ent As Hairetsu.POINT
            Dim Temp1t As Hairetsu.POINT
            Dim Temp2t As Hairetsu.POINT
            Dim fn As Integer
            Dim cnt3 As Integer
            Dim cnt5 As Integer
            ' cnt6 is the next free row of stHokouEach and stHokou. It is shared by all rooms, so
            ' rows are packed by entrance, not by room number.
            Dim cnt6 As Integer = 0
            Dim d12 As Integer
            Dim hcnt As Integer
            Dim EntLine As Hairetsu.Line
            Dim minLen As Double
            Dim StartPt As Hairetsu.POINT
            Dim stNo As Integer
            Dim mode As Integer
            Dim RouteTmp() As Hairetsu.Line
            Dim Route() As Hairetsu.Line
            For i = 0 To b
                ' flg2 marks a room with at least one corridor-facing opening, and cnt3 counts
                ' stored entrances. f1 to f3 are cleared per room, so points from an earlier room
                ' are not reused.
                flg2 = 0
                cnt3 = 0
                cnt5 = 0
                f1.ptX = 0
                f1.ptY = 0
                f2.ptX = 0
                f2.ptY = 0
                f3.ptX = 0
                f3.ptY = 0
                ptn = -1
                For m = 0 To Hairetsu.stKaikoEach.GetLength(1) - 1
                    If Hairetsu.stKaikoEach(i, m).StPoint.ptX = 0 And Hairetsu.stKaikoEach(i, m).StPoint.ptY = 0 Then Exit For
                    ptn = ptn + 1
                Next m
                For j = 0 To ptn '居室の入り口が廊下に接している壁を探す
                    ax1 = Hairetsu.stKaikoEach(i, j).StPoint.ptX
                    ay1 = Hairetsu.stKaikoEach(i, j).StPoint.ptY
                    ax2 = Hairetsu.stKaikoEach(i, j).EnPoint.ptX
                    ay2 = Hairetsu.stKaikoEach(i, j).EnPoint.ptY
                    d2 = Math.Sqrt((ax2 - ax1) ^ 2 + (ay2 - ay1) ^ 2)
                    mpX = (ax1 + ax2) / 2 '元の線分の中点
                    mpY = (ay1 + ay2) / 2 '元の線分の中点
                    flg = 0
                    d12 = -1
                    For m = 0 To Hairetsu.stKaikoRouka.GetLength(1) - 1
                        If Hairetsu.stKaikoRouka(0, m).StPoint.ptX = 0 And Hairetsu.stKaikoRouka(0, m).StPoint.ptY = 0 Then Exit For
                        d12 = d12 + 1
                    Next m
                    If d12 > -1 Then
                        For k = 0 To d12
                            dx1 = Hairetsu.stKaikoRouka(0, k).StPoint.ptX
                            dy1 = Hairetsu.stKaikoRouka(0, k).StPoint.ptY
                            dx2 = Hairetsu.stKaikoRouka(0, k).EnPoint.ptX
                            dy2 = Hairetsu.stKaikoRouka(0, k).EnPoint.ptY
                            d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                            gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptX '正射影
                            gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptY '正射影
                            d3 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2) '距離
                            ' Same facing test as for stairs. flg 1 means corridor 0 matched; flg
                            ' 2, set below, means corridor 1 matched.
                            If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True AndAlso d3 < MaxWallWdth + 1 AndAlso Math.Abs(d1 - d2) < 200 AndAlso Hairetsu.MyCal.JdgLineSegPointL(gx, gy, dx1, dy1, dx2, dy2) = True Then '正射影が向かいの開口の上にあること
                                flg = 1
                                flg2 = 1
                                Exit For
                            End If
                        Next k
                    End If
                    ' Corridor 1's openings are searched only when corridor 0 gave no match for
                    ' this opening.
                    If flg = 0 Then
                        d12 = -1
                        For m = 0 To Hairetsu.stKaikoRouka.GetLength(1) - 1
                            If Hairetsu.stKaikoRouka(1, m).StPoint.ptX = 0 And Hairetsu.stKaikoRouka(1, m).StPoint.ptY = 0 Then Exit For
                            d12 = d12 + 1
                        Next m
                        If d12 > -1 Then
                            For k = 0 To d12
                                dx1 = Hairetsu.stKaikoRouka(1, k).StPoint.ptX
                                dy1 = Hairetsu.stKaikoRouka(1, k).StPoint.ptY
                                dx2 = Hairetsu.stKaikoRouka(1, k).EnPoint.ptX
                                dy2 = Hairetsu.stKaikoRouka(1, k).EnPoint.ptY
                                d1 = Math.Sqrt((dx2 - dx1) ^ 2 + (dy2 - dy1) ^ 2)
                                gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptX '正射影
                                gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptY '正射影
                                d3 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2) '距離
                                If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, dx1, dy1, dx2, dy2) = True AndAlso d3 < MaxWallWdth + 1 AndAlso Math.Abs(d1 - d2) < 200 AndAlso Hairetsu.MyCal.JdgLineSegPointL(gx, gy, dx1, dy1, dx2, dy2) = True Then '正射影が向かいの開口の上にあること
                                    flg = 2
                                    flg2 = 1
                                    Exit For
                                End If
                            Next k
                        End If
                    End If
                    If flg = 1 Or flg = 2 Then  '出入口と廊下（flg 2は2つ目の廊下）の接続を判定
                        ' At most three entrances per room are stored, matching the three columns
                        ' of stKaikoENTEach. Each further match only shows a notice.
                        If cnt3 < 3 Then
                            Hairetsu.stKaikoENTEach(i, cnt3).StPoint.ptX = ax1
                            Hairetsu.stKaikoENTEach(i, cnt3).StPoint.ptY = ay1
                            Hairetsu.stKaikoENTEach(i, cnt3).EnPoint.ptX = ax2
                            Hairetsu.stKaikoENTEach(i, cnt3).EnPoint.ptY = ay2
                            cnt3 = cnt3 + 1
                        Else
                            MessageBox.Show("居室の出入口は３カ所まで登録できます。", "通知")
                        End If
                    End If
                Next j
                If flg2 <> 0 Then
                    ' fn counts outline segments up to the first one that starts again at the
                    ' first segment's start point (checked from index 1) or at an origin cell.
                    ' Only one turn of the loop is used.
                    fn = -1
                    rx0 = Hairetsu.stRoomEach(i, 0).StPoint.ptX
                    ry0 = Hairetsu.stRoomEach(i, 0).StPoint.ptY
                    For m = 0 To Hairetsu.stRoomEach.GetLength(1) - 1
                        If Hairetsu.stRoomEach(i, m).StPoint.ptX = 0 And Hairetsu.stRoomEach(i, m).StPoint.ptY = 0 Then Exit For
                        If (m > 0 AndAlso Math.Abs(Hairetsu.stRoomEach(i, m).StPoint.ptX - rx0) < 0.01) And Math.Abs(Hairetsu.stRoomEach(i, m).StPoint.ptY - ry0) < 0.01 Then
                            Exit For
                        End If
                        fn = fn + 1
                    Next m
                    ' Tb holds the room outline. The same direction check and OffsetMake fallback
                    ' as for corridors run here, starting from CrdrDist.
                    ReDim Tb(fn)
                    For j = 0 To fn
                        Tb(j).StPoint.ptX = Hairetsu.stRoomEach(i, j).StPoint.ptX
                        Tb(j).StPoint.ptY = Hairetsu.stRoomEach(i, j).StPoint.ptY
                        Tb(j).EnPoint.ptX = Hairetsu.stRoomEach(i, j).EnPoint.ptX
                        Tb(j).EnPoint.ptY = Hairetsu.stRoomEach(i, j).EnPoint.ptY
                    Next j
                    n = UBound(Tb)
                    Calculation2D.LineBoundary(n)
                    Hairetsu.MyCal.LengthDft = 100
                    For j = 0 To n
                        Hairetsu.MyCal.BoundX1(j) = Tb(j).StPoint.ptX
                        Hairetsu.MyCal.BoundY1(j) = Tb(j).StPoint.ptY
                        Hairetsu.MyCal.BoundX2(j) = Tb(j).EnPoint.ptX
                        Hairetsu.MyCal.BoundY2(j) = Tb(j).EnPoint.ptY
                    Next j

                    If Hairetsu.MyCal.ChckLine = True Then
                        Tb2 = Tb
                    Else
                        n = UBound(Tb)
                        ReDim Tb2(n)
                        For j = 0 To n
                            ax1 = Tb(j).StPoint.ptX
                            ay1 = Tb(j).StPoint.ptY
                            ax2 = Tb(j).EnPoint.ptX
                            ay2 = Tb(j).EnPoint.ptY
                            Tb2(n - j).StPoint.ptX = ax2
                            Tb2(n - j).StPoint.ptY = ay2
                            Tb2(n - j).EnPoint.ptX = ax1
                            Tb2(n - j).EnPoint.ptY = ay1
                        Next j
                    End If
                    ' crDistA is overwritten with the room's offset distance. The entrance search
                    ' and the corridor test below use this value, not the corridor's.
                    OffSqr = 0
                    crDistA = 0
                    ModelWork.OffsetMake(Tb2, CrdrDist, OffSqr)
                    If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                        MessageBox.Show("１／２をトライ")
                        OffSqr = 0
                        ModelWork.OffsetMake(Tb2, CrdrDist / 2, OffSqr)
                        If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                            MessageBox.Show("１／４をトライ")
                            OffSqr = 0
                            ModelWork.OffsetMake(Tb2, CrdrDist / 4, OffSqr)
                            If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                                MessageBox.Show("１００をトライ")
                                OffSqr = 0
                                ModelWork.OffsetMake(Tb2, 100, OffSqr)
                                If OffSqr = 0 Or UBound(Hairetsu.SqareSum) > 0 Then
                                    MessageBox.Show("No." & i & "　有効な領域を算出できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Else
                                    crDistA = 100
                                End If
                            Else
                                crDistA = CrdrDist / 4
                            End If
                        Else
                            crDistA = CrdrDist / 2
                        End If
                    Else
                        crDistA = CrdrDist
                    End If

                    ' When every offset try failed, crDistA is 0 and the room gets no route.
                    If crDistA > 0 Then
                        ' kn is the last index of lnLstSum row 0, read as the room's offset
                        ' outline from the OffsetMake call just made.
                        kn = -1
                        For k = 0 To Hairetsu.lnLstSum.GetLength(1) - 1
                            If Hairetsu.lnLstSum(0, k).StPoint.ptX = 0 And Hairetsu.lnLstSum(0, k).StPoint.ptY = 0 Then Exit For
                            kn = kn + 1
                        Next k
                        flg3 = 0
                        ' ptn now counts this room's stored entrances, up to the first origin cell
                        ' of its stKaikoENTEach row.
                        ptn = -1
                        For j = 0 To Hairetsu.stKaikoENTEach.GetLength(1) - 1
                            If Hairetsu.stKaikoENTEach(i, j).StPoint.ptX = 0 And Hairetsu.stKaikoENTEach(i, j).StPoint.ptY = 0 Then Exit For
                            ptn = ptn + 1
                        Next j
                        If ptn > -1 And kn > -1 Then
                            For j = 0 To ptn
                                ax1 = Hairetsu.stKaikoENTEach(i, j).StPoint.ptX
                                ay1 = Hairetsu.stKaikoENTEach(i, j).StPoint.ptY
                                ax2 = Hairetsu.stKaikoENTEach(i, j).EnPoint.ptX
                                ay2 = Hairetsu.stKaikoENTEach(i, j).EnPoint.ptY
                                mpX = (ax1 + ax2) / 2 '元の線分の中点
                                mpY = (ay1 + ay2) / 2 '元の線分の中点
                                ' ent becomes the foot on the last offset line that lies within
                                ' crDistA + 1 of the entrance midpoint and has the foot on it.
                                ' When none qualifies, hit stays 0 and this entrance gets no
                                ' route.
                                hit = 0
                                '出入口からオフセット壁への正射影
                                For k = 0 To kn
                                    dx1 = Hairetsu.lnLstSum(0, k).StPoint.ptX
                                    dy1 = Hairetsu.lnLstSum(0, k).StPoint.ptY
                                    dx2 = Hairetsu.lnLstSum(0, k).EnPoint.ptX
                                    dy2 = Hairetsu.lnLstSum(0, k).EnPoint.ptY
                                    gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptX '正射影
                                    gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, dx1, dy1, dx2, dy2).ptY '正射影
                                    d2 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2) '距離
                                    If d2 < crDistA + 1 AndAlso Hairetsu.MyCal.JdgLineSegPointL(gx, gy, dx1, dy1, dx2, dy2) = True Then '正射影がオフセット壁の上にあること
                                        ent.ptX = gx
                                        ent.ptY = gy
                                        hit = 1
                                    End If
                                Next k
                                If hit = 1 Then
                                    ' Each start point of the offset outline is tried as the far
                                    ' end (dx2, dy2). The code finds the shortest path from ent
                                    ' that crosses neither the offset lines nor the room walls,
                                    ' using up to two other outline points as relays. The far end
                                    ' with the longest such path becomes the route start f1.
                                    d0 = 0
                                    d1 = 0
                                    d3 = 0
                                    cnt5 = 0
                                    For k = 0 To kn
                                        dx1 = ent.ptX
                                        dy1 = ent.ptY
                                        dx2 = Hairetsu.lnLstSum(0, k).StPoint.ptX
                                        dy2 = Hairetsu.lnLstSum(0, k).StPoint.ptY
                                        d10 = 0
                                        ' Offset lines are tested with JdgLineIntSec and room
                                        ' walls (stRoomEach segments 0 to fn) with JdgLineIntSec2.
                                        ' A single crossing sets d10.
                                        For m = 0 To kn
                                            sx1 = Hairetsu.lnLstSum(0, m).StPoint.ptX
                                            sy1 = Hairetsu.lnLstSum(0, m).StPoint.ptY
                                            sx2 = Hairetsu.lnLstSum(0, m).EnPoint.ptX
                                            sy2 = Hairetsu.lnLstSum(0, m).EnPoint.ptY
                                            '線分ABとCDの交差判定
                                            If Hairetsu.MyCal.JdgLineIntSec(dx1, dy1, dx2, dy2, sx1, sy1, sx2, sy2) = True Then
                                                d10 = 1
                                            End If
                                        Next m
                                        For m = 0 To fn
                                            sx1 = Hairetsu.stRoomEach(i, m).StPoint.ptX
                                            sy1 = Hairetsu.stRoomEach(i, m).StPoint.ptY
                                            sx2 = Hairetsu.stRoomEach(i, m).EnPoint.ptX
                                            sy2 = Hairetsu.stRoomEach(i, m).EnPoint.ptY
                                            '線分ABとCDの交差判定
                                            If Hairetsu.MyCal.JdgLineIntSec2(dx1, dy1, dx2, dy2, sx1, sy1, sx2, sy2) = True Then
                                                d10 = 1
                                            End If
                                        Next m
                                        AL = 1000000
                                        ' d10 0 means the straight line from ent to the far end
                                        ' crosses nothing; its length is used and cnt5 is 1.
                                        If d10 = 0 Then
                                            '直接接続可
                                            d1 = Math.Sqrt((dx1 - dx2) ^ 2 + (dy1 - dy2) ^ 2)
                                            cnt5 = 1
                                        Else
                                            '中継点を１つ経由
                                            For p = 0 To kn
                                                ' One relay: each other outline start point p is
                                                ' tried, and both legs, ent to p and p to the far
                                                ' end, are checked against offset lines and room
                                                ' walls.
                                                If k <> p Then
                                                    tx1 = Hairetsu.lnLstSum(0, p).StPoint.ptX
                                                    ty1 = Hairetsu.lnLstSum(0, p).StPoint.ptY
                                                    ' flgA ends as the last flag set during the scans: 1
                                                    ' when the latest hit was on the first leg, 2 when
                                                    ' it was on the second. Both legs clear leaves 0.
                                                    flgA = 0
                                                    For m = 0 To kn
                                                        tx2 = Hairetsu.lnLstSum(0, m).StPoint.ptX
                                                        ty2 = Hairetsu.lnLstSum(0, m).StPoint.ptY
                                                        px1 = Hairetsu.lnLstSum(0, m).EnPoint.ptX
                                                        py1 = Hairetsu.lnLstSum(0, m).EnPoint.ptY
                                                        If Hairetsu.MyCal.JdgLineIntSec(dx1, dy1, tx1, ty1, tx2, ty2, px1, py1) = True Then
                                                            flgA = 1
                                                        End If
                                                        If Hairetsu.MyCal.JdgLineIntSec(tx1, ty1, dx2, dy2, tx2, ty2, px1, py1) = True Then
                                                            flgA = 2
                                                        End If
                                                    Next m
                                                    For m = 0 To fn
                                                        tx2 = Hairetsu.stRoomEach(i, m).StPoint.ptX
                                                        ty2 = Hairetsu.stRoomEach(i, m).StPoint.ptY
                                                        px1 = Hairetsu.stRoomEach(i, m).EnPoint.ptX
                                                        py1 = Hairetsu.stRoomEach(i, m).EnPoint.ptY
                                                        If Hairetsu.MyCal.JdgLineIntSec2(dx1, dy1, tx1, ty1, tx2, ty2, px1, py1) = True Then
                                                            flgA = 1
                                                        End If
                                                        If Hairetsu.MyCal.JdgLineIntSec2(tx1, ty1, dx2, dy2, tx2, ty2, px1, py1) = True Then
                                                            flgA = 2
                                                        End If
                                                    Next m
                                                    ' A clear two-leg path competes through AL, the
                                                    ' shortest wins, and Temp1t keeps its relay.
                                                    ' Example: ent (2500,1000), relay (4000,1000) and
                                                    ' far end (4000,3000) give 1500 + 2000 = 3500.
                                                    If flgA = 0 Then
                                                        d3 = Math.Sqrt((dx1 - tx1) ^ 2 + (dy1 - ty1) ^ 2) + Math.Sqrt((tx1 - dx2) ^ 2 + (ty1 - dy2) ^ 2)
                                                        '小さい方を採用
                                                        If AL > d3 Then
                                                            ' d1 takes the path length as well, because the
                                                            ' farthest-target test below compares d1, not AL.
                                                            AL = d3
                                                            d1 = d3
                                                            Temp1t.ptX = tx1
                                                            Temp1t.ptY = ty1
                                                            cnt5 = 2
                                                        End If
                                                    ElseIf flgA = 1 Then
                                                        '中継点を２つ経由（出入口側が交差）
                                                        For q = 0 To kn
                                                            ' Two relays with the blocked leg on the entrance
                                                            ' side: the route is ent to q to p to the far end,
                                                            ' and all three legs must be clear. Temp1t is p
                                                            ' (next to the far end) and Temp2t is q (next to
                                                            ' ent).
                                                            If Not (q = p) And Not (q = k) Then
                                                                qx = Hairetsu.lnLstSum(0, q).StPoint.ptX
                                                                qy = Hairetsu.lnLstSum(0, q).StPoint.ptY
                                                                flgB = 0
                                                                For r = 0 To kn
                                                                    px2 = Hairetsu.lnLstSum(0, r).StPoint.ptX
                                                                    py2 = Hairetsu.lnLstSum(0, r).StPoint.ptY
                                                                    px3 = Hairetsu.lnLstSum(0, r).EnPoint.ptX
                                                                    py3 = Hairetsu.lnLstSum(0, r).EnPoint.ptY
                                                                    If Hairetsu.MyCal.JdgLineIntSec(dx1, dy1, qx, qy, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec(qx, qy, tx1, ty1, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec(tx1, ty1, dx2, dy2, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                Next r
                                                                For r = 0 To fn
                                                                    px2 = Hairetsu.stRoomEach(i, r).StPoint.ptX
                                                                    py2 = Hairetsu.stRoomEach(i, r).StPoint.ptY
                                                                    px3 = Hairetsu.stRoomEach(i, r).EnPoint.ptX
                                                                    py3 = Hairetsu.stRoomEach(i, r).EnPoint.ptY
                                                                    If Hairetsu.MyCal.JdgLineIntSec2(dx1, dy1, qx, qy, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec2(qx, qy, tx1, ty1, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec2(tx1, ty1, dx2, dy2, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                Next r
                                                                If flgB = 0 Then
                                                                    d4 = Math.Sqrt((dx1 - qx) ^ 2 + (dy1 - qy) ^ 2) + Math.Sqrt((qx - tx1) ^ 2 + (qy - ty1) ^ 2) + Math.Sqrt((tx1 - dx2) ^ 2 + (ty1 - dy2) ^ 2)
                                                                    '小さい方を採用
                                                                    If AL > d4 Then
                                                                        AL = d4
                                                                        d1 = d4
                                                                        Temp1t.ptX = tx1
                                                                        Temp1t.ptY = ty1
                                                                        Temp2t.ptX = qx
                                                                        Temp2t.ptY = qy
                                                                        cnt5 = 3
                                                                    End If
                                                                End If
                                                            End If
                                                        Next q
                                                    ElseIf flgA = 2 Then
                                                        '中継点を２つ経由（終点側が交差）
                                                        For q = 0 To kn
                                                            ' Blocked leg on the far side: the route is ent to p
                                                            ' to q to the far end. Temp1t is q (next to the far
                                                            ' end) and Temp2t is p (next to ent), so in both
                                                            ' two-relay cases Temp1t neighbours the far end.
                                                            If Not (q = p) And Not (q = k) Then
                                                                qx = Hairetsu.lnLstSum(0, q).StPoint.ptX
                                                                qy = Hairetsu.lnLstSum(0, q).StPoint.ptY
                                                                flgB = 0
                                                                For r = 0 To kn
                                                                    px2 = Hairetsu.lnLstSum(0, r).StPoint.ptX
                                                                    py2 = Hairetsu.lnLstSum(0, r).StPoint.ptY
                                                                    px3 = Hairetsu.lnLstSum(0, r).EnPoint.ptX
                                                                    py3 = Hairetsu.lnLstSum(0, r).EnPoint.ptY
                                                                    If Hairetsu.MyCal.JdgLineIntSec(dx1, dy1, tx1, ty1, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec(tx1, ty1, qx, qy, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec(qx, qy, dx2, dy2, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                Next r
                                                                '居室の壁も測る経路と同じ順（出入口→tx1→q→終点）で調べる
                                                                For r = 0 To fn
                                                                    px2 = Hairetsu.stRoomEach(i, r).StPoint.ptX
                                                                    py2 = Hairetsu.stRoomEach(i, r).StPoint.ptY
                                                                    px3 = Hairetsu.stRoomEach(i, r).EnPoint.ptX
                                                                    py3 = Hairetsu.stRoomEach(i, r).EnPoint.ptY
                                                                    If Hairetsu.MyCal.JdgLineIntSec2(dx1, dy1, tx1, ty1, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec2(tx1, ty1, qx, qy, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                    If Hairetsu.MyCal.JdgLineIntSec2(qx, qy, dx2, dy2, px2, py2, px3, py3) = True Then
                                                                        flgB = 1
                                                                    End If
                                                                Next r
                                                                If flgB = 0 Then
                                                                    d4 = Math.Sqrt((dx1 - tx1) ^ 2 + (dy1 - ty1) ^ 2) + Math.Sqrt((tx1 - qx) ^ 2 + (ty1 - qy) ^ 2) + Math.Sqrt((qx - dx2) ^ 2 + (qy - dy2) ^ 2)
                                                                    '小さい方を採用
                                                                    If AL > d4 Then
                                                                        AL = d4
                                                                        d1 = d4
                                                                        Temp1t.ptX = qx
                                                                        Temp1t.ptY = qy
                                                                        Temp2t.ptX = tx1
                                                                        Temp2t.ptY = ty1
                                                                        cnt5 = 3
                                                                    End If
                                                                End If
                                                            End If
                                                        Next q
                                                    End If
                                                End If
                                            Next p
                                        End If
                                        ' Keeps the far end with the largest path length; d0 rises
                                        ' only on a strictly longer d1. Example with outline
                                        ' points (1000,1000), (4000,1000), (4000,3000),
                                        ' (1000,3000), ent (2500,1000) and every line reported
                                        ' clear: lengths 1500, 1500, 2500, 2500, so (4000,3000) is
                                        ' kept and the later tie is not.
                                        If d0 < d1 Then
                                            d0 = d1
                                            ' f1 is the far end, f2 the relay next to it and f3
                                            ' the relay next to ent. flg3 records how many points
                                            ' come before ent in the row.
                                            If cnt5 = 1 Then
                                                f1.ptX = dx2
                                                f1.ptY = dy2
                                                f2.ptX = dx2
                                                f2.ptY = dy2
                                                flg3 = 1
                                            ElseIf cnt5 = 2 Then
                                                f1.ptX = dx2
                                                f1.ptY = dy2
                                                f2.ptX = Temp1t.ptX
                                                f2.ptY = Temp1t.ptY
                                                flg3 = 2
                                            ElseIf cnt5 = 3 Then
                                                f1.ptX = dx2
                                                f1.ptY = dy2
                                                f2.ptX = Temp1t.ptX
                                                f2.ptY = Temp1t.ptY
                                                f3.ptX = Temp2t.ptX
                                                f3.ptY = Temp2t.ptY
                                                flg3 = 3
                                            End If
                                        End If
                                    Next k
                                    stHokouEach(cnt6, 0).ptX = f1.ptX '経路の始点を第０座標として入れておくこと
                                    stHokouEach(cnt6, 0).ptY = f1.ptY
                                    ' The row is written from the far end toward the entrance: f1,
                                    ' the relays, then ent, filling columns 0 to flg3. cnt6
                                    ' advances only when flg3 is 1, 2 or 3.
                                    If flg3 = 1 Then
                                        stHokouEach(cnt6, 1).ptX = ent.ptX
                                        stHokouEach(cnt6, 1).ptY = ent.ptY
                                        cnt6 = cnt6 + 1
                                    ElseIf flg3 = 2 Then
                                        stHokouEach(cnt6, 1).ptX = f2.ptX
                                        stHokouEach(cnt6, 1).ptY = f2.ptY
                                        stHokouEach(cnt6, 2).ptX = ent.ptX
                                        stHokouEach(cnt6, 2).ptY = ent.ptY
                                        cnt6 = cnt6 + 1
                                    ElseIf flg3 = 3 Then
                                        stHokouEach(cnt6, 1).ptX = f2.ptX
                                        stHokouEach(cnt6, 1).ptY = f2.ptY
                                        stHokouEach(cnt6, 2).ptX = f3.ptX
                                        stHokouEach(cnt6, 2).ptY = f3.ptY
                                        stHokouEach(cnt6, 3).ptX = ent.ptX
                                        stHokouEach(cnt6, 3).ptY = ent.ptY
                                        cnt6 = cnt6 + 1
                                    End If
                                    ' Corridor 0's offset lines, already split at the stair
                                    ' entrances, are copied into stRoomRouka2 afresh for every
                                    ' entrance, so splits made for one entrance do not carry over
                                    ' to the next.
                                    flg = 0
                                    kno = -1
                                    For m = 0 To Hairetsu.stRoomRoukaOfst.GetLength(1) - 1
                                        If Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptX = 0 And Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptY = 0 Then Exit For
                                        kno = kno + 1
                                    Next m
                                    If kno > -1 Then
                                        For m = 0 To kno
                                            stRoomRouka2(0, m).StPoint.ptX = Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptX
                                            stRoomRouka2(0, m).StPoint.ptY = Hairetsu.stRoomRoukaOfst(0, m).StPoint.ptY
                                            stRoomRouka2(0, m).EnPoint.ptX = Hairetsu.stRoomRoukaOfst(0, m).EnPoint.ptX
                                            stRoomRouka2(0, m).EnPoint.ptY = Hairetsu.stRoomRoukaOfst(0, m).EnPoint.ptY
                                        Next m
                                        For m = 0 To kno
                                            sx1 = stRoomRouka2(0, m).StPoint.ptX
                                            sy1 = stRoomRouka2(0, m).StPoint.ptY
                                            sx2 = stRoomRouka2(0, m).EnPoint.ptX
                                            sy2 = stRoomRouka2(0, m).EnPoint.ptY
                                            gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptX
                                            gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptY
                                            d2 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2)
                                            ' Same acceptance test as for stairs, now with the
                                            ' room's crDistA. The foot g goes into the row just
                                            ' written, one column after ent; cnt6 - 1 addresses
                                            ' that row and the increment restores the counter.
                                            If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, sx1, sy1, sx2, sy2) = True AndAlso
                                                    Hairetsu.MyCal.JdgLineSegPoint(gx, gy, sx1, sy1, sx2, sy2) = True AndAlso d2 < crDistA + MaxWallWdth + 1 Then
                                                If flg3 = 1 Then
                                                    cnt6 = cnt6 - 1
                                                    Hairetsu.stHokouEach(cnt6, 2).ptX = gx
                                                    Hairetsu.stHokouEach(cnt6, 2).ptY = gy
                                                    cnt6 = cnt6 + 1
                                                ElseIf flg3 = 2 Then
                                                    cnt6 = cnt6 - 1
                                                    Hairetsu.stHokouEach(cnt6, 3).ptX = gx
                                                    Hairetsu.stHokouEach(cnt6, 3).ptY = gy
                                                    cnt6 = cnt6 + 1
                                                ElseIf flg3 = 3 Then
                                                    cnt6 = cnt6 - 1
                                                    Hairetsu.stHokouEach(cnt6, 4).ptX = gx
                                                    Hairetsu.stHokouEach(cnt6, 4).ptY = gy
                                                    cnt6 = cnt6 + 1
                                                End If
                                                flg = 1
                                                ' Corridor line m is split at g and the opposite
                                                ' corridor line at h, as in the stair step. EntLine
                                                ' keeps g to h, and its start is where the corridor
                                                ' walk begins.
                                                stRoomRouka2(0, m).EnPoint.ptX = gx
                                                stRoomRouka2(0, m).EnPoint.ptY = gy
                                                kno = kno + 1
                                                stRoomRouka2(0, kno).StPoint.ptX = gx
                                                stRoomRouka2(0, kno).StPoint.ptY = gy
                                                stRoomRouka2(0, kno).EnPoint.ptX = sx2
                                                stRoomRouka2(0, kno).EnPoint.ptY = sy2
                                                AL = 1000000
                                                kn2 = -1
                                                For p = 0 To kno - 1
                                                    tx1 = stRoomRouka2(0, p).StPoint.ptX
                                                    ty1 = stRoomRouka2(0, p).StPoint.ptY
                                                    tx2 = stRoomRouka2(0, p).EnPoint.ptX
                                                    ty2 = stRoomRouka2(0, p).EnPoint.ptY
                                                    If m <> p Then
                                                        hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptX
                                                        hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptY
                                                        If Hairetsu.MyCal.JdgParallelL(tx1, ty1, tx2, ty2, sx1, sy1, sx2, sy2) = True AndAlso Hairetsu.MyCal.JdgLineSegPoint(hx, hy, tx1, ty1, tx2, ty2) = True Then
                                                            d1 = Math.Sqrt((gx - hx) ^ 2 + (gy - hy) ^ 2)
                                                            If AL > d1 Then
                                                                AL = d1
                                                                kn2 = p
                                                            End If
                                                        End If
                                                    End If
                                                Next p
                                                If AL < 1000000 Then
                                                    px1 = stRoomRouka2(0, kn2).StPoint.ptX
                                                    py1 = stRoomRouka2(0, kn2).StPoint.ptY
                                                    px2 = stRoomRouka2(0, kn2).EnPoint.ptX
                                                    py2 = stRoomRouka2(0, kn2).EnPoint.ptY
                                                    hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptX
                                                    hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptY
                                                    EntLine.StPoint.ptX = gx
                                                    EntLine.StPoint.ptY = gy
                                                    EntLine.EnPoint.ptX = hx
                                                    EntLine.EnPoint.ptY = hy
                                                    stRoomRouka2(0, kn2).StPoint.ptX = px1
                                                    stRoomRouka2(0, kn2).StPoint.ptY = py1
                                                    stRoomRouka2(0, kn2).EnPoint.ptX = hx
                                                    stRoomRouka2(0, kn2).EnPoint.ptY = hy
                                                    kno = kno + 1
                                                    stRoomRouka2(0, kno).StPoint.ptX = hx
                                                    stRoomRouka2(0, kno).StPoint.ptY = hy
                                                    stRoomRouka2(0, kno).EnPoint.ptX = px2
                                                    stRoomRouka2(0, kno).EnPoint.ptY = py2
                                                End If
                                                '廊下に沿った経路の作成
                                                minLen = 10000000
                                                ' The walk along the corridor starts at g, on row
                                                ' stNo 0 of the split lines in stRoomRouka2.
                                                StartPt.ptX = EntLine.StPoint.ptX
                                                StartPt.ptY = EntLine.StPoint.ptY
                                                stNo = 0
                                                ReDim Route(0)
                                                '廊下を両方向（mode 1：線の向き、2：逆向き）に歩き、短い方を取る
                                                For mode = 1 To 2
                                                    ReDim RouteTmp(0)
                                                    ' RoukaOfstMake receives the split corridor lines,
                                                    ' the stair connection lines ChTmp and ChNTmp, and
                                                    ' the stair count. RouteTmp and routeLen are read
                                                    ' back after each call, and the shorter of the two
                                                    ' modes is copied into Route.
                                                    RoukaOfstMake(stNo, kno, mode, StartPt, stRoomRouka2, ChNTmp, ChTmp, Kaidan, RouteTmp, routeLen)
                                                    If routeLen < minLen Then
                                                        minLen = routeLen
                                                        ReDim Route(UBound(RouteTmp))
                                                        For p = 0 To UBound(RouteTmp)
                                                            Route(p).StPoint.ptX = RouteTmp(p).StPoint.ptX
                                                            Route(p).StPoint.ptY = RouteTmp(p).StPoint.ptY
                                                            Route(p).EnPoint.ptX = RouteTmp(p).EnPoint.ptX
                                                            Route(p).EnPoint.ptY = RouteTmp(p).EnPoint.ptY
                                                        Next p
                                                    End If
                                                Next mode
                                                ' hcnt becomes the index of the last filled column
                                                ' in the room's row, which holds g. Columns before
                                                ' it are copied to stHokou, and the corridor route
                                                ' follows from column hcnt. Example with flg3 1: a
                                                ' row f1, ent, g gives hcnt 2, and a three-segment
                                                ' Route fills columns 2 to 4 with its start points
                                                ' and column 5 with its last end point.
                                                hcnt = -1
                                                cnt6 = cnt6 - 1
                                                If Hairetsu.stHokouEach IsNot Nothing Then
                                                    For p = 0 To Hairetsu.stHokouEach.GetLength(1) - 1
                                                        If Hairetsu.stHokouEach(cnt6, p).ptX = 0 And Hairetsu.stHokouEach(cnt6, p).ptY = 0 Then Exit For
                                                        hcnt = hcnt + 1
                                                    Next p
                                                    If hcnt > -1 Then
                                                        For p = 0 To hcnt - 1
                                                            Hairetsu.stHokou(cnt6, p).ptX = Hairetsu.stHokouEach(cnt6, p).ptX
                                                            Hairetsu.stHokou(cnt6, p).ptY = Hairetsu.stHokouEach(cnt6, p).ptY
                                                        Next p
                                                        For p = 0 To UBound(Route)
                                                            If p <> UBound(Route) Then
                                                                Hairetsu.stHokou(cnt6, hcnt + p).ptX = Route(p).StPoint.ptX
                                                                Hairetsu.stHokou(cnt6, hcnt + p).ptY = Route(p).StPoint.ptY
                                                            Else
                                                                Hairetsu.stHokou(cnt6, hcnt + p).ptX = Route(p).StPoint.ptX
                                                                Hairetsu.stHokou(cnt6, hcnt + p).ptY = Route(p).StPoint.ptY
                                                                Hairetsu.stHokou(cnt6, hcnt + p + 1).ptX = Route(p).EnPoint.ptX
                                                                Hairetsu.stHokou(cnt6, hcnt + p + 1).ptY = Route(p).EnPoint.ptY
                                                            End If
                                                        Next p
                                                    End If
                                                    cnt6 = cnt6 + 1
                                                End If
                                            End If
                                        Next m
                                    End If
                                    ' Only when no line of corridor 0 was accepted is corridor 1
                                    ' tried, with stNo 1 and row 1 of stRoomRouka2.
                                    If flg = 0 Then
                                        kno = -1
                                        For m = 0 To Hairetsu.stRoomRoukaOfst.GetLength(1) - 1
                                            If Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptX = 0 And Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptY = 0 Then Exit For
                                            kno = kno + 1
                                        Next m
                                        If kno > -1 Then
                                            For m = 0 To kno
                                                stRoomRouka2(1, m).StPoint.ptX = Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptX
                                                stRoomRouka2(1, m).StPoint.ptY = Hairetsu.stRoomRoukaOfst(1, m).StPoint.ptY
                                                stRoomRouka2(1, m).EnPoint.ptX = Hairetsu.stRoomRoukaOfst(1, m).EnPoint.ptX
                                                stRoomRouka2(1, m).EnPoint.ptY = Hairetsu.stRoomRoukaOfst(1, m).EnPoint.ptY
                                            Next m
                                            For m = 0 To kno
                                                sx1 = stRoomRouka2(1, m).StPoint.ptX
                                                sy1 = stRoomRouka2(1, m).StPoint.ptY
                                                sx2 = stRoomRouka2(1, m).EnPoint.ptX
                                                sy2 = stRoomRouka2(1, m).EnPoint.ptY
                                                gx = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptX
                                                gy = Hairetsu.MyCal.NormalPntToSegLineC(mpX, mpY, sx1, sy1, sx2, sy2).ptY
                                                d2 = Math.Sqrt((gx - mpX) ^ 2 + (gy - mpY) ^ 2)
                                                If Hairetsu.MyCal.JdgParallelL(ax1, ay1, ax2, ay2, sx1, sy1, sx2, sy2) = True AndAlso
                                                        Hairetsu.MyCal.JdgLineSegPoint(gx, gy, sx1, sy1, sx2, sy2) = True AndAlso d2 < crDistA + MaxWallWdth + 1 Then
                                                    If flg3 = 1 Then
                                                        cnt6 = cnt6 - 1
                                                        Hairetsu.stHokouEach(cnt6, 2).ptX = gx
                                                        Hairetsu.stHokouEach(cnt6, 2).ptY = gy
                                                        cnt6 = cnt6 + 1
                                                    ElseIf flg3 = 2 Then
                                                        cnt6 = cnt6 - 1
                                                        Hairetsu.stHokouEach(cnt6, 3).ptX = gx
                                                        Hairetsu.stHokouEach(cnt6, 3).ptY = gy
                                                        cnt6 = cnt6 + 1
                                                    ElseIf flg3 = 3 Then
                                                        cnt6 = cnt6 - 1
                                                        Hairetsu.stHokouEach(cnt6, 4).ptX = gx
                                                        Hairetsu.stHokouEach(cnt6, 4).ptY = gy
                                                        cnt6 = cnt6 + 1
                                                    End If
                                                    stRoomRouka2(1, m).EnPoint.ptX = gx
                                                    stRoomRouka2(1, m).EnPoint.ptY = gy
                                                    kno = kno + 1
                                                    stRoomRouka2(1, kno).StPoint.ptX = gx
                                                    stRoomRouka2(1, kno).StPoint.ptY = gy
                                                    stRoomRouka2(1, kno).EnPoint.ptX = sx2
                                                    stRoomRouka2(1, kno).EnPoint.ptY = sy2
                                                    AL = 1000000
                                                    kn2 = -1
                                                    For p = 0 To kno - 1
                                                        tx1 = stRoomRouka2(1, p).StPoint.ptX
                                                        ty1 = stRoomRouka2(1, p).StPoint.ptY
                                                        tx2 = stRoomRouka2(1, p).EnPoint.ptX
                                                        ty2 = stRoomRouka2(1, p).EnPoint.ptY
                                                        If m <> p Then
                                                            hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptX
                                                            hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, tx1, ty1, tx2, ty2).ptY
                                                            If Hairetsu.MyCal.JdgParallelL(tx1, ty1, tx2, ty2, sx1, sy1, sx2, sy2) = True AndAlso Hairetsu.MyCal.JdgLineSegPoint(hx, hy, tx1, ty1, tx2, ty2) = True Then
                                                                d1 = Math.Sqrt((gx - hx) ^ 2 + (gy - hy) ^ 2)
                                                                If AL > d1 Then
                                                                    AL = d1
                                                                    kn2 = p
                                                                End If
                                                            End If
                                                        End If
                                                    Next p
                                                    If AL < 1000000 Then
                                                        px1 = stRoomRouka2(1, kn2).StPoint.ptX
                                                        py1 = stRoomRouka2(1, kn2).StPoint.ptY
                                                        px2 = stRoomRouka2(1, kn2).EnPoint.ptX
                                                        py2 = stRoomRouka2(1, kn2).EnPoint.ptY
                                                        hx = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptX
                                                        hy = Hairetsu.MyCal.NormalPntToSegLineC(gx, gy, px1, py1, px2, py2).ptY
                                                        EntLine.StPoint.ptX = gx
                                                        EntLine.StPoint.ptY = gy
                                                        EntLine.EnPoint.ptX = hx
                                                        EntLine.EnPoint.ptY = hy
                                                        stRoomRouka2(1, kn2).StPoint.ptX = px1
                                                        stRoomRouka2(1, kn2).StPoint.ptY = py1
                                                        stRoomRouka2(1, kn2).EnPoint.ptX = hx
                                                        stRoomRouka2(1, kn2).EnPoint.ptY = hy
                                                        kno = kno + 1
                                                        stRoomRouka2(1, kno).StPoint.ptX = hx
                                                        stRoomRouka2(1, kno).StPoint.ptY = hy
                                                        stRoomRouka2(1, kno).EnPoint.ptX = px2
                                                        stRoomRouka2(1, kno).EnPoint.ptY = py2
                                                    End If
                                                    '2つ目の廊下に沿った経路の作成
                                                    minLen = 10000000
                                                    ' Same two-direction walk as for corridor 0,
                                                    ' starting at g on corridor row 1.
                                                    StartPt.ptX = EntLine.StPoint.ptX
                                                    StartPt.ptY = EntLine.StPoint.ptY
                                                    stNo = 1
                                                    ReDim Route(0)
                                                    '廊下を両方向（mode 1：線の向き、2：逆向き）に歩き、短い方を取る
                                                    For mode = 1 To 2
                                                        ReDim RouteTmp(0)
                                                        RoukaOfstMake(stNo, kno, mode, StartPt, stRoomRouka2, ChNTmp, ChTmp, Kaidan, RouteTmp, routeLen)
                                                        If routeLen < minLen Then
                                                            minLen = routeLen
                                                            ReDim Route(UBound(RouteTmp))
                                                            For p = 0 To UBound(RouteTmp)
                                                                Route(p).StPoint.ptX = RouteTmp(p).StPoint.ptX
                                                                Route(p).StPoint.ptY = RouteTmp(p).StPoint.ptY
                                                                Route(p).EnPoint.ptX = RouteTmp(p).EnPoint.ptX
                                                                Route(p).EnPoint.ptY = RouteTmp(p).EnPoint.ptY
                                                            Next p
                                                        End If
                                                    Next mode
                                                    ' Same splice as for corridor 0: the in-room part
                                                    ' fills columns up to hcnt - 1, and the corridor
                                                    ' route continues from column hcnt in the same
                                                    ' stHokou row.
                                                    hcnt = -1
                                                    cnt6 = cnt6 - 1
                                                    If Hairetsu.stHokouEach IsNot Nothing Then
                                                        For p = 0 To Hairetsu.stHokouEach.GetLength(1) - 1
                                                            If Hairetsu.stHokouEach(cnt6, p).ptX = 0 And Hairetsu.stHokouEach(cnt6, p).ptY = 0 Then Exit For
                                                            hcnt = hcnt + 1
                                                        Next p
                                                        If hcnt > -1 Then
                                                            For p = 0 To hcnt - 1
                                                                Hairetsu.stHokou(cnt6, p).ptX = Hairetsu.stHokouEach(cnt6, p).ptX
                                                                Hairetsu.stHokou(cnt6, p).ptY = Hairetsu.stHokouEach(cnt6, p).ptY
                                                            Next p
                                                            For p = 0 To UBound(Route)
                                                                If p <> UBound(Route) Then
                                                                    Hairetsu.stHokou(cnt6, hcnt + p).ptX = Route(p).StPoint.ptX
                                                                    Hairetsu.stHokou(cnt6, hcnt + p).ptY = Route(p).StPoint.ptY
                                                                Else
                                                                    Hairetsu.stHokou(cnt6, hcnt + p).ptX = Route(p).StPoint.ptX
                                                                    Hairetsu.stHokou(cnt6, hcnt + p).ptY = Route(p).StPoint.ptY
                                                                    Hairetsu.stHokou(cnt6, hcnt + p + 1).ptX = Route(p).EnPoint.ptX
                                                                    Hairetsu.stHokou(cnt6, hcnt + p + 1).ptY = Route(p).EnPoint.ptY
                                                                End If
                                                            Next p
                                                        End If
                                                        cnt6 = cnt6 + 1
                                                    End If
                                                End If
                                            Next m
                                        End If
                                    End If
                                End If
                            Next j
                        End If
                    End If
                End If
            Next i
        End If
    End Sub
End Class

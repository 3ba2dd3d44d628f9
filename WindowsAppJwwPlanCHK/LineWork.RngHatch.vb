' Turns loose line segments into closed outline point lists, tests outlines for parallel edge
' pairs, and builds hatch data over the outlines' extent. MakeRng removes duplicate and
' zero-length segments, then chains the rest end to end, starting from a given segment, into an
' array of points. WlineCHK, HatchMake and HtchSepMake read the shared two-dimensional array
' stPolylineRng, where each row is an outline that ends at its first point equal to exactly (0,0).
' HtchSepMake returns the points where one line crosses the outline edges, ordered by distance
' from the line's start. HatchMake widens the outlines' bounding box pass by pass, sets BaseLine
' and pitches for the angle LnAngl, calls EachSepMake1 or EachSepMake2, and measures HtchLineSep1
' to HtchLineSep3 until their totals settle.
Partial Public Class LineWork

    ''' <summary>
    ''' POLYLINEを構成するLINEをまとめる処理
    ''' </summary>
    ''' <param name="stPreLine">前の始点がナニだったのかを調べるLINE</param>
    ''' <param name="stLine">POLYLINE構成LINE</param>
    ''' <param name="FnshCnt">構成点数</param>
    ''' <returns>POLYLINE構成点の配列</returns>
    Public Function MakeRng(stPreLine As Line, stLine() As Line, ByRef FnshCnt As Integer) As POINT()

        Dim i As Integer
        Dim m As Integer
        Dim j As Integer

        Dim StpointX As Double
        Dim StpointY As Double
        Dim EnpointX As Double
        Dim EnpointY As Double

        Dim Stpt2X As Double
        Dim Stpt2Y As Double
        Dim Enpt2X As Double
        Dim Enpt2Y As Double

        Dim FlgInner As Integer
        Dim CHKFlg As Integer
        ' Holds indices of segments found to repeat an earlier kept segment, so the outer loop
        ' skips them; an index can be added more than once, which Contains tolerates.
        Dim TgtList As New List(Of Integer)

        ' Stays -1 unless the chain closes back on the start of stPreLine.
        FnshCnt = -1

        j = UBound(stLine)
        ' Sized for every input segment and compacted to the kept count after the loop.
        Dim TgtLine(j) As Line
        Dim IX0 As Integer

        TgtList.Clear()
        IX0 = 0
        For m = 0 To j
            If TgtList.Contains(m) = False Then
                StpointX = stLine(m).StPoint.ptX
                StpointY = stLine(m).StPoint.ptY
                EnpointX = stLine(m).EnPoint.ptX
                EnpointY = stLine(m).EnPoint.ptY
                'そもそも円のように始点が終点である線のために処理を分ける
                FlgInner = 0
                ' Endpoints within 0.01 on both axes mark a zero-length segment, which is not
                ' copied; its duplicates are still marked below.
                If Math.Abs(EnpointX - StpointX) < 0.01 And Math.Abs(EnpointY - StpointY) < 0.01 Then
                    FlgInner = 1
                End If
                For i = 0 To j
                    Stpt2X = stLine(i).StPoint.ptX
                    Stpt2Y = stLine(i).StPoint.ptY
                    Enpt2X = stLine(i).EnPoint.ptX
                    Enpt2Y = stLine(i).EnPoint.ptY
                    If m <> i Then
                        ' A segment matches either in the same direction or reversed; index m
                        ' itself is never marked, so the first copy of each segment is the one
                        ' kept.
                        If Math.Abs(StpointX - Stpt2X) < 0.01 And Math.Abs(StpointY - Stpt2Y) < 0.01 And Math.Abs(EnpointX - Enpt2X) < 0.01 And Math.Abs(EnpointY - Enpt2Y) < 0.01 Then
                            TgtList.Add(i)
                        ElseIf Math.Abs(StpointX - Enpt2X) < 0.01 And Math.Abs(StpointY - Enpt2Y) < 0.01 And Math.Abs(EnpointX - Stpt2X) < 0.01 And Math.Abs(EnpointY - Stpt2Y) < 0.01 Then
                            TgtList.Add(i)
                        End If
                    End If
                Next
                If FlgInner = 0 Then
                    TgtLine(IX0).StPoint.ptX = StpointX
                    TgtLine(IX0).StPoint.ptY = StpointY
                    TgtLine(IX0).EnPoint.ptX = EnpointX
                    TgtLine(IX0).EnPoint.ptY = EnpointY
                    IX0 += 1
                End If
            End If
        Next
        ' When no segment is kept IX0 is 0, the ReDim to -1 leaves an empty array and PlineUB
        ' becomes -1.
        ReDim Preserve TgtLine(IX0 - 1)

        Dim PlineUB As Integer
        PlineUB = UBound(TgtLine)
        Dim PltmpPline() As POINT
        If PlineUB = -1 Then
            ReDim PltmpPline(-1)
        Else
            ' Room for 2*PlineUB+1 points; with 4 kept segments, PlineUB is 3 and there are 7
            ' slots.
            ReDim PltmpPline(PlineUB * 2)
        End If
        Dim TrgtCnt As Integer
        Dim k As Integer
        Dim PlinCnt As Integer
        k = 0
        TrgtCnt = 0
        CHKFlg = 0
        PlinCnt = 0
        ' Each pass adds at most one linked segment. Example square (10,10)-(20,10),
        ' (20,10)-(20,20), (20,20)-(10,20), (10,20)-(10,10) with stPreLine the first: passes 1 to
        ' 3 store (10,10), (20,10), (20,20), (10,20); pass 4 finds the far end (10,10) back at the
        ' start and closes with FnshCnt 4.
        Do While CHKFlg = 1 Or PlinCnt = 0
            ' TrgtCnt caps the passes at the number of kept segments; with none kept the loop ends
            ' at once.
            If TrgtCnt = (PlineUB + 1) Then
                Exit Do
            End If
            If PlinCnt = 0 Then
                ' On the first pass the start of stPreLine is the closure target and its end is
                ' the point to extend from.
                StpointX = stPreLine.StPoint.ptX
                StpointY = stPreLine.StPoint.ptY
                Enpt2X = stPreLine.EnPoint.ptX
                Enpt2Y = stPreLine.EnPoint.ptY
                'フィーチャーの位置を元に最初のライン選定。フィーチャーは過去の構成繰り返しで確定を優先
                'フィーチャーのある線が先に登録されているのと、ある程度の順序は不明ながら旧PGの点群の並順が影響したかも
                For m = 0 To PlineUB
                    ' Exact equality, not the 0.1 tolerance; the last matching index wins, and k
                    ' stays 0 if none matches.
                    If (StpointX = TgtLine(m).StPoint.ptX And StpointY = TgtLine(m).StPoint.ptY And Enpt2X = TgtLine(m).EnPoint.ptX And Enpt2Y = TgtLine(m).EnPoint.ptY) Then
                        k = m
                    End If
                Next
            ElseIf CHKFlg = 1 Then
                '構成繰り返しの設定(構成繰り返しは速度に怪しい面がある)
                If PlinCnt <> 0 And Math.Abs(StpointX - Stpt2X) < 0.1 And Math.Abs(StpointY - Stpt2Y) < 0.1 Then
                    PltmpPline(PlinCnt).ptX = Stpt2X
                    PltmpPline(PlinCnt).ptY = Stpt2Y
                    FnshCnt = PlinCnt
                    Exit Do
                Else
                    ' No closure yet: the far end of the last linked segment becomes the point to
                    ' extend from.
                    Enpt2X = Stpt2X
                    Enpt2Y = Stpt2Y
                End If
            End If
            CHKFlg = 0
            For m = 0 To PlineUB
                ' Only the segment linked on the previous pass is excluded from the search.
                If m <> k Then
                    EnpointX = TgtLine(m).StPoint.ptX
                    EnpointY = TgtLine(m).StPoint.ptY
                    'ポリラインの構成点をX,Y座標探索
                    If Math.Abs(Enpt2X - EnpointX) < 0.1 And Math.Abs(Enpt2Y - EnpointY) < 0.1 Then
                        ' The first link also stores the start of stPreLine at index 0, so a
                        ' result always begins there.
                        If PlinCnt = 0 Then
                            PltmpPline(0).ptX = StpointX
                            PltmpPline(0).ptY = StpointY
                            PlinCnt = PlinCnt + 1
                        End If
                        PltmpPline(PlinCnt).ptX = EnpointX
                        PltmpPline(PlinCnt).ptY = EnpointY
                        Stpt2X = TgtLine(m).EnPoint.ptX
                        Stpt2Y = TgtLine(m).EnPoint.ptY
                        EnpointX = TgtLine(m).StPoint.ptX
                        EnpointY = TgtLine(m).StPoint.ptY
                        PlinCnt = PlinCnt + 1
                        CHKFlg = 1
                        k = m
                        Exit For
                    Else
                        ' A zero far end marks "no link found"; a found link leaves through Exit
                        ' For with the far end set.
                        Stpt2X = 0
                        Stpt2Y = 0
                        EnpointX = TgtLine(m).EnPoint.ptX
                        EnpointY = TgtLine(m).EnPoint.ptY
                        ' Same test against the candidate's end, for a segment stored in the
                        ' reverse direction.
                        If Math.Abs(Enpt2X - EnpointX) < 0.1 And Math.Abs(Enpt2Y - EnpointY) < 0.1 Then
                            If PlinCnt = 0 Then
                                PltmpPline(0).ptX = StpointX
                                PltmpPline(0).ptY = StpointY
                                PlinCnt = PlinCnt + 1
                            End If
                            PltmpPline(PlinCnt).ptX = EnpointX
                            PltmpPline(PlinCnt).ptY = EnpointY
                            Stpt2X = TgtLine(m).StPoint.ptX
                            Stpt2Y = TgtLine(m).StPoint.ptY
                            PlinCnt = PlinCnt + 1
                            CHKFlg = 1
                            k = m
                            Exit For
                        Else
                            Stpt2X = 0
                            Stpt2Y = 0
                        End If
                    End If
                End If
            Next
            ' No link on this pass. With nothing built, slot 0 is cleared; otherwise every built
            ' point is set to (0,0), so readers that stop at (0,0) see an empty outline. A far end
            ' lying exactly at (0,0) is treated the same way.
            If Stpt2X = 0 And Stpt2Y = 0 And PlinCnt = 0 Then
                PltmpPline(0).ptX = 0
                PltmpPline(0).ptY = 0
            ElseIf Stpt2X = 0 And Stpt2Y = 0 And PlinCnt > 0 Then
                For i = 0 To PlinCnt - 1
                    PltmpPline(i).ptX = 0
                    PltmpPline(i).ptY = 0
                Next
            End If

            ' When PlinCnt is above 0 and CHKFlg is 0 the loop now ends; with PlinCnt still 0 the
            ' first pass is retried until the cap.
            TrgtCnt = TrgtCnt + 1
        Loop
        ' Keeps indices 0 to PlinCnt, which includes the closing point when one was written.
        ReDim Preserve PltmpPline(PlinCnt)
        MakeRng = PltmpPline
    End Function

    ''' <summary>
    ''' 壁厚のしきい値判定
    ''' </summary>
    ''' <param name="i">該当図形番号</param>
    ''' <param name="T">該当データ列数</param>
    ''' <returns>結果</returns>
    Public Function WlineCHK(i As Integer, T As Integer) As Boolean
        Dim X1, Y1, X2, Y2, X3, Y3, X4, Y4, X5, Y5, X6, Y6, LineDst As Double
        WlineCHK = False
        ' The edge from point 0 to point 1 of row i is the reference edge that every other edge is
        ' compared against.
        X1 = stPolylineRng(i, 0).ptX
        Y1 = stPolylineRng(i, 0).ptY
        X2 = stPolylineRng(i, 1).ptX
        Y2 = stPolylineRng(i, 1).ptY
        Dim s As Integer

        ' T is the last point index of the row; s = T takes the closing edge from point T back to
        ' point 0, and s = 0 is the reference edge itself.
        For s = 0 To T
            If s <> T Then
                X3 = stPolylineRng(i, s).ptX
                Y3 = stPolylineRng(i, s).ptY
                X4 = stPolylineRng(i, (s + 1)).ptX
                Y4 = stPolylineRng(i, (s + 1)).ptY
            Else
                X3 = stPolylineRng(i, T).ptX
                Y3 = stPolylineRng(i, T).ptY
                X4 = stPolylineRng(i, 0).ptX
                Y4 = stPolylineRng(i, 0).ptY
            End If
            If MyCal.JdgParallelL(X1, Y1, X2, Y2, X3, Y3, X4, Y4) = True Then
                LineDst = MyCal.LineSegDst(X1, Y1, X3, Y3, X4, Y4)
                ' The band is widened by 0.0001 each side; with MinWallWdth 100 and MaxClmnWdth
                ' 1000, distances from 99.9999 to 1000.0001 pass.
                If LineDst >= (Me.MinWallWdth - 0.0001) And LineDst <= (Me.MaxClmnWdth + 0.0001) Then
                    ' The reference edge's midpoint is projected onto the candidate edge; a
                    ' parallel edge that does not overlap it at that point fails the next test.
                    X5 = (X1 + X2) / 2
                    Y5 = (Y1 + Y2) / 2
                    X6 = MyCal.NormalPntToSegLineC(X5, Y5, X3, Y3, X4, Y4).ptX
                    Y6 = MyCal.NormalPntToSegLineC(X5, Y5, X3, Y3, X4, Y4).ptY
                    If MyCal.JdgLineSegPointL(X6, Y6, X3, Y3, X4, Y4) Then
                        ' The first qualifying edge ends the search; without one the result stays
                        ' False.
                        WlineCHK = True
                        Exit For
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Grows the bounding box of all outlines pass by pass and rebuilds the hatch lines. It stops
    ''' when none of the three hatch totals changes by HtchLmt or more, or when 150 passes are
    ''' reached.
    ''' </summary>
    Public Sub HatchMake(ByVal CHKFlg As Boolean)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim x1, y1, x2, y2, dy1 As Double
        Dim Pcnt As Integer
        Dim Cnt0 As Integer
        Dim getsize As Integer
        Dim BaseRng(1) As Double

        Dim MnX, MxX, MnY, MxY As Double
        Dim RngFlg As Integer
        Dim HtchLnPtch As Double
        Dim HtchGrpPtch As Double
        Dim Ptchmlt As Single
        Dim HtchLmt As Single

        Dim HtchSum1 As Double
        Dim HtchSum2 As Double
        Dim HtchSum3 As Double
        Dim HtchSumOld1 As Double
        Dim HtchSumOld2 As Double
        Dim HtchSumOld3 As Double

        ' Becomes 1 once any row holds at least two points before its (0,0) terminator.
        RngFlg = 0  '******ハッチ複数設定(45度方向同色琴平グループ)******
        ' If no row has two points, RngFlg stays 0, the bounds keep their starting values of
        ' plus or minus 1000000, and no base line is built.
        If Not (stPolylineRng Is Nothing) Then
            getsize = stPolylineRng.GetLength(0) - 1
            MnX = 1000000
            MxX = -1000000
            MnY = 1000000
            MxY = -1000000
            For k = 0 To getsize
                ' i ends as the index of the last point before the first (0,0) in the row, or -1
                ' if the row starts with (0,0).
                i = -1
                For j = 0 To stPolylineRng.GetLength(1) - 1
                    If stPolylineRng(k, j).ptX = 0 And stPolylineRng(k, j).ptY = 0 Then
                        Exit For
                    Else
                        i = i + 1
                    End If
                Next
                If i > 0 Then
                    RngFlg = 1
                    ' The box is taken over points 0 to i-1 of the row.
                    For j = 1 To i - 1
                        x1 = stPolylineRng(k, j - 1).ptX
                        y1 = stPolylineRng(k, j - 1).ptY
                        x2 = stPolylineRng(k, j).ptX
                        y2 = stPolylineRng(k, j).ptY
                        If x1 < MnX Then
                            MnX = x1
                        End If
                        If x2 < MnX Then
                            MnX = x2
                        End If
                        If x1 > MxX Then
                            MxX = x1
                        End If
                        If x2 > MxX Then
                            MxX = x2
                        End If
                        If y1 < MnY Then
                            MnY = y1
                        End If
                        If y2 < MnY Then
                            MnY = y2
                        End If
                        If y1 > MxY Then
                            MxY = y1
                        End If
                        If y2 > MxY Then
                            MxY = y2
                        End If
                    Next j
                End If
            Next k

            ' A negative Pcnt asks for another pass; each pass recomputes it from the totals.
            Pcnt = -1             'こっちのが範囲を拡大したせいか、やたら多い直線が確認されるような・・
            Cnt0 = 0
            If CHKFlg = False Then
                ' When CHKFlg is False the count starts at 99, so there is no baseline pass. At
                ' most 51 passes run, and the first is compared against totals of zero with
                ' HtchLmt at 100000.
                Cnt0 = 99
            End If
            Do While Pcnt < 0 And Cnt0 < 150    '前回からの連結により確定された図形と同様ならループ
                ' Ptchmlt starts at 0 and grows by 2, and the box growth is cumulative: on pass 1
                ' MnX drops by 3.0004, on pass 2 by a further 5.0004, for a total of 8.0008; each
                ' side uses its own constant.
                Ptchmlt = Ptchmlt + 2
                MnX = MnX - 1.0004 - Ptchmlt
                MxX = MxX + 2.0003 + Ptchmlt
                MnY = MnY - 3.0002 - Ptchmlt
                MxY = MxY + 4.0001 + Ptchmlt
                ' With RngFlg 0 no base line is set and EachSepMake1 or EachSepMake2 is not
                ' called; the totals below read whatever the HtchLineSep arrays already hold.
                If RngFlg = 1 Then
                    ' LnAngl is split into bands: 0 or 180, up to 45, below 90, 90, up to 135, and
                    ' below 180. A value outside these bands takes no branch.
                    If LnAngl = 0 Or LnAngl = 180 Then       'ライン基底分割作成
                        BaseLine.StPoint.ptX = MnX
                        BaseLine.StPoint.ptY = MnY
                        BaseLine.EnPoint.ptX = MxX
                        BaseLine.EnPoint.ptY = MnY
                        HtchGrpPtch = GrpPtch
                        HtchLnPtch = LnPtch
                        ' A horizontal base line runs along the box's bottom edge; for a height of
                        ' 1000 and GrpPtch 300 the count is Floor(3.33)+1 = 4.
                        getsize = Math.Floor((MxY - MnY) / HtchGrpPtch) + 1
                        Call EachSepMake1(getsize, HtchGrpPtch, HtchLnPtch, 0)
                    ElseIf LnAngl <= 45 Then
                        BaseLine.StPoint.ptX = MnX
                        BaseLine.StPoint.ptY = MnY
                        BaseLine.EnPoint.ptX = MnX + (MxX - MnX)
                        ' The base line rises at LnAngl across the full width.
                        BaseLine.EnPoint.ptY = MnY + (MxX - MnX) * Math.Tan(MyCal.DegToRad(LnAngl))
                        ' Pitches are divided by the cosine; at 30 degrees, GrpPtch 300 gives
                        ' HtchGrpPtch 346.4 and dy1 is 300/0.5 = 600.
                        HtchLnPtch = LnPtch / Math.Cos(MyCal.DegToRad(LnAngl))
                        HtchGrpPtch = GrpPtch / Math.Cos(MyCal.DegToRad(LnAngl))
                        getsize = Math.Abs(Math.Floor((MxY - MnY) / HtchGrpPtch)) + 1
                        dy1 = GrpPtch / Math.Sin(MyCal.DegToRad(LnAngl))
                        ' The count is the larger of the height and width measures; for a box 1200
                        ' wide and 800 high at 30 degrees, both give 3.
                        If getsize < Math.Abs(Math.Floor((MxX - MnX) / dy1)) + 1 Then
                            getsize = Math.Abs(Math.Floor((MxX - MnX) / dy1)) + 1
                        End If
                        Call EachSepMake2(getsize, HtchGrpPtch, HtchLnPtch, 0)
                    ElseIf LnAngl < 90 Then
                        BaseLine.StPoint.ptX = MnX
                        BaseLine.StPoint.ptY = MnY
                        ' Between 45 and 90 degrees the base line climbs the full height from the
                        ' bottom-left corner, and the pitches are divided by the sine.
                        BaseLine.EnPoint.ptX = MnX + (MxY - MnY) * Math.Tan(MyCal.DegToRad(90 - LnAngl))
                        BaseLine.EnPoint.ptY = MnY + (MxY - MnY)
                        HtchLnPtch = LnPtch / Math.Sin(MyCal.DegToRad(LnAngl))
                        HtchGrpPtch = GrpPtch / Math.Sin(MyCal.DegToRad(LnAngl))
                        getsize = Math.Abs(Math.Floor((MxX - MnX) / HtchGrpPtch)) + 1
                        dy1 = GrpPtch / Math.Cos(MyCal.DegToRad(LnAngl))
                        If getsize < Math.Abs(Math.Floor((MxY - MnY) / dy1)) + 1 Then
                            getsize = Math.Abs(Math.Floor((MxY - MnY) / dy1)) + 1
                        End If
                        Call EachSepMake2(getsize, HtchGrpPtch, HtchLnPtch, 90)
                    ElseIf LnAngl = 90 Then
                        ' A vertical base line runs up the left edge, and the count comes from the
                        ' box width.
                        BaseLine.StPoint.ptX = MnX
                        BaseLine.StPoint.ptY = MnY
                        BaseLine.EnPoint.ptX = MnX
                        BaseLine.EnPoint.ptY = MxY
                        HtchGrpPtch = GrpPtch
                        HtchLnPtch = LnPtch
                        getsize = Math.Floor((MxX - MnX) / HtchGrpPtch) + 1
                        Call EachSepMake1(getsize, HtchGrpPtch, HtchLnPtch, 90)
                    ElseIf LnAngl <= 135 Then
                        ' From 90 to 135 degrees the base line starts at the bottom-right corner
                        ' and leans left as it climbs the full height.
                        BaseLine.StPoint.ptX = MnX + (MxX - MnX)
                        BaseLine.StPoint.ptY = MnY
                        BaseLine.EnPoint.ptX = MnX + (MxX - MnX) - (MxY - MnY) * Math.Tan(MyCal.DegToRad(90 - (180 - LnAngl)))
                        BaseLine.EnPoint.ptY = MnY + (MxY - MnY)
                        HtchLnPtch = LnPtch / Math.Sin(MyCal.DegToRad(180 - LnAngl))
                        HtchGrpPtch = GrpPtch / Math.Sin(MyCal.DegToRad(180 - LnAngl))
                        getsize = Math.Abs(Math.Floor((MxX - MnX) / HtchGrpPtch)) + 1
                        dy1 = GrpPtch / Math.Cos(MyCal.DegToRad(180 - LnAngl))
                        If getsize < Math.Abs(Math.Floor((MxY - MnY) / dy1)) + 1 Then
                            getsize = Math.Abs(Math.Floor((MxY - MnY) / dy1)) + 1
                        End If
                        Call EachSepMake2(getsize, HtchGrpPtch, HtchLnPtch, 90)
                    ElseIf LnAngl < 180 Then
                        ' Between 135 and 180 degrees the line runs from the bottom-right to the
                        ' left edge; the pitches use the cosine of 180 - LnAngl.
                        BaseLine.StPoint.ptX = MnX + (MxX - MnX)
                        BaseLine.StPoint.ptY = MnY
                        BaseLine.EnPoint.ptX = MnX
                        BaseLine.EnPoint.ptY = MnY + (MxX - MnX) * Math.Tan(MyCal.DegToRad(90 - (LnAngl - 90)))
                        HtchLnPtch = LnPtch / Math.Cos(MyCal.DegToRad(180 - LnAngl))
                        HtchGrpPtch = GrpPtch / Math.Cos(MyCal.DegToRad(180 - LnAngl))
                        getsize = Math.Abs(Math.Floor((MxY - MnY) / HtchGrpPtch)) + 1
                        dy1 = GrpPtch / Math.Sin(MyCal.DegToRad(180 - LnAngl))
                        If getsize < Math.Abs(Math.Floor((MxX - MnX) / dy1)) + 1 Then
                            getsize = Math.Abs(Math.Floor((MxX - MnX) / dy1)) + 1
                        End If
                        Call EachSepMake2(getsize, HtchGrpPtch, HtchLnPtch, 0)
                        '******ハッチ複数設定(45度方向同色琴平グループ)******
                    End If
                End If
                ' Each total is the sum of squared lengths, not lengths, of the paired points in
                ' one HtchLineSep array.
                HtchSum1 = 0
                HtchSum2 = 0
                HtchSum3 = 0
                If Not (HtchLineSep1 Is Nothing) Then
                    For k = 0 To HtchLineSep1.GetLength(0) - 1
                        i = -1
                        For j = 0 To HtchLineSep1.GetLength(1) - 1
                            If HtchLineSep1(k, j).ptX = 0 And HtchLineSep1(k, j).ptY = 0 Then
                                Exit For
                            Else
                                i = i + 1
                            End If
                        Next
                        If i > 0 Then      'ハッチの数値
                            For j = 1 To i
                                ' Even j pairs points 1-2, 3-4 and so on, and point 0 is never
                                ' paired, matching HtchSepMake's layout of the start at index 0
                                ' and crossings after it. Row (1,5), (10,5), (30,5), (50,5),
                                ' (70,5) adds 400 + 400 = 800.
                                If j Mod 2 = 0 Then
                                    x1 = HtchLineSep1(k, j - 1).ptX   'ループ数が偶数の時にハッチカウントアップ
                                    y1 = HtchLineSep1(k, j - 1).ptY
                                    x2 = HtchLineSep1(k, j).ptX
                                    y2 = HtchLineSep1(k, j).ptY
                                    HtchSum1 = HtchSum1 + (x1 - x2) ^ 2 + (y1 - y2) ^ 2
                                End If
                            Next
                        End If
                    Next
                End If
                If Not (HtchLineSep2 Is Nothing) Then
                    For k = 0 To HtchLineSep2.GetLength(0) - 1
                        i = -1
                        For j = 0 To HtchLineSep2.GetLength(1) - 1
                            If HtchLineSep2(k, j).ptX = 0 And HtchLineSep2(k, j).ptY = 0 Then
                                Exit For
                            Else
                                i = i + 1
                            End If
                        Next
                        If i > 0 Then      'ハッチの数値
                            For j = 1 To i
                                If j Mod 2 = 0 Then
                                    x1 = HtchLineSep2(k, j - 1).ptX   'ループ数が偶数の時にハッチカウントアップ
                                    y1 = HtchLineSep2(k, j - 1).ptY
                                    x2 = HtchLineSep2(k, j).ptX
                                    y2 = HtchLineSep2(k, j).ptY
                                    HtchSum2 = HtchSum2 + (x1 - x2) ^ 2 + (y1 - y2) ^ 2
                                End If
                            Next
                        End If
                    Next
                End If
                If Not (HtchLineSep3 Is Nothing) Then
                    For k = 0 To HtchLineSep3.GetLength(0) - 1
                        i = -1
                        For j = 0 To HtchLineSep3.GetLength(1) - 1
                            If HtchLineSep3(k, j).ptX = 0 And HtchLineSep3(k, j).ptY = 0 Then
                                Exit For
                            Else
                                i = i + 1
                            End If
                        Next
                        If i > 0 Then      'ハッチの数値
                            For j = 1 To i
                                If j Mod 2 = 0 Then
                                    x1 = HtchLineSep3(k, j - 1).ptX   'ループ数が偶数の時にハッチカウントアップ
                                    y1 = HtchLineSep3(k, j - 1).ptY
                                    x2 = HtchLineSep3(k, j).ptX
                                    y2 = HtchLineSep3(k, j).ptY
                                    HtchSum3 = HtchSum3 + (x1 - x2) ^ 2 + (y1 - y2) ^ 2
                                End If
                            Next
                        End If
                    Next
                End If
                Pcnt = 0
                ' Only a pass with Cnt0 = 0 records reference totals; it also sets Pcnt to -1 so
                ' another pass follows.
                If Cnt0 = 0 Then
                    Pcnt = -1
                    HtchSumOld1 = HtchSum1
                    HtchSumOld2 = HtchSum2
                    HtchSumOld3 = HtchSum3
                Else
                    ' The allowed change grows tenfold every 25 passes, from 100 up to 10000000,
                    ' so later passes settle more easily.
                    If Cnt0 < 25 Then
                        HtchLmt = 100
                    ElseIf Cnt0 < 50 Then
                        HtchLmt = 1000
                    ElseIf Cnt0 < 75 Then
                        HtchLmt = 10000
                    ElseIf Cnt0 < 100 Then
                        HtchLmt = 100000
                    ElseIf Cnt0 < 125 Then
                        HtchLmt = 1000000
                    ElseIf Cnt0 < 150 Then
                        HtchLmt = 10000000
                    End If
                    ' A total that is zero both now and in the reference is ignored. One that
                    ' moved by HtchLmt or more lowers Pcnt, forces another pass and becomes the
                    ' new reference.
                    If Not (HtchSumOld1 = 0 And HtchSum1 = 0) Then    '二回目からの処理
                        If Math.Abs(HtchSumOld1 - HtchSum1) < HtchLmt Then
                        Else
                            Pcnt = Pcnt - 1
                            HtchSumOld1 = HtchSum1
                        End If
                    End If
                    If Not (HtchSumOld2 = 0 And HtchSum2 = 0) Then    '二回目からの処理
                        If Math.Abs(HtchSumOld2 - HtchSum2) < HtchLmt Then
                        Else
                            Pcnt = Pcnt - 1
                            HtchSumOld2 = HtchSum2
                        End If
                    End If
                    If Not (HtchSumOld3 = 0 And HtchSum3 = 0) Then    '二回目からの処理
                        If Math.Abs(HtchSumOld3 - HtchSum3) < HtchLmt Then
                        Else
                            Pcnt = Pcnt - 1
                            HtchSumOld3 = HtchSum3
                        End If
                    End If
                End If
                ' The loop ends when Cnt0 reaches 150 even if the totals still change.
                Cnt0 = Cnt0 + 1
            Loop
        End If
    End Sub


    ''' <summary>
    ''' ハッチング座標の取得
    ''' </summary>
    ''' <param name="X1">一つ目の点X座標</param>
    ''' <param name="Y1">一つ目の点Y座標</param>
    ''' <param name="X2">二つ目の点X座標</param>
    ''' <param name="Y2">二つ目の点Y座標</param>
    ''' <returns>交点座標</returns>
    Public Function HtchSepMake(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As POINT()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim Pcnt As Integer
        Dim Cnt As Integer
        Dim PaCnt As Integer

        Dim X3 As Double
        Dim X4 As Double
        Dim Y3 As Double
        Dim Y4 As Double

        Dim tmpPa(3) As Double
        Dim getsize As Integer
        Dim tmpPint1() As POINT
        Dim tmpPint2() As POINT

        Dim DisLt As Double
        Dim tmpLt As Double
        Dim SepIdx As Integer

        ' tmpPint2 has one slot per row and tmpPint1 has 2*(rows-1)+1 slots; tmpPint2 holds the
        ' start point plus the sorted crossings.
        getsize = stPolylineRng.GetLength(0) - 1
        ReDim tmpPint2(getsize)
        ReDim tmpPint1(getsize * 2)

        Cnt = 0
        For k = 0 To getsize
            Pcnt = -1
            For j = 0 To stPolylineRng.GetLength(1) - 1
                ' A point at exactly (0,0) ends the row, so Pcnt is the index of its last point.
                If stPolylineRng(k, j).ptX = 0 And stPolylineRng(k, j).ptY = 0 Then
                    Exit For
                Else
                    Pcnt = Pcnt + 1
                End If
            Next
            If Pcnt > 0 Then
                ' Only edges between consecutive stored points are tested; a row is closed only if
                ' its last point repeats its first, as MakeRng's output does when it closes.
                For j = 1 To Pcnt
                    X3 = stPolylineRng(k, j - 1).ptX
                    Y3 = stPolylineRng(k, j - 1).ptY
                    X4 = stPolylineRng(k, j).ptX
                    Y4 = stPolylineRng(k, j).ptY

                    PaCnt = 0
                    If MyCal.JdgLineIntSec2(X1, Y1, X2, Y2, X3, Y3, X4, Y4) = True Then
                        ' The values from LineIntSec fill tmpPa in order, and only the first two
                        ' are used as the crossing's X and Y.
                        For Each x In MyCal.LineIntSec(X1, Y1, X2, Y2, X3, Y3, X4, Y4)
                            tmpPa(PaCnt) = x
                            PaCnt = PaCnt + 1
                        Next
                        tmpPint1(Cnt).ptX = tmpPa(0) '交点を格納
                        tmpPint1(Cnt).ptY = tmpPa(1)
                        Cnt = Cnt + 1
                    End If
                Next j
            End If
        Next k

        ' With no crossings, Cnt is 0 and the ReDim to -1 leaves tmpPint1 empty.
        ReDim Preserve tmpPint1(Cnt - 1)
        If Cnt <> 0 Then      'ハッチの数値
            ' Index 0 always holds the line's start, and crossings follow from index 1.
            tmpPint2(0).ptX = X1
            tmpPint2(0).ptY = Y1
            SepIdx = 1
            ' Selection by distance from the start: each round takes the nearest remaining
            ' crossing, and on a tie the lowest index wins. Crossings at distances 7, 2 and 5 come
            ' out as 2, 5, 7.
            For j = 0 To Cnt - 1
                DisLt = 1000000
                For k = 0 To Cnt - 1
                    X3 = tmpPint1(k).ptX
                    Y3 = tmpPint1(k).ptY
                    tmpLt = Math.Sqrt((X1 - X3) ^ 2 + (Y1 - Y3) ^ 2)
                    If tmpLt < DisLt Then
                        DisLt = tmpLt
                        i = k
                    End If
                Next
                For k = 0 To Cnt - 1
                    If k = i Then
                        tmpPint2(SepIdx).ptX = tmpPint1(k).ptX
                        tmpPint2(SepIdx).ptY = tmpPint1(k).ptY
                        ' A taken crossing is moved to (1000000,1000000), far beyond the starting
                        ' DisLt of 1000000 for normal coordinates, so it is not taken again.
                        tmpPint1(k).ptX = 1000000
                        tmpPint1(k).ptY = 1000000
                        Exit For
                    End If
                Next
                SepIdx = SepIdx + 1
            Next
        End If
        ' Unused slots stay (0,0), so readers that stop at (0,0) see only the start and the
        ' crossings.
        HtchSepMake = tmpPint2

    End Function

End Class

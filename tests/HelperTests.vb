''' <summary>
''' 呼び出し元の無い領域の補助：MakeRng、WlineCHK、ModelWork.ChckLine、AreaCal、AreaCal2、AreaCalC、JdgLineHolizon(L)
''' </summary>
Public Class HelperTests

    ''' <summary>
    ''' Line is filled field by field without New, which works because it is a structure.
    ''' </summary>
    Private Function Sen(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Line
        Dim stLn As Line
        stLn.StPoint.ptX = X1
        stLn.StPoint.ptY = Y1
        stLn.EnPoint.ptX = X2
        stLn.EnPoint.ptY = Y2
        Return stLn
    End Function

    ' 点列を閉じた線（stChckLine）にする
    Private Sub ChckLineSet(ParamArray dXY() As Double)
        ' N is the last index, so eight numbers give four corners and N = 3.
        Dim N As Integer = dXY.Length \ 2 - 1
        Hairetsu.stChckLine.X1 = New Double(N) {}
        Hairetsu.stChckLine.Y1 = New Double(N) {}
        Hairetsu.stChckLine.X2 = New Double(N) {}
        Hairetsu.stChckLine.Y2 = New Double(N) {}
        For i = 0 To N
            Hairetsu.stChckLine.X1(i) = dXY(2 * i)
            Hairetsu.stChckLine.Y1(i) = dXY(2 * i + 1)
            ' For the last corner the Mod wraps to the first point, which closes the outline.
            Hairetsu.stChckLine.X2(i) = dXY((2 * i + 2) Mod dXY.Length)
            Hairetsu.stChckLine.Y2(i) = dXY((2 * i + 3) Mod dXY.Length)
        Next
    End Sub

    ' 線を端と端でつないで閉じた点列に：向きと順序は問わず、重なる線は一つに、閉じなければ0
    <Fact>
    Public Sub MakeRngChainsLinesIntoAClosedRing()
        Dim Lw As New LineWork
        Dim iFnsh As Integer
        ' The lines run in either direction and in no set order, and the last line repeats the
        ' fourth one backwards.
        Dim stSen() As Line = {Sen(100, 200, 100, 100), Sen(100, 100, 400, 100), Sen(400, 300, 100, 200), Sen(400, 100, 400, 300), Sen(400, 300, 400, 100)}
        Dim pt() As POINT = Lw.MakeRng(stSen(1), stSen, iFnsh)
        ' Starting from the bottom edge, the ring visits (100,100), (400,100), (400,300) and
        ' (100,200) and returns to (100,100), so iFnsh is 4, the last index.
        Assert.Equal(4, iFnsh)
        Assert.Equal({100.0, 400, 400, 100, 100}, pt.Select(Function(p) p.ptX))
        Assert.Equal({100.0, 100, 300, 200, 100}, pt.Select(Function(p) p.ptY))
        ' Without the right-hand edge the chain cannot close, so iFnsh is -1 and every point is
        ' left at (0,0).
        pt = Lw.MakeRng(stSen(1), stSen.Take(3).ToArray, iFnsh)
        Assert.Equal(-1, iFnsh)
        Assert.All(pt, Sub(p) Assert.True(p.ptX = 0 And p.ptY = 0))
    End Sub

    ' 最初の辺と平行で、壁厚の範囲の距離にあり、中点の正射影が乗る辺があれば壁
    <Fact>
    Public Sub WlineCHKFindsAWallStrip()
        Dim Lw As New LineWork With {.MinWallWdth = 50, .MaxClmnWdth = 3000}
        ReDim Hairetsu.stPolylineRng(2, 5)
        ' Row 0 is a 3000 × 150 strip; row 1 is a 5000 square whose opposite side is too far away;
        ' row 2 has its top edge 150 away, but that edge starts at x = 11000, beyond the bottom
        ' edge's midpoint at 10500.
        Dim dRng(,) As Double = {{10000, 10000, 13000, 10000, 13000, 10150, 10000, 10150},
                                 {10000, 10000, 15000, 10000, 15000, 15000, 10000, 15000},
                                 {10000, 10000, 11000, 10000, 11000, 10150, 20000, 10150}}
        For i = 0 To 2
            For j = 0 To 3
                Hairetsu.stPolylineRng(i, j).ptX = dRng(i, 2 * j)
                Hairetsu.stPolylineRng(i, j).ptY = dRng(i, 2 * j + 1)
            Next
        Next
        Assert.True(Lw.WlineCHK(0, 3))
        ' 向かいの辺が遠すぎる、向かいの辺が中点の向かいに無い
        Assert.False(Lw.WlineCHK(1, 3))
        Assert.False(Lw.WlineCHK(2, 3))
    End Sub

    ' 右へ100移すと内側に入る（y上向きで時計回り）時だけTrue。細長い形、最後の辺が短い形も
    <Fact>
    Public Sub ModelWorkChckLineIsTrueForClockwiseOutlines()
        ' Corners listed up the left side first run clockwise with y up, while the same rectangle
        ' listed along the bottom first does not.
        ChckLineSet(10000, 10000, 10000, 12000, 13000, 12000, 13000, 10000)
        Assert.True(ModelWork.ChckLine)
        ChckLineSet(10000, 10000, 13000, 10000, 13000, 12000, 10000, 12000)
        Assert.False(ModelWork.ChckLine)
        ChckLineSet(10000, 10000, 10000, 10300, 10500, 10300, 10500, 10000)
        Assert.True(ModelWork.ChckLine)
        ' Here the left side is split at y = 10500, so the outline runs counter-clockwise and ends
        ' with an edge only 500 long.
        ChckLineSet(10000, 10000, 13000, 10000, 13000, 13000, 10000, 13000, 10000, 10500)
        Assert.False(ModelWork.ChckLine)
    End Sub

    ' 面積：AreaCalは向きによらず、AreaCal2とAreaCalCは反時計回りで正
    <Fact>
    Public Sub AreasOfOutlines()
        Dim pt(3) As POINT
        Dim dXY() As Double = {10, 10, 40, 10, 40, 30, 10, 30}
        For i = 0 To 3
            pt(i).ptX = dXY(2 * i)
            pt(i).ptY = dXY(2 * i + 1)
        Next
        Assert.Equal(600.0, ModelWork.AreaCal(pt))
        ' AreaCal gives 30 × 20 = 600 whichever way the corners run.
        Assert.Equal(600.0, ModelWork.AreaCal(pt.Reverse.ToArray))
        Dim stSen() As Line = Enumerable.Range(0, 4).Select(Function(i) Sen(pt(i).ptX, pt(i).ptY, pt((i + 1) Mod 4).ptX, pt((i + 1) Mod 4).ptY)).ToArray
        Assert.Equal(600.0, ModelWork.AreaCal2(stSen))
        ' Each line keeps its own direction after Reverse; only the array order changes, and that
        ' alone flips the sign, so AreaCal2 follows the order of the lines.
        Assert.Equal(-600.0, ModelWork.AreaCal2(stSen.Reverse.ToArray))
        Assert.Equal(0.0, ModelWork.AreaCal2(stSen.Take(2).ToArray))
        ChckLineSet(dXY)
        ' The second argument is the last edge index: 3 covers all four edges and gives 600, while
        ' 0 gives 0.
        Assert.Equal(600.0, ModelWork.AreaCalC(Hairetsu.stChckLine, 3))
        Assert.Equal(0.0, ModelWork.AreaCalC(Hairetsu.stChckLine, 0))
    End Sub

    ' 同じ直線上か：離れていてもよい。Lは0.1までずれてよい
    <Fact>
    Public Sub JdgLineHolizonTellsTheSameLine()
        ' Both segments lie on y = x / 2, and raising the second one by 1 takes it off that line.
        Assert.True(Hairetsu.JdgLineHolizon(0, 0, 2, 1, 4, 2, 6, 3))
        Assert.False(Hairetsu.JdgLineHolizon(0, 0, 2, 1, 4, 3, 6, 4))
        Assert.True(Hairetsu.JdgLineHolizon(5, 0, 5, 10, 5, 20, 5, 30))
        Assert.True(Hairetsu.JdgLineHolizon(0, 5, 10, 5, 30, 5, 20, 5))
        ' A first segment of zero length gives False.
        Assert.False(Hairetsu.JdgLineHolizon(0, 0, 0, 0, 4, 2, 6, 3))
        ' A shift of 0.05 fails the plain check but passes the L check, which still rejects a
        ' shift of 0.5.
        Assert.False(Hairetsu.JdgLineHolizon(0, 5, 10, 5, 20, 5.05, 30, 5.05))
        Assert.True(Hairetsu.JdgLineHolizonL(0, 5, 10, 5, 20, 5.05, 30, 5.05))
        Assert.True(Hairetsu.JdgLineHolizonL(0, 0, 2, 1, 4, 2.05, 6, 3.05))
        Assert.False(Hairetsu.JdgLineHolizonL(0, 5, 10, 5, 20, 5.5, 30, 5.5))
    End Sub
End Class

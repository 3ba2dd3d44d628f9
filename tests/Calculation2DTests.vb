''' <summary>
''' 幾何計算ライブラリの、作業が頼る規則
''' </summary>
Public Class Calculation2DTests
    ''' <summary>
    ''' The edge data lives in shared members of Calculation2D, so this instance only runs the
    ''' checks, and each test that needs an outline fills it again through Shikaku.
    ''' </summary>
    Private ReadOnly Cal As New Calculation2D

    ' (1,1)-(11,11)の正方形を辺データに入れる（bRight：時計回り）
    Private Sub Shikaku(bRight As Boolean)
        ' With bRight the corners run (1,1), (1,11), (11,11), (11,1), up the left side first,
        ' which is clockwise with y pointing up; otherwise the same corners come in the opposite
        ' order.
        Dim x() As Double = If(bRight, {1.0, 1, 11, 11}, {1.0, 11, 11, 1})
        Dim y() As Double = If(bRight, {1.0, 11, 11, 1}, {1.0, 1, 11, 11})
        Calculation2D.LineBoundary(3)
        For i = 0 To 3
            Calculation2D.BoundX1(i) = x(i)
            Calculation2D.BoundY1(i) = y(i)
            ' Each edge ends where the next one begins, and Mod 4 sends the fourth edge back to
            ' the first corner so the outline closes.
            Calculation2D.BoundX2(i) = x((i + 1) Mod 4)
            Calculation2D.BoundY2(i) = y((i + 1) Mod 4)
        Next
    End Sub

    <Fact>
    Public Sub PointInsideAnOutline()
        Shikaku(False)
        Assert.True(Cal.JdgPntInPoly3(5, 5))
        Assert.False(Cal.JdgPntInPoly3(12, 5))
        Assert.False(Cal.JdgPntInPoly3(5, -3))
        ' 辺の上は内側としない
        Assert.False(Cal.JdgPntInPoly3(1, 5))
    End Sub

    <Fact>
    Public Sub OrientationAgreesWithTheRightShift()
        Shikaku(True)
        Assert.True(Cal.ChckLine)
        ' 時計回りの辺（左辺を上向き）を右へ移すと内側に入る
        Dim v() As Double = Cal.VecParaMoveRight(1, 1, 1, 11, 2)
        Assert.Equal({3.0, 1, 3, 11}, v)
        Assert.True(Cal.JdgPntInPoly3(v(0), 5))
        Shikaku(False)
        Assert.False(Cal.ChckLine)
        ' 辺データはそのまま
        Assert.Equal(11.0, Calculation2D.BoundX2(0))
    End Sub

    <Fact>
    Public Sub ProperCrossingAgainstTouching()
        ' JdgLineIntSec accepts only a proper crossing, while JdgLineIntSec2 also accepts segments
        ' that merely touch, as the pairs below show.
        Assert.True(Cal.JdgLineIntSec(0, 0, 10, 10, 0, 10, 10, 0))
        Assert.True(Cal.JdgLineIntSec2(0, 0, 10, 10, 0, 10, 10, 0))
        ' T字に接する、端点で接する
        Assert.False(Cal.JdgLineIntSec(0, 0, 10, 0, 5, 0, 5, 5))
        Assert.True(Cal.JdgLineIntSec2(0, 0, 10, 0, 5, 0, 5, 5))
        Assert.False(Cal.JdgLineIntSec(0, 0, 10, 0, 10, 0, 10, 5))
        Assert.True(Cal.JdgLineIntSec2(0, 0, 10, 0, 10, 0, 10, 5))
        ' 離れている
        Assert.False(Cal.JdgLineIntSec2(0, 0, 10, 0, 5, 1, 5, 5))
    End Sub

    <Fact>
    Public Sub CollinearOverlap()
        Assert.True(Cal.JdgLineIncruding(0, 0, 5, 0, 4, 0, 10, 0))
        Assert.True(Cal.JdgLineIncruding(0, 0, 5, 0, 10, 0, 5, 0))
        Assert.False(Cal.JdgLineIncruding(0, 0, 5, 0, 6, 0, 10, 0))
        Assert.False(Cal.JdgLineIncruding(0, 0, 5, 0, 4, 1, 10, 1))
        ' Overlapping on the same line does not count as a crossing for JdgLineIntSec, but
        ' JdgLineIntSec2 reports it.
        Assert.False(Cal.JdgLineIntSec(0, 0, 5, 0, 4, 0, 10, 0))
        Assert.True(Cal.JdgLineIntSec2(0, 0, 5, 0, 4, 0, 10, 0))
        ' 平行は向きと直線間の距離を問わない
        Assert.True(Cal.JdgParallelL(0, 0, 10, 0, 20, 150, 5, 150))
        Assert.False(Cal.JdgParallelL(0, 0, 10, 0, 0, 150, 10, 151))
    End Sub

    <Fact>
    Public Sub LineIntersectionsAndFeet()
        ' The segments stop at x = 1, yet both functions return (5,5), where the lines through
        ' them meet.
        Assert.Equal({5.0, 5}, Cal.LineIntSec(0, 0, 1, 1, 0, 10, 1, 9))
        Assert.Equal({5.0, 5}, Cal.LineIntSecL(0, 0, 1, 1, 0, 10, 1, 9))
        ' 延長して届くか
        Assert.True(Cal.JdgLineExtendEnd(0, 0, 10, 0, 5, 5, 5, 2))
        Assert.False(Cal.JdgLineExtendEnd(0, 0, 10, 0, 5, 2, 5, 5))
        Assert.False(Cal.JdgLineExtendEnd(0, 0, 10, 0, 15, 5, 15, 2))
        ' 垂線の足は線分の外でも、距離は直線まで
        Dim p = Cal.NormalPntToSegLineC(20, 5, 0, 0, 10, 0)
        Assert.Equal(20.0, p.ptX)
        Assert.Equal(0.0, p.ptY)
        ' The distance to the segment itself would be the square root of 125, about 11.2, so the 5
        ' here is the distance to the line.
        Assert.Equal(5.0, Cal.LineSegDst(20, 5, 0, 0, 10, 0))
        Assert.False(Cal.JdgLineSegPoint(20, 0, 0, 0, 10, 0))
        ' The L variant accepts a point 0.05 past the end of the segment.
        Assert.True(Cal.JdgLineSegPointL(10.05, 0, 0, 0, 10, 0))
    End Sub

    <Fact>
    Public Sub DirectedAngleIsClockwise()
        ' Turning from +x to −y gives π/2 and turning to +y gives 3π/2, so the angle is measured
        ' clockwise with y up; parallel segments give 0 wherever they lie.
        Assert.Equal(Math.PI / 2, Cal.SegAngle(0, 0, 1, 0, 0, 0, 0, -1), 9)
        Assert.Equal(3 * Math.PI / 2, Cal.SegAngle(0, 0, 1, 0, 0, 0, 0, 1), 9)
        Assert.Equal(0.0, Cal.SegAngle(0, 0, 1, 0, 5, 5, 9, 5), 9)
        Assert.Equal(45.0, Cal.RadToDeg(Cal.DegToRad(45)), 9)
    End Sub
End Class

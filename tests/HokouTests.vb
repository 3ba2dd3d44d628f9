Imports System.IO

''' <summary>
''' 歩行経路（HOKOU）：居室の出入口ごとに、室内から出入口を通り、廊下を短い方へ回って階段の出入口まで
''' </summary>
Public Class HokouTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so the example plan is read afresh every time.
    ''' </summary>
    Private ReadOnly sHokou As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "examples", "hokou.txt"))

    ' stHokouの各行の点列（(0,0)まで）
    Private Function Keiro() As List(Of POINT())
        Dim stKeiro As New List(Of POINT())
        For i = 0 To Hairetsu.stHokou.GetLength(0) - 1
            Dim pt As New List(Of POINT)
            For j = 0 To Hairetsu.stHokou.GetLength(1) - 1
                ' A point at (0,0) ends a row, so a route through the origin would be cut short
                ' there; rows with no points are skipped.
                If Hairetsu.stHokou(i, j).ptX = 0 And Hairetsu.stHokou(i, j).ptY = 0 Then Exit For
                pt.Add(Hairetsu.stHokou(i, j))
            Next
            If pt.Count > 0 Then stKeiro.Add(pt.ToArray)
        Next
        Return stKeiro
    End Function

    ' 図面の線と文字のx座標をfXで移した図面
    Private Function Idou(fX As Func(Of Double, Double)) As String
        Dim sGyou As New List(Of String)
        For Each s As String In sHokou.Split(CChar(vbLf))
            Dim v() As String = s.Trim.Split(" "c)
            ' A line of four numbers is a segment x1 y1 x2 y2, whose first and third fields are x;
            ' a text line starts with ch and has its x next; every other line passes through
            ' unchanged.
            If v.Length = 4 AndAlso IsNumeric(v(0)) Then
                s = String.Format("{0} {1} {2} {3}", fX(Val(v(0))), v(1), fX(Val(v(2))), v(3))
            ElseIf v(0) = "ch" Then
                v(1) = fX(Val(v(1)))
                s = String.Join(" ", v)
            End If
            sGyou.Add(s)
        Next
        Return String.Join(vbLf, sGyou)
    End Function

    ''' <summary>
    ''' 経路が室内（x：X1～X2、y：Y1～Y2）から始まり、出入口（x：DX1～DX2、y：DY）を横切り、階段の出入口（EX、EY）で終わり、長さがLngか
    ''' </summary>
    Private Sub KeiroCheck(pt() As POINT, X1 As Double, X2 As Double, Y1 As Double, Y2 As Double, DX1 As Double, DX2 As Double, DY As Double, EX As Double, EY As Double, Lng As Double)
        Assert.InRange(pt(0).ptX, X1, X2)
        Assert.InRange(pt(0).ptY, Y1, Y2)
        ' A segment crosses the door when its ends lie on opposite sides of y = DY, which gives a
        ' negative product, and it ends between DX1 and DX2; an end lying exactly on DY does not
        ' count.
        Assert.Contains(Enumerable.Range(1, pt.Length - 1), Function(i) (pt(i - 1).ptY - DY) * (pt(i).ptY - DY) < 0 AndAlso pt(i).ptX > DX1 AndAlso pt(i).ptX < DX2)
        Assert.Equal(EX, pt.Last.ptX, 1)
        Assert.Equal(EY, pt.Last.ptY, 1)
        ' The route length is the sum of its segment lengths, compared to one decimal place.
        Assert.Equal(Lng, Enumerable.Range(1, pt.Length - 1).Sum(Function(i) Math.Sqrt((pt(i).ptX - pt(i - 1).ptX) ^ 2 + (pt(i).ptY - pt(i - 1).ptY) ^ 2)), 1)
    End Sub

    <Fact>
    Public Sub EveryRoomDoorGetsARouteToTheStairDoor()
        Zumen("examples/hokou.txt")
        Dim stSl = Sagyou("HOKOU", 300)
        Dim stKeiro = Keiro()
        Assert.Equal(2, stKeiro.Count)
        ' Each route is written as one sl line per segment, so the line count equals the number of
        ' points minus one, summed over the routes.
        Assert.Equal(stKeiro.Sum(Function(k) k.Length - 1), stSl.Count)
        Assert.All(stSl, Sub(v) Assert.Equal(4, v.Length))
        ' The two doors are 4000 apart along the corridor, and the first route is exactly 4000
        ' longer: 11885.6 against 7885.6.
        KeiroCheck(stKeiro(0), 10150, 13925, 12000, 15850, 11000, 11900, 11925, 18075, 10950, 11885.6)
        KeiroCheck(stKeiro(1), 14075, 17925, 12000, 15850, 15000, 15900, 11925, 18075, 10950, 7885.6)
        Assert.Empty(Messages)
    End Sub

    ' 壁から700：居室の出入口からの正射影は、廊下の歩行線のうち出入口に向いた線の上に取る
    <Fact>
    Public Sub TheDoorFootLiesOnTheWalkingLineItFaces()
        Zumen("examples/hokou.txt")
        Sagyou("HOKOU", 700)
        Dim stKeiro = Keiro()
        ' Moving the walking line from 300 to 700 shortens each route by the same 485.2.
        KeiroCheck(stKeiro(0), 10150, 13925, 12000, 15850, 11000, 11900, 11925, 18075, 10950, 11400.4)
        KeiroCheck(stKeiro(1), 14075, 17925, 12000, 15850, 15000, 15900, 11925, 18075, 10950, 7400.4)
        ' 壁から800：廊下を両方向に歩いても、歩いた線は経路の配列（Ts * 2 + 2本）の中に収まる
        Zumen("examples/hokou.txt")
        ' No assertion follows, so this run passes as long as it ends without an exception.
        Sagyou("HOKOU", 800)
    End Sub

    ' 左右反転した平面でも廊下を短い方へ回る
    <Fact>
    Public Sub TheCorridorIsWalkedTheShorterWay()
        ' Mirroring about x = 15000 moves the stair to the left, yet both routes keep their
        ' lengths, so the shorter way is found on either side.
        Zumen(Idou(Function(x) 30000 - x))
        Sagyou("HOKOU", 300)
        Dim stKeiro = Keiro()
        KeiroCheck(stKeiro(0), 16075, 19850, 12000, 15850, 18100, 19000, 11925, 11925, 10950, 11885.6)
        KeiroCheck(stKeiro(1), 12075, 15925, 12000, 15850, 14100, 15000, 11925, 11925, 10950, 7885.6)
    End Sub

    ' 出入口が2カ所の居室は2本の経路
    <Fact>
    Public Sub ARoomWithTwoDoorsGetsTwoRoutes()
        ' The wall lines of the first room are cut into three with gaps at 10500–11300 and
        ' 12800–13600, and removing the second room's text leaves only the first room, so both
        ' routes start there.
        Zumen(sHokou.Replace(" 10150 11850 11000 11850" & vbLf & " 11900 11850 15000 11850", " 10150 11850 10500 11850" & vbLf & " 11300 11850 12800 11850" & vbLf & " 13600 11850 15000 11850").
                     Replace(" 10150 12000 11000 12000" & vbLf & " 11900 12000 13925 12000", " 10150 12000 10500 12000" & vbLf & " 11300 12000 12800 12000" & vbLf & " 13600 12000 13925 12000").
                     Replace("ch 16000 14000 1 0 居室2", ""))
        Sagyou("HOKOU", 300)
        Dim stKeiro = Keiro()
        Assert.Equal(2, stKeiro.Count)
        KeiroCheck(stKeiro(0), 10150, 13925, 12000, 15850, 10500, 11300, 11925, 18075, 10950, 12766.2)
        KeiroCheck(stKeiro(1), 10150, 13925, 12000, 15850, 12800, 13600, 11925, 18075, 10950, 10482.3)
    End Sub

    ' 階段の出入口は廊下に向いた開口：居室に向いた開口は、同じ壁の線上にあっても廊下の出入口としない
    <Fact>
    Public Sub TheStairDoorIsTheOpeningOntoTheCorridor()
        ' The stair's side walls at x = 17925 and 18075 get a gap from 14000 to 14900, and the
        ' routes still end at the corridor door.
        Zumen(sHokou.Replace(" 17925 12000 17925 15850", " 17925 12000 17925 14000" & vbLf & " 17925 14900 17925 15850").
                     Replace(" 18075 11400 18075 15850", " 18075 11400 18075 14000" & vbLf & " 18075 14900 18075 15850"))
        Sagyou("HOKOU", 300)
        Assert.Empty(Messages)
        Assert.Equal(2, Keiro.Count)
        KeiroCheck(Keiro()(1), 14075, 17925, 12000, 15850, 15000, 15900, 11925, 18075, 10950, 7885.6)
        ' 階段が廊下と下の居室の両方に開く：経路は廊下側の出入口の中点で終わる
        Zumen("data/hokou_5.txt")
        Sagyou("HOKOU", 300)
        Dim stKeiro = Keiro()
        ' The route lengths are rounded to one decimal place before they are compared.
        Assert.Equal({11961.2, 7961.2, 12215.6}, stKeiro.Select(Function(k) Math.Round(Enumerable.Range(1, k.Length - 1).Sum(Function(i) Math.Sqrt((k(i).ptX - k(i - 1).ptX) ^ 2 + (k(i).ptY - k(i - 1).ptY) ^ 2)), 1)))
        Assert.All(stKeiro, Sub(k) Assert.Equal(12850.0, k.Last.ptY, 1))
    End Sub

    ' 2つ目の廊下（通路）にだけ接する居室も、その廊下に沿ってそこの階段の出入口まで
    <Fact>
    Public Sub ARoomOnTheSecondCorridorGetsARouteAlongIt()
        ' The appended copy is shifted 12000 to the right with its corridor named 通路, which gives
        ' four routes whose lengths match the first two.
        Zumen(sHokou & vbLf & Idou(Function(x) x + 12000).Replace("廊下", "通路"))
        Sagyou("HOKOU", 300)
        Dim stKeiro = Keiro()
        Assert.Equal(4, stKeiro.Count)
        KeiroCheck(stKeiro(2), 22150, 25925, 12000, 15850, 23000, 23900, 11925, 30075, 10950, 11885.6)
        KeiroCheck(stKeiro(3), 26075, 29925, 12000, 15850, 27000, 27900, 11925, 30075, 10950, 7885.6)
    End Sub

    ' 歩行線の後退（OffsetMake）：細い所で2つに分かれた輪は、同じ輪を飛ばしても両方の面積を残す
    <Fact>
    Public Sub OffsetMakeKeepsTheAreaOfEachLoop()
        ' A 3000 × 3000 square and a 4000 × 3000 rectangle are joined by a neck 400 high, and
        ' moving in by 300 from both sides closes the neck.
        Dim dXY() As Double = {10000, 10000, 10000, 13000, 13000, 13000, 13000, 11700, 14000, 11700, 14000, 13000, 18000, 13000, 18000, 10000, 14000, 10000, 14000, 11300, 13000, 11300, 13000, 10000}
        Dim N As Integer = dXY.Length \ 2
        Dim stSen(N - 1) As Line
        For i = 0 To N - 1
            stSen(i).StPoint.ptX = dXY(2 * i)
            stSen(i).StPoint.ptY = dXY(2 * i + 1)
            stSen(i).EnPoint.ptX = dXY((2 * i + 2) Mod dXY.Length)
            stSen(i).EnPoint.ptY = dXY((2 * i + 3) Mod dXY.Length)
        Next
        Dim dMen As Double
        ModelWork.OffsetMake(stSen, 300, dMen)
        ' The loops left are (3000 − 600)² = 5,760,000 and 3400 × 2400 = 8,160,000, stored divided
        ' by a million, and dMen gets the larger one here.
        Assert.Equal({5.76, 8.16}, Hairetsu.SqareSum.Select(Function(d) Math.Round(d, 6)))
        Assert.Equal(8.16, dMen, 6)
    End Sub

    ' 階段の名前が4つ：メッセージを出して3つまで登録し、経路は変わらない
    <Fact>
    Public Sub AFourthStairIsNotRegistered()
        ' Together with the stair text already in the plan, this makes four.
        Zumen(sHokou & vbLf & "ch 19000 14000 1 0 階段" & vbLf & "ch 19000 15000 1 0 階段" & vbLf & "ch 19000 12000 1 0 階段")
        Sagyou("HOKOU", 300)
        Assert.Equal({"注意：階段は３カ所まで登録できます。"}, Messages)
        Assert.Equal(2, Keiro.Count)
    End Sub

    ' 階段の無い平面：RoomMakeのメッセージだけで経路は無い
    <Fact>
    Public Sub APlanWithoutAStairGivesNoRoute()
        Zumen(sHokou.Replace("ch 19000 13000 1 0 階段", ""))
        Assert.Empty(Sagyou("HOKOU", 300))
        Assert.Equal({"エラー：階段がありません。"}, Messages)
    End Sub

    ' 図面に無い線色を指定：例外を出さず、経路は無い
    <Fact>
    Public Sub AColourNotInThePlanGivesNoRoute()
        Zumen("examples/hokou.txt")
        ' This is set after Zumen, because Zumen copies the plan's colour into iCngLnClr.
        Hairetsu.iCngLnClr = 5
        Assert.Empty(Sagyou("HOKOU", 300))
        Assert.Empty(Messages)
    End Sub
End Class

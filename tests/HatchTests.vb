''' <summary>
''' ハッチング（HATCH）：閉じた領域の内側だけに、穴を空けて、角度と間隔どおりの線
''' </summary>
Public Class HatchTests

    ' examples/yuka.txtの領域の内側（外形3000x2000から穴1000x1000を除き、別の2000x1000を足す）
    Private Function Naibu(X As Double, Y As Double) As Boolean
        Dim bSoto As Boolean = X > 10000 And X < 13000 And Y > 10000 And Y < 12000
        Dim bAna As Boolean = X > 11000 And X < 12000 And Y > 10500 And Y < 11500
        ' And binds tighter than Or, so a point is inside the outline and not in the hole, or
        ' inside the second rectangle; the area is 6,000,000 − 1,000,000 + 2,000,000 = 7,000,000.
        Return bSoto And Not bAna Or X > 15000 And X < 17000 And Y > 10000 And Y < 11000
    End Function

    Private Function Nagasa(v() As Double) As Double
        Return Math.Sqrt((v(2) - v(0)) ^ 2 + (v(3) - v(1)) ^ 2)
    End Function

    <Fact>
    Public Sub SingleHatchAt45StaysInsideTheOutlines()
        Zumen("examples/yuka.txt")
        Dim stSl = Sagyou("HATCH", 1, 0, 100, 45)
        Assert.All(stSl, Sub(v) Assert.True(Naibu((v(0) + v(2)) / 2, (v(1) + v(3)) / 2)))
        ' At 45° each line rises as much as it runs, to three decimal places.
        Assert.All(stSl, Sub(v) Assert.Equal(v(2) - v(0), v(3) - v(1), 3))
        ' 長さの合計は面積÷間隔
        Assert.InRange(stSl.Sum(Function(v) Nagasa(v)), 7000000 / 100 * 0.97, 7000000 / 100 * 1.03)
    End Sub

    ' 二重線：組の間隔100の中に、線間隔20の2本目
    <Fact>
    Public Sub DoubleHatchAddsASecondFamilyAtTheLinePitch()
        Zumen("examples/yuka.txt")
        Dim stSl = Sagyou("HATCH", 2, 20, 100, 0)
        Assert.All(stSl, Sub(v) Assert.True(Naibu((v(0) + v(2)) / 2, v(1)) And v(1) = v(3)))
        ' Two lines for each group of 100 give exactly twice 7,000,000 / 100, which is 140,000.
        Assert.Equal(2 * 7000000 / 100, stSl.Sum(Function(v) Nagasa(v)), 0)
        Dim dY() As Double = stSl.Select(Function(v) v(1)).Distinct.OrderBy(Function(y) y).ToArray
        ' The region is 2000 high, so 20 groups of two lines give 40 distinct heights.
        Assert.Equal(40, dY.Length)
        ' 隣り合う線の間隔は20と80の交互
        Assert.All(Enumerable.Range(2, dY.Length - 2), Sub(i) Assert.Equal(100, dY(i) - dY(i - 2), 3))
        Assert.Contains(Math.Round(dY(1) - dY(0), 3), {20.0, 80.0})
    End Sub
End Class

Imports System.IO

''' <summary>
''' 起動の読込、作業、書込（ダイアログ抜き）：KABE、YUKAと、それが頼る入れ子、三角形分割、線色の規則
''' </summary>
Public Class StartWorkTests

    <Fact>
    Public Sub KabeFillsTheWallArea()
        Zumen("examples/kabe.txt")
        Dim stSl = Sagyou("KABE")
        ' 外形5000x4000、壁厚150
        Assert.Equal(5000.0 * 4000 - 4700.0 * 3700, Menseki(stSl), 1)
        ' The written file must begin with the layer and line colour header lines, in this order,
        ' before any shape data.
        Assert.Equal({"lg1", "ly2", "lc2"}, File.ReadAllLines(Hairetsu.sFilePathJ).Take(3))
        ' Each filled piece holds six numbers. With a chosen RGB colour, the YUKA test below reads
        ' a seventh value at index 6.
        Assert.All(stSl, Sub(v) Assert.Equal(6, v.Length))
    End Sub

    <Fact>
    Public Sub YukaFillsTheOutlinesLessTheirHoles()
        Zumen("examples/yuka.txt")
        ' 色を取得で選んだRGBの時はlc10で、各行の後にRGB値
        Hairetsu.LineClrFlg = False
        Hairetsu.ClrStr = "255"
        Dim stSl = Sagyou("YUKA")
        ' The outline's 6,000,000 minus the 1,000,000 hole, plus a second 2,000,000 outline, gives
        ' 7,000,000.
        Assert.Equal(3000.0 * 2000 - 1000 * 1000 + 2000 * 1000, Menseki(stSl), 1)
        Assert.Equal("lc10", File.ReadAllLines(Hairetsu.sFilePathJ)(2))
        Assert.All(stSl, Sub(v) Assert.Equal(255.0, v(6)))
    End Sub

    <Fact>
    Public Sub JwcReadTakesTheCurrentSettingsScalesAndTexts()
        Zumen("examples/hokou.txt")
        Assert.Equal("0", Hairetsu.sLayerG)
        Assert.Equal("0", Hairetsu.sLayerY)
        ' The current line colour 2 is taken as both the active colour and the only entry in the
        ' colour list.
        Assert.Equal(2, Hairetsu.iLnClr)
        Assert.Equal({2}, Hairetsu.LcLst)
        ' All 26 lines of the drawing are read in, and each carries the scale 0.01 from the
        ' current settings.
        Assert.Equal(26, Hairetsu.stEnterLine.Length)
        Assert.Equal(0.01, Hairetsu.stEnterLine(0).Scale, 9)
        Assert.Equal({"居室1", "居室2", "廊下", "階段"}, Hairetsu.stEnterMojiH.Select(Function(m) m.Moji.EchMoji))
        ' Text positions are kept in drawing units, so the second room name sits at X = 16000.
        Assert.Equal(16000.0, Hairetsu.stEnterMojiH(1).Moji.ptX)
        Assert.Empty(Hairetsu.stEnterMojiV)
    End Sub

    ' 長方形の4本の線
    Private Function Shikaku(X As Double, Y As Double, W As Double, H As Double) As String
        ' Placeholders 0 to 3 are X, Y, X+W and Y+H, so each line starts where the last one ended
        ' and the loop closes. For example, Shikaku(0, 0, 2, 1) gives "0 0 2 0", "2 0 2 1", "2 1 0
        ' 1" and "0 1 0 0".
        Return String.Format("{0} {1} {2} {1}" & vbLf & "{2} {1} {2} {3}" & vbLf & "{2} {3} {0} {3}" & vbLf & "{0} {3} {0} {1}" & vbLf, X, Y, X + W, Y + H)
    End Function

    ' 穴の中の島は塗る：外形4000x3000、穴2000x2000、島1000x1000
    <Fact>
    Public Sub AnIslandInAHoleIsFilled()
        Zumen("lc2" & vbLf & Shikaku(10000, 10000, 4000, 3000) & Shikaku(11000, 10500, 2000, 2000) & Shikaku(11500, 11000, 1000, 1000))
        ' The three nesting levels alternate between filled and empty: 12,000,000 − 4,000,000 +
        ' 1,000,000 = 9,000,000.
        Assert.Equal(12000000.0 - 4000000 + 1000000, Menseki(Sagyou("YUKA")), 1)
    End Sub

    ' 軸に平行なL字：重心から頂点への線が三角形の角を通っても耳を切れる
    <Fact>
    Public Sub AnLShapeIsSplitIntoTriangles()
        Zumen("lc2" & vbLf &
              "10000 10000 13000 10000" & vbLf & "13000 10000 13000 11000" & vbLf & "13000 11000 11000 11000" & vbLf &
              "11000 11000 11000 13000" & vbLf & "11000 13000 10000 13000" & vbLf & "10000 13000 10000 10000")
        Dim stSl = Sagyou("YUKA")
        ' Six corners give 6 − 2 = 4 triangles, covering the 3000x1000 foot plus the 1000x2000
        ' upright.
        Assert.Equal(4, stSl.Count)
        Assert.Equal(5000000.0, Menseki(stSl), 1)
    End Sub

    ' 等間隔の平行線3本：真ん中の線は両側の線の相手になり、壁が2つ（両側と端の線で8本の線）
    <Fact>
    Public Sub AMiddleLineIsThePartnerOfBothOuterLines()
        Zumen("lc2" & vbLf & "10000 10000 12000 10000" & vbLf & "10000 10100 12000 10100" & vbLf & "10000 10200 12000 10200")
        Dim iRgnNum As Integer
        Dim Lw As New LineWork With {.MaxWallWdth = 300, .MaxClmnWdth = 3000, .MinWallWdth = 50, .KabeYuka = True, .Ireko = True}
        Lw.ParaLineMake(0, True, 0, 1, iRgnNum)
        ' Both gaps between neighbouring lines are 100, inside the 50 to 300 wall range, so each
        ' pair forms a wall of width 100.
        Assert.Equal({100.0, 100.0}, Hairetsu.stWall.Select(Function(w) w.Width))
        Assert.Equal(8, Hairetsu.stPreLine.Length)
    End Sub

    ' 壁の無い図面のKABE：前の作業の領域と入れ子の結果を残さない
    <Fact>
    Public Sub AKabeWithoutWallsKeepsNoOutlinesOfTheJobBefore()
        Zumen("examples/kabe.txt")
        Sagyou("KABE")
        Zumen("lc2" & vbLf & Shikaku(10000, 10000, 5000, 5000))
        Assert.Empty(Sagyou("KABE"))
        Assert.Empty(Hairetsu.stIrekoRange)
        ' Every range point is back at the origin, so nothing of the first job remains.
        Assert.All(Hairetsu.stPolylineRngLft.Cast(Of POINT), Sub(p) Assert.True(p.ptX = 0 And p.ptY = 0))
    End Sub

    ' 角を順に切って行き詰まる領域：ランダム解析は元の領域から、回ごとに別の選び方で分け直す。
    ' 自己交差する領域は分けられず、続けるかを聞いて何も描かない
    <Fact>
    Public Sub TheRandomPhaseSplitsTheWholeOutlineOrAsks()
        Zumen("lc2" & vbLf & "10000 10000 14000 10000" & vbLf & "14000 10000 14000 14000" & vbLf & "14000 14000 10000 14000" & vbLf &
              "10000 14000 10000 13000" & vbLf & "10000 13000 12000 12000" & vbLf & "12000 12000 10000 11000" & vbLf & "10000 11000 10000 10000")
        ' The notch from (10000,13000) through (12000,12000) to (10000,11000) has a base of 2000
        ' and a depth of 2000. That cuts 2,000,000 from the 16,000,000 square.
        Assert.Equal(16000000.0 - 2000000, Menseki(Sagyou("YUKA")), 1)
        ' Only the notice comes up here. The question about continuing is not asked, because the
        ' split succeeds.
        Assert.Equal({"通知：ランダム解析を行います。" & vbNewLine & "時間がかかる場合があります。"}, Messages)
        ' The first and third edges cross at about (12667,11333), making a bow tie.
        Zumen("lc2" & vbLf & "10000 10000 14000 12000" & vbLf & "14000 12000 14000 10000" & vbLf & "14000 10000 10000 14000" & vbLf & "10000 14000 10000 10000")
        Assert.Empty(Sagyou("YUKA"))
        Assert.Equal("通知：領域を三角形に分割できませんでした。処理を続けますか？", Messages.Last)
    End Sub

    ' KABEで線色指定する：選んだ色の壁だけを塗る。図面に無い色なら何も描かない。
    ' 範囲外の線番号（範囲設定は0とする）なら現在の線色（lc2）の壁だけ
    <Fact>
    Public Sub OnlyTheChosenColourCountsInKabe()
        Zumen("lc2" & vbLf & Shikaku(10000, 10000, 1000, 1000) & Shikaku(10100, 10100, 800, 800) &
              "lc3" & vbLf & Shikaku(20000, 10000, 2000, 2000) & Shikaku(20100, 10100, 1800, 1800))
        Hairetsu.iCngLnClr = 3
        ' Only the lc3 frame counts: 4,000,000 − 1800 × 1800 = 760,000.
        Assert.Equal(4000000.0 - 1800 * 1800, Menseki(Sagyou("KABE")), 1)
        Hairetsu.iCngLnClr = 5
        Assert.Empty(Sagyou("KABE"))
        Hairetsu.iCngLnClr = 0
        ' With the current colour lc2, the result is 1,000,000 − 640,000 = 360,000.
        Assert.Equal(1000000.0 - 800 * 800, Menseki(Sagyou("KABE")), 1)
    End Sub
End Class

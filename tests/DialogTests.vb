Imports System.IO
Imports System.Globalization
Imports System.Threading

''' <summary>
''' 3つのダイアログ（ボタンを押して）と、試用期限のキーファイル
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Searches nested controls by name and casts the first match; a name that is not found fails
    ''' with an index error on the empty result.
    ''' </summary>
    Private Function Ctl(Of T As Control)(f As Form, sName As String) As T
        Return CType(f.Controls.Find(sName, True)(0), T)
    End Function

    ' 読込条件：空のファイルで既定値、範囲外と壁厚の大小は保存しない、OKで4つを保存して値を渡す
    <Fact>
    Public Sub YomikomiJoukenChecksAndSavesDATA4()
        WorkDir()
        ' WindowsAppJwwDrawing.Hairetsu is a separate class from Hairetsu, and WorkDir points its
        ' sFilePathD at DATA4.ini in the new folder.
        Dim sPath As String = WindowsAppJwwDrawing.Hairetsu.sFilePathD
        ' An empty settings file makes the form show its defaults of 400, 3000 and 50.
        File.WriteAllText(sPath, "")
        Dim f As New WindowsAppJwwDrawing.Form3
        f.Show()
        Assert.Equal({"400", "3000", "50"}, {"TextBox1", "TextBox2", "TextBox3"}.Select(Function(s) Ctl(Of TextBox)(f, s).Text))
        Assert.True(Ctl(Of RadioButton)(f, "RadioButton2").Checked)

        Ctl(Of TextBox)(f, "TextBox1").Text = "600"
        ' Each click that fails validation shows a message box, which the watcher records and
        ' closes before PerformClick returns.
        Ctl(Of Button)(f, "Button1").PerformClick()
        Assert.Equal("入力方法：50から500までの数字を入力して下さい。", Messages(0))
        Ctl(Of TextBox)(f, "TextBox1").Text = "60"
        Ctl(Of TextBox)(f, "TextBox3").Text = "80"
        Ctl(Of Button)(f, "Button1").PerformClick()
        Assert.Equal("入力方法：最大壁厚は最小壁（柱）厚よりも大きくして下さい。", Messages.Last)
        ' Neither failed click wrote anything, so the file is still empty.
        Assert.Equal("", File.ReadAllText(sPath))

        Ctl(Of TextBox)(f, "TextBox1").Text = "250"
        Ctl(Of TextBox)(f, "TextBox2").Text = "2000"
        Ctl(Of TextBox)(f, "TextBox3").Text = "40"
        Ctl(Of RadioButton)(f, "RadioButton1").Checked = True
        Ctl(Of Button)(f, "Button1").PerformClick()
        ' The fourth saved line is 1 because RadioButton1 was chosen, and the same values are
        ' copied into the shared fields as Single.
        Assert.Equal({"250", "2000", "40", "1"}, File.ReadAllLines(sPath).Take(4))
        Assert.Equal({250.0F, 2000, 40}, {WindowsAppJwwDrawing.Hairetsu.MaxWallWdth, WindowsAppJwwDrawing.Hairetsu.MaxClmnWdth, WindowsAppJwwDrawing.Hairetsu.MinWallWdth})
        Assert.Equal(1, WindowsAppJwwDrawing.Hairetsu.AreaFlg)
        Assert.Equal(0, f.Cancelflg)
        ' OK ends the dialog and disposes it, so the next check needs a new form.
        Assert.True(f.IsDisposed)

        f = New WindowsAppJwwDrawing.Form3
        f.Show()
        ' The new form reads back the 250 saved by the first one.
        Assert.Equal("250", Ctl(Of TextBox)(f, "TextBox1").Text)
        Ctl(Of Button)(f, "Button2").PerformClick()
        Assert.Equal(1, f.Cancelflg)
    End Sub

    ' 範囲設定：指定するで線色を保存、範囲外の番号は0
    <Fact>
    Public Sub HaniSetteiSavesTheColourOfDATA()
        WorkDir()
        File.WriteAllText(Hairetsu.sFilePathD, "")
        ' With an empty DATA.ini, the text box takes the current line colour from iLnClr.
        Hairetsu.iLnClr = 3
        Dim f As New Form1
        f.Show()
        Assert.Equal("3", Ctl(Of TextBox)(f, "TextBox1").Text)
        Assert.True(Ctl(Of RadioButton)(f, "RadioButton1").Checked)
        Ctl(Of RadioButton)(f, "RadioButton2").Checked = True
        Ctl(Of TextBox)(f, "TextBox1").Text = "7"
        Ctl(Of Button)(f, "Button1").PerformClick()
        ' The second line is true with RadioButton2 chosen, while ClrFree becomes False.
        Assert.Equal({"7", "true"}, File.ReadAllLines(Hairetsu.sFilePathD))
        Assert.Equal(7, Hairetsu.iCngLnClr)
        Assert.False(Hairetsu.ClrFree)
        Assert.Empty(Messages)

        f = New Form1
        f.Show()
        Assert.True(Ctl(Of RadioButton)(f, "RadioButton2").Checked)
        ' 50 is not accepted, so a warning is shown and 0 is saved and handed on instead.
        Ctl(Of TextBox)(f, "TextBox1").Text = "50"
        Ctl(Of Button)(f, "Button1").PerformClick()
        Assert.Equal({"注意：線番号は現在の設定とします。"}, Messages)
        Assert.Equal({"0", "true"}, File.ReadAllLines(Hairetsu.sFilePathD))
        Assert.Equal(0, Hairetsu.iCngLnClr)
    End Sub

    ' 描画設定：OKで19行を保存、16進1桁でないグループ、レイヤは現在のもの、DATA3.iniのlc5は線色番号
    <Fact>
    Public Sub ByougaSetteiSavesDATA2AndReadsDATA3()
        WorkDir()
        File.WriteAllText(Hairetsu.sFilePathD2, "")
        File.WriteAllText(Hairetsu.sFilePathD3, "")
        Hairetsu.sLayerG = "4"
        Hairetsu.sLayerY = "5"
        Hairetsu.ClrStr = ""
        ' This is the unqualified Form3, not the WindowsAppJwwDrawing.Form3 used in the first
        ' test.
        Dim f As New Form3
        f.Show()
        Assert.Equal({"4", "5"}, {Ctl(Of TextBox)(f, "TextBox1").Text, Ctl(Of TextBox)(f, "TextBox2").Text})
        ' "a" is a single hex digit and is kept as the group, but "10" has two digits, so the
        ' layer falls back to the current "5".
        Ctl(Of TextBox)(f, "TextBox1").Text = "a"
        Ctl(Of TextBox)(f, "TextBox2").Text = "10"
        Ctl(Of Button)(f, "Button2").PerformClick()
        Assert.Equal({"注意：描画レイヤーは現レイヤーとします。"}, Messages)
        Dim sD2() As String = File.ReadAllLines(Hairetsu.sFilePathD2)
        Assert.Equal(19, sD2.Length)
        Assert.Equal({"a", "5", Hairetsu.ClrStr, "16711422"}, sD2.Take(4))
        Assert.Equal("a", Hairetsu.sCngLayerG)

        ' With DATA3.ini holding lc5, the form shows and stores colour 5 and sets LineClrFlg.
        File.WriteAllText(Hairetsu.sFilePathD3, "lc5")
        f = New Form3
        f.Show()
        Assert.Equal("線色番号：5", Ctl(Of Label)(f, "Label1").Text)
        Assert.True(Hairetsu.LineClrFlg)
        Assert.Equal(5, Hairetsu.iLnClr)
        ' "G" is not a hex digit, so the group reverts to the current sLayerG of "4".
        Ctl(Of TextBox)(f, "TextBox1").Text = "G"
        Ctl(Of Button)(f, "Button2").PerformClick()
        Assert.Equal("注意：描画グループは現グループとします。", Messages.Last)
        Assert.Equal("4", Hairetsu.sCngLayerG)
    End Sub

    ' 試用期限のキーファイル：書いた日付を読み戻す、初期化したファイルは空、空のキーは0
    <Fact>
    Public Sub KeyFilesGiveBackTheDateWritten()
        WorkDir()
        Dim ciMae As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' A fixed culture keeps the yyyy/MM/dd text and its / separators the same wherever the
        ' tests run, and Finally restores the thread's own culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("ja-JP")
        Try
            Dim f As New Form1
            f.OutputDate()
            ' OutputDate writes today's date, and IntputDate returns it as year, month and day
            ' strings.
            Assert.Equal(Date.Today.ToString("yyyy/MM/dd").Split("/"c), f.IntputDate())
            f.InitializeDate()
            Assert.All(f.IntputDate(), Sub(s) Assert.True(String.IsNullOrEmpty(s)))
            File.WriteAllText(Hairetsu.sFilePathL, "")
            ' An empty key file reads back as three zeros, while the cleared file gives parts that
            ' are null or empty.
            Assert.Equal({"0", "0", "0"}, f.IntputDate())
        Finally
            Thread.CurrentThread.CurrentCulture = ciMae
        End Try
    End Sub
End Class

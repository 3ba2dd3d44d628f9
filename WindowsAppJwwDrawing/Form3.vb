' Edits width settings stored one per line in the settings file. Loading fills the controls from
' the shared array and falls back to defaults on blank lines. OK range-checks each value, stores
' accepted ones in the shared variables and the array, and rewrites the file only if every check
' passes.
Imports System.IO
Imports System.Text

Public Class Form3
    ''' <summary>
    ''' Set to 1 by the close button and to 0 on each OK click.
    ''' </summary>
    Public Property Cancelflg As Integer    'キャンセルフラグ

    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'ファイル読込
        sArrayD = File.ReadAllLines(sFilePathD, Encoding.Default)
        'ファイルにより読み込んだファイル要素数を定義数に再定義
        ReDim Preserve sArrayD(7)
        '定義の初期化
        If sArrayD(0) = "" Then
            TextBox1.Text = DFLTMAXWALLWDTH
        Else
            TextBox1.Text = sArrayD(0)
        End If
        If sArrayD(1) = "" Then
            TextBox2.Text = DFLTMAXCLMNWDTH
        Else
            TextBox2.Text = sArrayD(1)
        End If
        If sArrayD(2) = "" Then
            TextBox3.Text = DFLTMINWALLWDTH
        Else
            TextBox3.Text = sArrayD(2)
        End If
        If sArrayD(3) = "" Then
            RadioButton2.Checked = True
        Else
            If sArrayD(3) = 1 Then
                RadioButton1.Checked = True
            Else
                RadioButton2.Checked = True
            End If
        End If
    End Sub
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        '閉じるボタンが選択された時、キャンセルフラグに1を
        Cancelflg = 1
        Me.Close()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim iCount As Integer       '値の正常を確認する判別処理のためのカウント変数
        iCount = 0
        Cancelflg = 0
        ' Val yields 0 for non-numeric text, so such input fails the range check; a passing value
        ' updates the shared variable at once, even if a later check fails.
        If Val(TextBox1.Text) <= 500 And Val(TextBox1.Text) >= 50 Then
            '0は範囲外です
            MaxWallWdth = Val(TextBox1.Text)
            sArrayD(0) = MaxWallWdth
            'ファイルより読み出した配列の要素を変更
            iCount = iCount + 1
        Else
            '入力方法エラー時
            MessageBox.Show("50から500までの数字を入力して下さい。", "入力方法")
            '入力方法エラー時
            Me.ActiveControl = TextBox1
        End If
        If Val(TextBox2.Text) <= 5000 And Val(TextBox2.Text) >= 100 Then
            '0は範囲外です
            MaxClmnWdth = Val(TextBox2.Text)
            sArrayD(1) = MaxClmnWdth
            'ファイルより読み出した配列の要素を変更
            iCount = iCount + 1
        Else
            '入力方法エラー時
            MessageBox.Show("100から5000までの数字を入力して下さい。", "入力方法")
            '入力方法エラー時
            Me.ActiveControl = TextBox2
        End If
        If Val(TextBox3.Text) <= 100 And Val(TextBox3.Text) >= 10 Then
            '0は範囲外です
            MinWallWdth = Val(TextBox3.Text)
            sArrayD(2) = MinWallWdth
            'ファイルより読み出した配列の要素を変更
            iCount = iCount + 1
        Else
            '入力方法エラー時
            MessageBox.Show("10から100までの数字を入力して下さい。", "入力方法")
            '入力方法エラー時
            Me.ActiveControl = TextBox3
        End If
        ' Compares the shared variables, so a rejected box leaves its earlier value in play; e.g.
        ' 60 and 80 both pass their ranges but fail here.
        If MaxWallWdth < MinWallWdth Then
            MessageBox.Show("最大壁厚は最小壁（柱）厚よりも大きくして下さい。", "入力方法")
            '入力方法エラー時
            Me.ActiveControl = TextBox1
            Me.ActiveControl = TextBox3
        Else
            iCount = iCount + 1
        End If
        If RadioButton1.Checked = True Then
            AreaFlg = 1
            'ファイルより読み出した配列の要素を変更
            sArrayD(3) = 1
        Else
            AreaFlg = 0
            'ファイルより読み出した配列の要素を変更
            sArrayD(3) = 0
        End If
        ' Reaches 4 only when all three ranges and the order check pass; otherwise the form stays
        ' open and the file is not written.
        If iCount = 4 Then
            File.WriteAllLines(sFilePathD, sArrayD, Encoding.Default)
            Me.Close()
        End If
    End Sub
    Private Sub GroupBox4_Enter(sender As Object, e As EventArgs) Handles GroupBox4.Enter

    End Sub
End Class

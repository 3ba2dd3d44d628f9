Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' テスト共通：作業フォルダ、図面の読込、ダイアログで決まる設定、書き戻したslの読込、メッセージボックスを閉じる
''' </summary>
Public Module Kyoutsuu
    ' 表示されたメッセージ（「見出し：本文」）
    Public Messages As New List(Of String)
    ''' <summary>
    ''' One background thread serves the whole run, and MsgWatch starts it only once.
    ''' </summary>
    Private Watcher As Thread

    ''' <summary>
    ''' 新しい作業フォルダを作り、設定ファイルの場所もそこにする
    ''' </summary>
    Public Function WorkDir() As String
        ' A fresh folder for each call keeps the settings and drawing files of each test apart.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "jwwtest_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sDir)
        Hairetsu.sFilePathJ = Path.Combine(sDir, "jwc_temp.txt")
        Hairetsu.sFilePathD = Path.Combine(sDir, "DATA.ini")
        Hairetsu.sFilePathD2 = Path.Combine(sDir, "DATA2.ini")
        Hairetsu.sFilePathD3 = Path.Combine(sDir, "DATA3.ini")
        WindowsAppJwwDrawing.Hairetsu.sFilePathD = Path.Combine(sDir, "DATA4.ini")
        Hairetsu.sFilePathL = Path.Combine(sDir, "LicenseKey.ini")
        Hairetsu.sFilePathF = Path.Combine(sDir, "Frequency.ini")
        Hairetsu.sFilePathI = Path.Combine(sDir, "Initialize.ini")
        ' Messages left over from an earlier test are dropped here.
        Messages.Clear()
        MsgWatch()
        Return sDir
    End Function

    ''' <summary>
    ''' 図面（examples/、data/のファイルか、図面の行そのもの）をjwc_temp.txtに置いて読み込み、
    ''' ダイアログのOKで決まる値（300/3000/50、線色指定する、描画グループ1、レイヤ2、線色番号）を入れる
    ''' </summary>
    Public Sub Zumen(sZumen As String)
        WorkDir()
        ' A name ending in .txt is copied from the test output folder; anything else is taken as
        ' drawing lines and given the hq and lt1 header first.
        If sZumen.EndsWith(".txt") Then
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sZumen), Hairetsu.sFilePathJ)
        Else
            File.WriteAllText(Hairetsu.sFilePathJ, "hq" & vbLf & "lt1" & vbLf & sZumen)
        End If
        StartWork.JwcRead()
        WindowsAppJwwDrawing.Hairetsu.MaxWallWdth = 300
        WindowsAppJwwDrawing.Hairetsu.MaxClmnWdth = 3000
        WindowsAppJwwDrawing.Hairetsu.MinWallWdth = 50
        ' This copies iLnClr as it stands after JwcRead, so the job works on that colour unless a
        ' test changes it afterwards.
        Hairetsu.iCngLnClr = Hairetsu.iLnClr
        Hairetsu.ClrFree = False
        Hairetsu.sCngLayerG = "1"
        Hairetsu.sCngLayerY = "2"
        Hairetsu.LineClrFlg = True
    End Sub

    ''' <summary>
    ''' 作業をして書き戻し、slの行の数値を返す
    ''' </summary>
    Public Function Sagyou(sJob As String, ParamArray dNum() As Double) As List(Of Double())
        Dim stSl As New List(Of Double())
        ' JobMake runs before JwcWrite, and the file is read back only after it is written; lines
        ' other than sl are ignored.
        StartWork.JobMake(sJob, dNum)
        StartWork.JwcWrite(sJob)
        For Each sGyou As String In File.ReadAllLines(Hairetsu.sFilePathJ)
            Dim sKou() As String = sGyou.Trim.Split(" "c)
            If sKou(0) = "sl" Then stSl.Add(sKou.Skip(1).Select(Function(x) Val(x)).ToArray)
        Next
        Return stSl
    End Function

    ' 三角形の面積の合計
    Public Function Menseki(stSl As List(Of Double())) As Double
        ' Takes half the absolute cross product of each triangle x1 y1 x2 y2 x3 y3, so (0,0),
        ' (2,0), (0,2) gives |2×2 − 0×0| / 2 = 2.
        Return stSl.Sum(Function(v) Math.Abs((v(2) - v(0)) * (v(5) - v(1)) - (v(4) - v(0)) * (v(3) - v(1))) / 2)
    End Function

    ''' <summary>
    ''' メッセージボックスが出たら本文を記録し、はい（無ければOK）を押す
    ''' </summary>
    Private Sub MsgWatch()
        If Watcher IsNot Nothing Then Exit Sub
        Watcher = New Thread(
            Sub()
                Do
                    Thread.Sleep(100)
                    Try
                        ' ToArray takes a snapshot of the open forms; if that set changes
                        ' meanwhile, the InvalidOperationException is swallowed and the next poll,
                        ' 100 ms later, tries again.
                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                            ' Message boxes are recognised by the type name MessageBoxForm, and
                            ' the Tag marks a box already handled so that it is recorded only
                            ' once.
                            If f.GetType.Name <> "MessageBoxForm" Or f.Tag IsNot Nothing Then Continue For
                            f.Tag = "closed"
                            Dim fld = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                            SyncLock Messages
                                Messages.Add(f.Text & "：" & CStr(fld.GetValue(f)))
                            End SyncLock
                            ' A Yes button sorts first; otherwise the first button in order is
                            ' pressed.
                            Dim btn = f.Controls.OfType(Of Button).OrderBy(Function(b) If(b.DialogResult = DialogResult.Yes, 0, 1)).First
                            ' BeginInvoke runs the click on the form's own thread, and the modal
                            ' box blocks the test's call until then, so the message is already in
                            ' Messages when that call returns.
                            f.BeginInvoke(New Action(AddressOf btn.PerformClick))
                        Next
                    Catch ex As InvalidOperationException
                    End Try
                Loop
            End Sub)
        Watcher.IsBackground = True
        Watcher.Start()
    End Sub
End Module

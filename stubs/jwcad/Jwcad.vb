' スタブ：2次元CADの外部変形の代わり。CADそのものではなく、外部変形でCADがする事だけをする
' 図面（CADが書くjwc_temp.txt）を設定ファイルと一緒に作業フォルダに置き、そこでプログラムを作業名付きで起動し、
' CADが作図する内容（書き戻されたjwc_temp.txt、まだhqで始まる時は nothing drawn）を表示する
' 使い方：mono jwcad.exe 図面.txt [KABE | YUKA | HOKOU 廊下通行位置 | HATCH 種類 線間隔 組間隔 角度]
' 作業フォルダは環境変数JWCAD_WORK（無い時はカレントフォルダのjwcad_work）。設定ファイルは無い時だけ置く
Imports System.IO

''' <summary>
''' Returns 2 when no drawing is given, otherwise the exit code of the launched program;
''' MONO_IOMAP=all lets that program's file names match without regard to case.
''' </summary>
Module Jwcad
    Function Main(ByVal sArg() As String) As Integer
        Dim sProg As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsAppJwwPlanCHK.exe")
        Dim sWork As String = Environment.GetEnvironmentVariable("JWCAD_WORK")
        If String.IsNullOrEmpty(sWork) Then sWork = Path.Combine(Directory.GetCurrentDirectory(), "jwcad_work")
        Dim sTemp As String = Path.Combine(sWork, "jwc_temp.txt")

        If sArg.Length = 0 Then
            Console.Error.WriteLine("使い方：jwcad.exe 図面.txt [作業名 数値…]")
            Return 2
        End If
        Directory.CreateDirectory(sWork)
        File.Copy(sArg(0), sTemp, True)
        For Each sIni As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "DATA*.ini")
            If File.Exists(Path.Combine(sWork, Path.GetFileName(sIni))) = False Then File.Copy(sIni, Path.Combine(sWork, Path.GetFileName(sIni)))
        Next

        '画面が無い時はXvfbの上で起動する
        Dim sProgArg As String = """" & sProg & """ " & String.Join(" ", sArg, 1, sArg.Length - 1)
        Dim psi As New ProcessStartInfo("mono", sProgArg)
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then psi = New ProcessStartInfo("xvfb-run", "-a mono " & sProgArg)
        psi.WorkingDirectory = sWork
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim prc As Process = Process.Start(psi)
        prc.WaitForExit()

        Dim sAns() As String = File.ReadAllLines(sTemp)
        If sAns.Length > 0 AndAlso sAns(0).Trim = "hq" Then
            Console.WriteLine("nothing drawn")
        Else
            For Each sGyou As String In sAns
                Console.WriteLine(sGyou)
            Next
        End If
        Return prc.ExitCode
    End Function
End Module

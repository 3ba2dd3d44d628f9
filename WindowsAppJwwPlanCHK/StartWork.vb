Imports System.IO
Imports System.Text

''' <summary>
''' 外部変形の起動：jwc_temp.txtを読み、3つのダイアログで条件を聞き、作業をして答えを書き戻す
''' 使い方：WindowsAppJwwPlanCHK.exe [KABE | YUKA | HOKOU 廊下通行位置 | HATCH 種類 線間隔 組間隔 角度]
''' </summary>
Public Module StartWork

    Public Sub Main()
        Dim sArg() As String = Environment.GetCommandLineArgs()
        Dim sJob As String = "KABE"                 '作業名（無い時は壁）
        Dim dNum(sArg.Length) As Double             '作業の数値
        Dim i As Integer

        ' The job name is upper-cased, so "hatch" and "HATCH" choose the same job; with no
        ' argument the default KABE stays.
        If sArg.Length > 1 Then sJob = sArg(1).ToUpper
        ' Arguments after the job name fill dNum from index 0, so "HATCH 1 2 3 45" gives dNum =
        ' {1, 2, 3, 45}; missing arguments stay 0.
        For i = 2 To sArg.Length - 1
            dNum(i - 2) = Val(sArg(i))
        Next

        ' The file is read before any dialog opens, so the dialogs and JobMake see the lines,
        ' texts, colour list and current write settings.
        JwcRead()

        'ダイアログはどれかでキャンセルされたら何も書き戻さない
        Dim frmYomi As New WindowsAppJwwDrawing.Form3      '読込条件
        frmYomi.ShowDialog()
        ' Cancelling any of the three dialogs leaves Main before JwcWrite, so jwc_temp.txt is left
        ' as it was read.
        If frmYomi.Cancelflg = 1 Then Exit Sub
        Dim frmHani As New Form1                            '範囲設定
        frmHani.ShowDialog()
        If frmHani.Cancelflg = 1 Then Exit Sub
        Dim frmByoga As New Form3                           '描画設定
        frmByoga.ShowDialog()
        If frmByoga.Cancelflg = 1 Then Exit Sub

        ' JobMake fills the shared Hairetsu arrays, and JwcWrite reads them back with the same job
        ' name, so the two calls must keep this order.
        JobMake(sJob, dNum)
        JwcWrite(sJob)
    End Sub

    ''' <summary>
    ''' jwc_temp.txtを読む：線（stEnterLine、LcLst）、文字（stEnterMojiH、stEnterMojiV）と
    ''' 最初の図形の前の書込レイヤグループ、レイヤ、線色（sLayerG、sLayerY、iLnClr）
    ''' </summary>
    Public Sub JwcRead()
        Dim stLine As New List(Of ENTER_LINE)
        Dim stMojiH As New List(Of ENTER_MOJI)
        Dim stMojiV As New List(Of ENTER_MOJI)
        Dim dScl(15) As Double                      'レイヤグループ毎の縮尺の分母
        Dim sLg As String = "0", sLy As String = "0"
        Dim iLc As Integer = 1, iLt As Integer = 1
        Dim bZukei As Boolean = False               '図形が出てきたらTrue
        Dim i As Integer

        ' Every layer group starts with denominator 1, so a file without an "hs" line gives Scale
        ' = 1 for all lines and texts.
        For i = 0 To 15
            dScl(i) = 1
        Next
        Hairetsu.LcLst.Clear()
        ' The lg, ly, lc and lt lines only change the current values, which are then stamped on
        ' every later line or text until the next change.
        For Each sGyou As String In File.ReadAllLines(Hairetsu.sFilePathJ, Encoding.Default)
            Dim sKou() As String = sGyou.Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sKou.Length = 0 Then Continue For
            If sKou(0) = "hs" Then
                ' At most 16 scale values are read, one per layer group 0 to F; extra tokens are
                ' ignored.
                For i = 1 To Math.Min(16, sKou.Length - 1)
                    dScl(i - 1) = Val(sKou(i))
                Next
            ElseIf sKou(0).StartsWith("lg") Then
                sLg = sKou(0).Substring(2)
            ElseIf sKou(0).StartsWith("ly") Then
                sLy = sKou(0).Substring(2)
            ElseIf sKou(0).StartsWith("lc") Then
                iLc = Val(sKou(0).Substring(2))
            ElseIf sKou(0).StartsWith("lt") Then
                iLt = Val(sKou(0).Substring(2))
            ElseIf (sKou(0) = "ch" Or sKou(0) = "cv") And sKou.Length > 5 Then
                Dim stMoji As ENTER_MOJI
                stMoji.lg = sLg
                stMoji.ly = sLy
                ' The layer group is a hex digit that indexes dScl: group "A" uses dScl(10), and
                ' with a denominator of 50 the scale becomes 0.02.
                stMoji.Scale = 1 / dScl(Convert.ToInt32(sLg, 16))
                stMoji.Moji.ptX = Val(sKou(1))
                stMoji.Moji.ptY = Val(sKou(2))
                stMoji.Moji.angX = Val(sKou(3))
                stMoji.Moji.angY = Val(sKou(4))
                ' The text is rebuilt from the split tokens with single spaces, so runs of spaces
                ' inside it become one space.
                stMoji.Moji.EchMoji = String.Join(" ", sKou, 5, sKou.Length - 5)
                If sKou(0) = "ch" Then stMojiH.Add(stMoji) Else stMojiV.Add(stMoji)
                bZukei = True
            ElseIf sKou.Length = 4 And IsNumeric(sKou(0)) Then
                Dim stLn As ENTER_LINE
                stLn.lg = sLg
                stLn.ly = sLy
                stLn.lc = iLc
                stLn.lt = iLt
                stLn.Scale = 1 / dScl(Convert.ToInt32(sLg, 16))
                stLn.Line.StPoint.ptX = Val(sKou(0))
                stLn.Line.StPoint.ptY = Val(sKou(1))
                stLn.Line.EnPoint.ptX = Val(sKou(2))
                stLn.Line.EnPoint.ptY = Val(sKou(3))
                stLine.Add(stLn)
                ' LcLst keeps each line colour once, in the order it is first met.
                If Hairetsu.LcLst.Contains(iLc) = False Then Hairetsu.LcLst.Add(iLc)
                bZukei = True
            End If
            '最初の図形の前の値がCADの現在の書込設定
            If bZukei = False Then
                Hairetsu.sLayerG = sLg
                Hairetsu.sLayerY = sLy
                Hairetsu.iLnClr = iLc
            End If
        Next
        Hairetsu.stEnterLine = stLine.ToArray
        Hairetsu.stEnterMojiH = stMojiH.ToArray
        Hairetsu.stEnterMojiV = stMojiV.ToArray
    End Sub

    ''' <summary>
    ''' 作業：KABE（壁）とYUKA（閉じた領域）は三角形に分けてstTriAngleSumへ、HOKOUは歩行経路をstHokouへ、
    ''' HATCHはハッチングをHtchLineSep1～3へ
    ''' </summary>
    Public Sub JobMake(sJob As String, dNum() As Double)
        Dim Lw As New LineWork
        Dim iRgnNum As Integer
        Dim I As Integer

        Lw.MaxWallWdth = WindowsAppJwwDrawing.Hairetsu.MaxWallWdth
        Lw.MaxClmnWdth = WindowsAppJwwDrawing.Hairetsu.MaxClmnWdth
        Lw.MinWallWdth = WindowsAppJwwDrawing.Hairetsu.MinWallWdth
        Lw.Ireko = True
        Lw.KabeYuka = (sJob = "KABE" Or sJob = "HOKOU")
        '線色を指定する時に範囲設定の線番号が範囲外（0）なら、そのメッセージの通り現在の線色（iLnClr）の線を対象とする
        Lw.ParaLineMake(If(Hairetsu.ClrFree = False And Hairetsu.iCngLnClr = 0, Hairetsu.iLnClr, 0), sJob = "HOKOU", 0, 1, iRgnNum)

        If sJob = "HOKOU" Then
            ' The route array is emptied before any exit, so JwcWrite writes no route lines when
            ' no region is found.
            ReDim Hairetsu.stHokou(-1, 0)         '経路が作れない時は空
            If iRgnNum = 0 Then Exit Sub          '図面に無い色の時も
            Lw.RoomMake(dNum(0))
        ElseIf sJob = "HATCH" Then
            Hairetsu.HtchType = dNum(0)
            Hairetsu.LnPtch = dNum(1)
            Hairetsu.GrpPtch = dNum(2)
            Hairetsu.LnAngl = dNum(3)
            Lw.HatchMake(True)
        Else
            ' The triangle sum starts empty with upper bound -1, which SansyaSum relies on when it
            ' appends.
            ReDim Hairetsu.stTriAngleSum(-1)
            If iRgnNum = 0 Then Exit Sub
            '入れ子の無い領域
            For I = 0 To iRgnNum - 1
                SansyaSum(GyouPnt(Hairetsu.stPolylineRngLft, I))
            Next I
            '入れ子の領域：残りの領域（stRange2）と切り取った領域（stRange1）
            For Each stIreko As IREKO In Hairetsu.stIrekoRange
                ' The cut-out regions are added only when the remaining outer region was split
                ' into triangles.
                If stIreko.stRange2 Is Nothing OrElse SansyaSum(stIreko.stRange2) = False Then Continue For
                For I = 0 To stIreko.stRange1.GetLength(0) - 1
                    SansyaSum(GyouPnt(stIreko.stRange1, I))
                Next I
            Next
        End If
    End Sub

    ''' <summary>
    ''' 領域の点列をParaLineMakeと同じく整理し（前の点と0.01以内の点、最後の点と同じ最初の点を除く）、
    ''' SansyaMainで三角形に分けられたらstTriAngleSumへ足す。3点未満か失敗はFalse
    ''' </summary>
    Private Function SansyaSum(stRng() As POINT) As Boolean
        Dim pt As New List(Of POINT)
        Dim iFlg As Integer
        Dim J As Integer
        Dim N As Integer = UBound(stRng)
        For J = 0 To N
            ' For J = 0 the previous point is the last one, so a closing point equal to the first
            ' point drops the first point.
            Dim stMae As POINT = stRng(If(J = 0, N, J - 1))
            If Math.Abs(stRng(J).ptX - stMae.ptX) < 0.01 And Math.Abs(stRng(J).ptY - stMae.ptY) < 0.01 Then Continue For
            pt.Add(stRng(J))
        Next J
        If pt.Count < 3 Then Return False
        ModelWork.SansyaMain(pt.ToArray, iFlg)
        If iFlg <> 1 Then Return False
        ' With an empty sum N is -1; adding 4 triangles resizes it to bound 3 and copies them from
        ' index 0.
        N = UBound(Hairetsu.stTriAngleSum)
        ReDim Preserve Hairetsu.stTriAngleSum(N + Hairetsu.stTriAngle.Length)
        Hairetsu.stTriAngle.CopyTo(Hairetsu.stTriAngleSum, N + 1)
        Return True
    End Function

    ''' <summary>
    ''' 答えをjwc_temp.txtへ書き戻す：描画設定のレイヤグループ、レイヤ、色で、三角形、経路、ハッチを
    ''' slの行として（線色番号でない時はlc10と各行の後にRGB値）
    ''' </summary>
    Public Sub JwcWrite(sJob As String)
        Dim sOut As New List(Of String)
        Dim pt() As POINT
        Dim I, J, T As Integer

        ' The header sets the layer group, layer and colour for every sl line that follows.
        sOut.Add("lg" & Hairetsu.sCngLayerG)
        sOut.Add("ly" & Hairetsu.sCngLayerY)
        If Hairetsu.LineClrFlg = True Then
            sOut.Add("lc" & Hairetsu.iLnClr)
        Else
            ' With a colour that is not a line colour number, colour 10 is written here, and
            ' SlGyou adds the colour string to each line.
            sOut.Add("lc10")
        End If

        If sJob = "HOKOU" Then
            '経路は続く点の間の線
            For I = 0 To Hairetsu.stHokou.GetLength(0) - 1
                pt = GyouPnt(Hairetsu.stHokou, I)
                ' The route points are joined in order, so n points give n-1 lines and a single
                ' point gives none.
                For J = 1 To UBound(pt)
                    sOut.Add(SlGyou(pt(J - 1), pt(J)))
                Next J
            Next I
        ElseIf sJob = "HATCH" Then
            'ハッチは各行の点1と2、3と4…の間の線
            Dim stSep(,) As POINT
            ' HtchType picks how many of the three hatch arrays are written: with 2, Sep1 and Sep2
            ' are written and Sep3 is skipped.
            For T = 1 To Hairetsu.HtchType
                stSep = If(T = 1, Hairetsu.HtchLineSep1, If(T = 2, Hairetsu.HtchLineSep2, Hairetsu.HtchLineSep3))
                If stSep Is Nothing Then Continue For
                For I = 0 To stSep.GetLength(0) - 1
                    pt = GyouPnt(stSep, I)
                    ' Points are paired as 1-2, 3-4 and so on; point 0 of each row is never
                    ' written.
                    For J = 2 To UBound(pt) Step 2
                        sOut.Add(SlGyou(pt(J - 1), pt(J)))
                    Next J
                Next I
            Next T
        Else
            For Each stTri As Triangle In Hairetsu.stTriAngleSum
                sOut.Add(SlGyou(stTri.TopPnt, stTri.BasePntA, stTri.BasePntB))
            Next
        End If

        ' The answer overwrites the same file that JwcRead read, in the same encoding.
        File.WriteAllLines(Hairetsu.sFilePathJ, sOut, Encoding.Default)
    End Sub

    ' 2次元の点の配列の行I（(0,0)まで）
    Private Function GyouPnt(stAry(,) As POINT, I As Integer) As POINT()
        Dim pt As New List(Of POINT)
        Dim J As Integer
        For J = 0 To stAry.GetLength(1) - 1
            ' A row ends at its first (0, 0) point: for a row (1,2), (3,4), (0,0), (5,6) only the
            ' first two points are returned.
            If stAry(I, J).ptX = 0 And stAry(I, J).ptY = 0 Then Exit For
            pt.Add(stAry(I, J))
        Next J
        Return pt.ToArray
    End Function

    ' sl x1 y1 x2 y2 [x3 y3] [RGB]
    Private Function SlGyou(ParamArray pt() As POINT) As String
        Dim sGyou As String = "sl"
        For Each p As POINT In pt
            ' Str always uses "." as the decimal point and puts a space before numbers that are
            ' not negative; Trim removes that space.
            sGyou = sGyou & " " & Trim(Str(p.ptX)) & " " & Trim(Str(p.ptY))
        Next
        If Hairetsu.LineClrFlg = False Then sGyou = sGyou & " " & Hairetsu.ClrStr
        Return sGyou
    End Function

End Module

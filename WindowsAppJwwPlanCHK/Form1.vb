''' <summary>
''' A settings dialog that loads a line number and a mode choice from the two-line file at
''' sFilePathD, shows them in TextBox1 and two radio buttons, and writes them back on OK. The form
''' also keeps three one-line digit files at sFilePathL, sFilePathF and sFilePathI: OutputDate and
''' InitializeDate write them by splicing single digits into fixed digit text, and IntputDate reads
''' characters at fixed positions back into a three-string result. The results depend on the shared
''' arrays and path variables, so the paths must be set before the form loads or these methods run.
''' </summary>
Public Class Class3
End Class


Public Class Form1
    ''' <summary>
    ''' Set to 1 only by the cancel button, so a caller can tell the dialog closed without saving.
    ''' </summary>
    Private _Cancelflg As Integer
    Public Property Cancelflg As Integer
        Get
            Return _Cancelflg
        End Get
        Set(ByVal value As Integer)
            _Cancelflg = value
        End Set
    End Property
    Private _ACADflg As Boolean
    Public Property ACADflg As Boolean
        Get
            Return _ACADflg
        End Get
        Set(ByVal value As Boolean)
            _ACADflg = value
        End Set
    End Property
    Private _ACAD_DataPath As String     'ACAD使用の場合、作図データの格納場所のパスを記録する
    Public Property ACAD_DataPath As String
        Get
            Return _ACAD_DataPath
        End Get
        Set(ByVal value As String)
            _ACAD_DataPath = value
        End Set
    End Property
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        sArrayD = IO.File.ReadAllLines(sFilePathD, System.Text.Encoding.Default)
        ' Keeps exactly two entries: a short file is padded with Nothing, which VB compares equal
        ' to "", and extra lines are dropped.
        ReDim Preserve sArrayD(1)
        If sArrayD(0) = "" Then
            TextBox1.Text = iLnClr
        Else
            TextBox1.Text = sArrayD(0)
        End If
        ' Any other value, such as "true", selects RadioButton2. Setting Checked raises the
        ' CheckedChanged handlers, which enable or disable TextBox1.
        If sArrayD(1) = "" Or sArrayD(1) = "false" Then '過去のデータに対応
            RadioButton1.Checked = True
            RadioButton2.Checked = False
        Else
            RadioButton2.Checked = True
            RadioButton1.Checked = False
        End If

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)


    End Sub

    ''' <summary>
    ''' Closes without writing sFilePathD, so the stored settings stay as loaded.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Cancelflg = 1
        Me.Close()
    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        ' And binds tighter than Or, so only 1–9 and 101–356 are accepted. For example, "50" gives
        ' 0 and the warning, while "120" is kept. Non-numeric text gives Val 0, which is rejected.
        If Val(TextBox1.Text) < 1 Or Val(TextBox1.Text) > 9 And Val(TextBox1.Text) < 101 Or Val(TextBox1.Text) > 356 Then '100番以降は通常不使用であるため
            iCngLnClr = 0
            ' The integer is stored as the text "0", so the next load shows "0" rather than
            ' falling back to iLnClr.
            sArrayD(0) = iCngLnClr
            MessageBox.Show("線番号は現在の設定とします。", "注意")
        Else
            iCngLnClr = Val(TextBox1.Text)
            sArrayD(0) = iCngLnClr
        End If

        ' The file holds the inverse of ClrFree. RadioButton1 writes "false", and Load maps
        ' "false" back to RadioButton1.
        If RadioButton1.Checked = True Then '従来通りは true　指定のないのはfalse
            ClrFree = True
            sArrayD(1) = "false"
        Else
            ClrFree = False
            sArrayD(1) = "true"
        End If

        ' Overwrites the file with the two entries, truncated or padded as in Load.
        IO.File.WriteAllLines(sFilePathD, sArrayD, System.Text.Encoding.Default)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Reads the first line of each of the three files and returns three strings. An empty L line
    ''' yields "0","0","0". In a line written by OutputDate, positions 3, 18, 42 and 53 hold
    ''' characters 1–4 of the date text, 9 and 25 hold characters 6–7, and 38 and 63 hold characters
    ''' 9–10.
    ''' </summary>
    Public Function IntputDate() As String() '()は入力データが無い事を意味している
        Dim sI(2) As String
        Dim iflg As Integer = 0
        Dim iflg2 As Integer = 0
        Dim iflg3 As Integer = 0

        sArrayL = IO.File.ReadAllLines(sFilePathL, System.Text.Encoding.Default)
        ' Only the first line is used. An empty file leaves a Nothing entry, which counts as "".
        ReDim Preserve sArrayL(0)
        If sArrayL(0) = "" Then
            sI(0) = 0
            sI(1) = 0
            sI(2) = 0
        ElseIf Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 3), 1) = 1 Then
            iflg = 1
        Else
            Dim strTask1 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 3), 1)
            Dim strTask2 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 18), 1)
            Dim strTask3 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 42), 1)
            Dim strTask4 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 53), 1)
            Dim strTask5 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 9), 1)
            Dim strTask6 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 25), 1)
            Dim strTask7 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 38), 1)
            Dim strTask8 = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayL(0), 63), 1)
            Dim option1 As String
            ' Each option falls back to a fixed default when its leading character is outside the
            ' expected digits.
            If strTask1 = "2" And (strTask2 = "1" Or strTask2 = "0") Then
                option1 = strTask1 & strTask2 & strTask3 & strTask4
            Else
                option1 = "2002"
            End If
            Dim option2 As String
            If strTask5 = "0" Or strTask5 = "1" Then
                option2 = strTask5 & strTask6
            Else
                option2 = "02"
            End If
            Dim option3 As String
            If strTask7 = "0" Or strTask7 = "1" Or strTask7 = "2" Or strTask7 = "3" Then
                option3 = strTask7 & strTask8
            Else
                option3 = "02"
            End If

            sI(0) = option1
            sI(1) = option2
            sI(2) = option3
        End If

        sArrayF = IO.File.ReadAllLines(sFilePathF, System.Text.Encoding.Default)
        ReDim Preserve sArrayF(0)
        If sArrayF(0) = "" Then
            iflg2 = 0
        ElseIf Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayF(0), 5), 1) = 5 Then
            iflg2 = 1
        End If

        sArrayI = IO.File.ReadAllLines(sFilePathI, System.Text.Encoding.Default)
        ReDim Preserve sArrayI(0)
        If sArrayI(0) = "" Then
            iflg3 = 0
        ElseIf Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(sArrayI(0), 7), 1) = 7 Then
            iflg3 = 1
        End If

        ' All three conditions must hold to override the result with "1","1","1".
        If iflg = 1 And iflg2 = 1 And iflg3 = 1 Then
            sI(0) = 1
            sI(1) = 1
            sI(2) = 1
        End If

        Return sI       'Returnは戻り値とデータタイプを指定する

    End Function


    Public Sub OutputDate()
        Dim tDay = DateTime.Today
        ' Left converts the Date to text using the current culture, so which characters are taken
        ' depends on the system's date format.
        Dim strY = Microsoft.VisualBasic.Left(tDay, 1)
        Dim strM = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(tDay, 2), 1)
        Dim strD = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(tDay, 3), 1)
        Dim strH = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(tDay, 4), 1)
        Dim StrN = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(tDay, 6), 1)
        Dim strS = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(tDay, 7), 1)
        Dim strMS = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(tDay, 9), 1)
        Dim strNS = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(tDay, 10), 1)
        ' ReDim without Preserve discards the previous contents; the file is rewritten as a single
        ' line.
        ReDim sArrayL(0)
        sArrayL(0) = "32" & strY & "46580" & StrN & "02153457" & strM & "600417" & strS & "763565863173" & strMS & "214" & strD & "8058414566" & strH & "714358629" & strNS & "58943858021751434198703341465073821468058560351432"
        IO.File.WriteAllLines(sFilePathL, sArrayL, System.Text.Encoding.Default)

        'ランダムなキー作成　暗号キー
        Dim rnd As New System.Random()
        ' Next(0, 10) excludes 10, so each value is one digit from 0 to 9.
        Dim strTask1 = rnd.Next(0, 10)
        Dim strTask2 = rnd.Next(0, 10)
        Dim strTask3 = rnd.Next(0, 10)
        Dim strTask4 = rnd.Next(0, 10)
        Dim strTask5 = rnd.Next(0, 10)
        Dim strTask6 = rnd.Next(0, 10)
        Dim strTask7 = rnd.Next(0, 10)
        Dim strTask8 = rnd.Next(0, 10)

        ReDim sArrayF(0)
        sArrayF(0) = "5358" & strTask1 & "35410582055802" & strTask2 & "2721300485704739" & strTask3 & "2096384295623408610" & strTask4 & "39005725603" & strTask5 & "396" & strTask6 & "931723918480502348" & strTask7 & "0257123985" & strTask8 & "418951924656623479"
        IO.File.WriteAllLines(sFilePathF, sArrayF, System.Text.Encoding.Default)

        ReDim sArrayI(0)
        ' Reuses the same eight digits in a different order. For example, strTask4 sits at
        ' position 7, which IntputDate compares with 7.
        sArrayI(0) = "755206" & strTask4 & "91057234552" & strTask8 & "02058634576123757203985" & strTask3 & "107520399" & strTask2 & "020150670245" & strTask7 & "1289927123048505" & strTask1 & "0410567" & strTask5 & "92507621274567236" & strTask8 & "094157902342"
        IO.File.WriteAllLines(sFilePathI, sArrayI, System.Text.Encoding.Default)
    End Sub

    ''' <summary>
    ''' Writes the same three layouts as OutputDate, but with fixed digits in the date slots and in
    ''' positions 5 and 7 that IntputDate tests. As a result, IntputDate sees 1 at L position 3
    ''' while iflg2 and iflg3 stay 0.
    ''' </summary>
    Public Sub InitializeDate()
        'ランダムなキー作成　暗号キー
        Dim rnd As New System.Random()
        Dim strTask1 = 1
        Dim strTask1_1 = 0
        Dim strTask1_2 = 2
        Dim strTask2 = 1
        Dim strTask2_1 = 0
        Dim strTask3 = 5
        Dim strTask4 = 0
        Dim strTask5 = 1
        Dim strTask6 = 1
        Dim strTask7 = rnd.Next(0, 10)
        Dim strTask8 = rnd.Next(0, 10)
        Dim strTask9 = 1
        Dim strTask10 = rnd.Next(0, 10)
        Dim strTask11 = rnd.Next(0, 10)
        Dim strTask12 = rnd.Next(0, 10)
        Dim strTask13 = rnd.Next(0, 10)

        ReDim sArrayL(0)
        sArrayL(0) = "32" & strTask1 & "46580" & strTask2_1 & "02153457" & strTask1_1 & "600417" & strTask3 & "763565863173" & strTask4 & "214" & strTask1_2 & "8058414566" & strTask2 & "714358629" & strTask5 & "58943858021751434198703341465073821468058560351432"
        IO.File.WriteAllLines(sFilePathL, sArrayL, System.Text.Encoding.Default)

        ReDim sArrayF(0)
        sArrayF(0) = "5358" & strTask6 & "35410582055802" & strTask7 & "2721300485704739" & strTask8 & "2096384295623408610" & strTask9 & "39005725603" & strTask10 & "396" & strTask11 & "931723918480502348" & strTask12 & "0257123985" & strTask13 & "418951924656623479"
        IO.File.WriteAllLines(sFilePathF, sArrayF, System.Text.Encoding.Default)

        ReDim sArrayI(0)
        ' strTask13 fills two slots, in the same way strTask8 does in OutputDate.
        sArrayI(0) = "755206" & strTask9 & "91057234552" & strTask13 & "02058634576123757203985" & strTask8 & "107520399" & strTask7 & "020150670245" & strTask12 & "1289927123048505" & strTask6 & "0410567" & strTask10 & "92507621274567236" & strTask13 & "094157902342"
        IO.File.WriteAllLines(sFilePathI, sArrayI, System.Text.Encoding.Default)
    End Sub

    ''' <summary>
    ''' Together with the RadioButton2 handler, this keeps TextBox1 and its labels enabled only
    ''' while RadioButton2 is checked. Both handlers fire on a switch and reach the same state.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton1.CheckedChanged
        If RadioButton1.Checked = True Then
            Label1.Enabled = False
            Label2.Enabled = False
            Label5.Enabled = False
            TextBox1.Enabled = False
        Else
            Label1.Enabled = True
            Label2.Enabled = True
            Label5.Enabled = True
            TextBox1.Enabled = True
        End If
    End Sub

    Private Sub RadioButton2_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked = True Then
            Label1.Enabled = True
            Label2.Enabled = True
            Label5.Enabled = True
            TextBox1.Enabled = True
        Else
            Label1.Enabled = False
            Label2.Enabled = False
            Label5.Enabled = False
            TextBox1.Enabled = False
        End If
    End Sub
End Class

Imports System.IO
Imports System.Text

Public Class Form3
    ''' <summary>
    ''' Set to 1 only by the Cancel button; the save path leaves it unchanged, so a caller reading
    ''' Cancelflg after the form closes can tell cancel from save.
    ''' </summary>
    Dim _Cancelflg As Integer
    ''' <summary>
    ''' Colour in Win32 form (red in the low byte, then green, then blue) as passed to
    ''' ColorTranslator.FromWin32 for the preview box.
    ''' </summary>
    Dim win32Color As Integer

    Property Cancelflg As Integer
        Get
            Return _Cancelflg
        End Get
        Set(ByVal value As Integer)
            _Cancelflg = value
        End Set
    End Property

    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Both settings files must exist, because ReadAllLines throws otherwise; each line becomes
        ' one entry.
        Hairetsu.sArrayD2 = File.ReadAllLines(Hairetsu.sFilePathD2, Encoding.Default)
        Hairetsu.sArrayD3 = File.ReadAllLines(Hairetsu.sFilePathD3, Encoding.Default)

        ' Padding D2 to 19 entries (0–18) and D3 to exactly one keeps every index below in range
        ' for short files; the padded entries are Nothing, which VB compares equal to "", so they
        ' take the default branches.
        ReDim Preserve Hairetsu.sArrayD2(18)
        ReDim Preserve Hairetsu.sArrayD3(0)

        ' Entries 0 and 1 hold the group and layer; an empty entry falls back to the current
        ' sLayerG or sLayerY.
        If Hairetsu.sArrayD2(0) = "" Then
            TextBox1.Text = Hairetsu.sLayerG
        Else
            TextBox1.Text = Hairetsu.sArrayD2(0)
        End If

        If Hairetsu.sArrayD2(1) = "" Then
            TextBox2.Text = Hairetsu.sLayerY
        Else
            TextBox2.Text = Hairetsu.sArrayD2(1)
        End If

        If Hairetsu.sArrayD2(2) = "" Then
            win32Color = -2039584
        Else
            win32Color = CInt(Hairetsu.sArrayD2(2))
        End If

        ' A D3 entry overrides the D2 colour. When D3 is empty, a non-empty ClrStr from earlier in
        ' the session wins instead.
        If Hairetsu.sArrayD3(0) = "" Then
            If Hairetsu.ClrStr = "" Then
            Else
                win32Color = CInt(Hairetsu.ClrStr)
            End If
        Else
            Dim str As String = Hairetsu.sArrayD3(0)
            ' An "lc" entry names a line-colour number rather than an RGB value: "lc3" gives
            ' iLnClr 3, a five-character "lc100" gives 100; the preview turns white (16777215) and
            ' LineClrFlg is set.
            If Microsoft.VisualBasic.Left(str, 2) = "lc" And str.Length < 5 Then
                Label1.Text = "線色番号：" & Microsoft.VisualBasic.Right(str, 1)
                Hairetsu.iLnClr = CInt(Microsoft.VisualBasic.Right(str, 1))
                win32Color = 16777215
                Hairetsu.LineClrFlg = True
            ElseIf Microsoft.VisualBasic.Left(str, 2) = "lc" And str.Length = 5 Then
                Label1.Text = "線色番号：" & Microsoft.VisualBasic.Right(str, 3)
                Hairetsu.iLnClr = CInt(Microsoft.VisualBasic.Right(str, 3))
                win32Color = 16777215
                Hairetsu.LineClrFlg = True
            Else
                ' Any other D3 text is read as a decimal Win32 colour and clears LineClrFlg.
                Hairetsu.ClrStr = Hairetsu.sArrayD3(0)
                win32Color = CInt(Hairetsu.ClrStr)
                Hairetsu.LineClrFlg = False
            End If
        End If

        PictureBox1.BackColor = ColorTranslator.FromWin32(win32Color)

        ' ClrStr is rebuilt from the preview's RGB as R + G*256 + B*65536, e.g. R=10, G=20, B=30
        ' gives 1971210, so it always ends between 0 and 16777215 even when win32Color was
        ' negative.
        Hairetsu.NumR = PictureBox1.BackColor.R
        Hairetsu.NumG = PictureBox1.BackColor.G
        Hairetsu.NumB = PictureBox1.BackColor.B
        Hairetsu.ClrStr = (Hairetsu.NumR + Hairetsu.NumG * 256 + Hairetsu.NumB * 256 * 256).ToString()


        ' Only entry 3 decides. When it is filled, CInt is applied to entries 4–18 as well and
        ' throws on an empty one.
        If Hairetsu.sArrayD2(3) = "" Then
            ' With no saved palette, the dialog's 16 custom-colour slots get fixed Win32-format
            ' defaults.
            Dim v(15) As Integer
            v(0) = 16711422
            v(1) = 16755370
            v(2) = 16746632
            v(3) = 16737894
            v(4) = 16729156
            v(5) = 16720418
            v(6) = 11206570
            v(7) = 8978312
            v(8) = 6750054
            v(9) = 4521796
            v(10) = 2293538
            v(11) = 11184895
            v(12) = 8947967
            v(13) = 6710911
            v(14) = 4474111
            v(15) = 2237183
            ColorDialog1.CustomColors = v
        Else
            Dim v(15) As Integer
            ' Entries 3–18 map to slots 0–15 in order, the same layout Button2 writes.
            v(0) = CInt(Hairetsu.sArrayD2(3))
            v(1) = CInt(Hairetsu.sArrayD2(4))
            v(2) = CInt(Hairetsu.sArrayD2(5))
            v(3) = CInt(Hairetsu.sArrayD2(6))
            v(4) = CInt(Hairetsu.sArrayD2(7))
            v(5) = CInt(Hairetsu.sArrayD2(8))
            v(6) = CInt(Hairetsu.sArrayD2(9))
            v(7) = CInt(Hairetsu.sArrayD2(10))
            v(8) = CInt(Hairetsu.sArrayD2(11))
            v(9) = CInt(Hairetsu.sArrayD2(12))
            v(10) = CInt(Hairetsu.sArrayD2(13))
            v(11) = CInt(Hairetsu.sArrayD2(14))
            v(12) = CInt(Hairetsu.sArrayD2(15))
            v(13) = CInt(Hairetsu.sArrayD2(16))
            v(14) = CInt(Hairetsu.sArrayD2(17))
            v(15) = CInt(Hairetsu.sArrayD2(18))
            ColorDialog1.CustomColors = v
        End If

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Closing here writes no file, but a colour already picked with Button1 has already
        ' changed ClrStr and LineClrFlg in Hairetsu.
        Cancelflg = 1
        Close()
    End Sub


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' The dialog opens on the current preview colour; on OK, ClrStr uses the same packing as
        ' the load, and Label1 and LineClrFlg are cleared because an RGB colour replaces any
        ' line-colour number.
        ColorDialog1.Color = PictureBox1.BackColor

        If ColorDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            PictureBox1.BackColor = ColorDialog1.Color

            Hairetsu.NumR = ColorDialog1.Color.R
            Hairetsu.NumG = ColorDialog1.Color.G
            Hairetsu.NumB = ColorDialog1.Color.B
            Hairetsu.ClrStr = (Hairetsu.NumR + Hairetsu.NumG * 256 + Hairetsu.NumB * 256 * 256).ToString()

            Label1.Text = ""
            Hairetsu.LineClrFlg = False

        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        Dim i As Integer
        ' ReDim without Preserve empties the array to 19 entries before it is refilled.
        ReDim Hairetsu.sArrayD2(18)

        ' Only a single hex digit, 0–9 or A–F in either case, is accepted and stored as typed;
        ' empty or other text falls back to the current group with a warning.
        If TextBox1.Text = "" Then
            MessageBox.Show("描画グループは現グループとします。", "注意")
            Hairetsu.sCngLayerG = Hairetsu.sLayerG
        Else
            If TextBox1.Text = "0" Or TextBox1.Text = "1" Or TextBox1.Text = "2" Or TextBox1.Text = "3" Or TextBox1.Text = "4" Or TextBox1.Text = "5" Or TextBox1.Text = "6" Or TextBox1.Text = "7" Or TextBox1.Text = "8" Or TextBox1.Text = "9" Or TextBox1.Text.ToUpper = "A" Or TextBox1.Text.ToUpper = "B" Or TextBox1.Text.ToUpper = "C" Or TextBox1.Text.ToUpper = "D" Or TextBox1.Text.ToUpper = "E" Or TextBox1.Text.ToUpper = "F" Then
                Hairetsu.sCngLayerG = TextBox1.Text
            Else
                MessageBox.Show("描画グループは現グループとします。", "注意")
                Hairetsu.sCngLayerG = Hairetsu.sLayerG
            End If
        End If

        ' Same rule and fallback for the layer.
        If TextBox2.Text = "" Then
            MessageBox.Show("描画レイヤーは現レイヤーとします。", "注意")
            Hairetsu.sCngLayerY = Hairetsu.sLayerY
        Else
            If TextBox2.Text = "0" Or TextBox2.Text = "1" Or TextBox2.Text = "2" Or TextBox2.Text = "3" Or TextBox2.Text = "4" Or TextBox2.Text = "5" Or TextBox2.Text = "6" Or TextBox2.Text = "7" Or TextBox2.Text = "8" Or TextBox2.Text = "9" Or TextBox2.Text.ToUpper = "A" Or TextBox2.Text.ToUpper = "B" Or TextBox2.Text.ToUpper = "C" Or TextBox2.Text.ToUpper = "D" Or TextBox2.Text.ToUpper = "E" Or TextBox2.Text.ToUpper = "F" Then
                Hairetsu.sCngLayerY = TextBox2.Text
            Else
                MessageBox.Show("描画レイヤーは現レイヤーとします。", "注意")
                Hairetsu.sCngLayerY = Hairetsu.sLayerY
            End If
        End If

        ' Written in the layout the load reads: group, layer, colour, then the 16 custom colours,
        ' including any the user edited in the dialog; the D3 file is not written.
        Hairetsu.sArrayD2(0) = Hairetsu.sCngLayerG
        Hairetsu.sArrayD2(1) = Hairetsu.sCngLayerY
        Hairetsu.sArrayD2(2) = Hairetsu.ClrStr
        For i = 0 To 15
            Hairetsu.sArrayD2(3 + i) = ColorDialog1.CustomColors(i).ToString()
        Next

        File.WriteAllLines(Hairetsu.sFilePathD2, Hairetsu.sArrayD2, Encoding.Default)

        Close()

    End Sub

End Class

' Builds families of parallel hatch lines from a base line, and traces a walking route along a
' room's offset lines to a stair. EachSepMake1 and EachSepMake2 fill the shared Hairetsu.HtchLine1
' to HtchLine3 arrays with shifted copies of Hairetsu.BaseLine. They pass each line's end points
' to HtchSepMake, store the returned points row by row in Hairetsu.HtchLineSep1 to HtchLineSep3,
' and trim the columns to the widest count of points that are not (0,0). Both need
' Hairetsu.BaseLine and Hairetsu.stPolylineRng set before the call, read HtchType to decide
' whether the second and third families are built, and replace whatever an earlier call left in
' those arrays. RoukaOfstMake chains lines that meet end to start from a given point until it
' reaches a stair line, and returns the segments and the walked length through its ByRef
' arguments.
Option Strict Off
Option Explicit On

Imports ClassLibraryThings


Partial Public Class LineWork
    ''' <summary>
    ''' Builds RptNum+1 hatch lines on one side of Hairetsu.BaseLine. Row shti is the base line
    ''' moved by TrnsAnglGPtch*shti along Y when AnglFlg is 0, or along X when it is 90. For any
    ''' other AnglFlg, rows after 0 keep the zero line left by ReDim. Example: a base line from
    ''' (0,100) to (5000,100) with AnglFlg 0, pitch 300 and RptNum 2 gives rows at y = 100, 400 and
    ''' 700.
    ''' </summary>
    Public Sub EachSepMake1(ByVal RptNum As Integer, ByVal TrnsAnglGPtch As Double, ByVal TrnsAnglLPtch As Double, ByVal AnglFlg As Integer)
        Dim SlctNum As Integer
        Dim i As Integer
        Dim shti As Integer

        'y~ǒu[NtCʒu
        'RNGԍ
        SlctNum = Hairetsu.stPolylineRng.GetLength(0) - 1
        ' All three line arrays and all three point tables are reallocated without Preserve, so
        ' earlier results are discarded. The second and third tables keep SlctNum+1 columns even
        ' when HtchType leaves them unused.
        ReDim Hairetsu.HtchLine1(RptNum)        '񕪊J̉[NW
        ReDim Hairetsu.HtchLine2(RptNum)        '񕪊J̉[NW
        ReDim Hairetsu.HtchLine3(RptNum)        '񕪊J̉[NW
        ReDim Hairetsu.HtchLineSep1(RptNum, SlctNum) '
        ReDim Hairetsu.HtchLineSep2(RptNum, SlctNum) '
        ReDim Hairetsu.HtchLineSep3(RptNum, SlctNum) '
        Dim ptMax As Integer
        Dim ptCnt As Integer
        ' Holds the points HtchSepMake returns for the line being processed and is replaced on
        ' every call; its UBound decides how many columns of the current row are written.
        Dim DblArr() As Hairetsu.POINT      'Ԃ|񂩂XeoCg1̔z
        ' Row 0 also sets ptMax, the widest point count seen so far; the other rows can only raise
        ' it.
        For shti = 0 To RptNum
            ' Row 0 is always an unshifted copy of the base line, whatever AnglFlg is.
            If shti = 0 Then
                'ʌŊJnʒuŃ{[Wh

                'W̊čs
                Hairetsu.HtchLine1(shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                Hairetsu.HtchLine1(shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                Hairetsu.HtchLine1(shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                Hairetsu.HtchLine1(shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                'ԂƂoCg̍s
                DblArr = HtchSepMake(Hairetsu.HtchLine1(0).StPoint.ptX, Hairetsu.HtchLine1(0).StPoint.ptY, Hairetsu.HtchLine1(0).EnPoint.ptX, Hairetsu.HtchLine1(0).EnPoint.ptY)

                '--------------------------------------------

                'pE̊eoCgWi[
                'pE̔z
                ptMax = 0
                ' A point at exactly (0,0) counts as an empty slot, so a real point at the origin
                ' is not counted. The trim after the loop keeps only the first ptMax columns, so
                ' it relies on the non-empty points coming first in each row.
                For i = 0 To UBound(DblArr)
                    'pE̊eoCgW
                    Hairetsu.HtchLineSep1(0, i).ptX = DblArr(i).ptX
                    Hairetsu.HtchLineSep1(0, i).ptY = DblArr(i).ptY
                    'rddWƂȂĂȂꍇǂ݊Js^
                    If Hairetsu.HtchLineSep1(0, i).ptX = 0 And Hairetsu.HtchLineSep1(0, i).ptY = 0 Then
                    Else
                        'rĂȂꍇǂ݊Js^
                        ptMax = ptMax + 1 'sԍJE^g
                    End If
                Next i
            Else
                'hbgɂw`
                If AnglFlg = 0 Then
                    'W
                    Hairetsu.HtchLine1(shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                    ' The same shift is added to both ends, so each row stays parallel to the base
                    ' line and keeps its length.
                    Hairetsu.HtchLine1(shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY + TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                    Hairetsu.HtchLine1(shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY + TrnsAnglGPtch * shti
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine1(shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX + TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                    Hairetsu.HtchLine1(shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX + TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                End If

                'ԂƂoCg̍s
                DblArr = HtchSepMake(Hairetsu.HtchLine1(shti).StPoint.ptX, Hairetsu.HtchLine1(shti).StPoint.ptY, Hairetsu.HtchLine1(shti).EnPoint.ptX, Hairetsu.HtchLine1(shti).EnPoint.ptY)

                ' ptCnt counts only the current row's points; it is compared with ptMax once the
                ' row is done.
                ptCnt = 0
                For i = 0 To UBound(DblArr)
                    'pE̊eoCgW
                    Hairetsu.HtchLineSep1(shti, i).ptX = DblArr(i).ptX
                    Hairetsu.HtchLineSep1(shti, i).ptY = DblArr(i).ptY
                    'rddWƂȂĂȂꍇǂ݊Js^
                    If Hairetsu.HtchLineSep1(shti, i).ptX = 0 And Hairetsu.HtchLineSep1(shti, i).ptY = 0 Then
                    Else
                        'rĂȂꍇǂ݊Js^
                        ptCnt = ptCnt + 1 'sԍJE^g
                    End If
                Next i
                'ONpEɑΉoCgāAő傫ȒlɂĂ
                If ptCnt > ptMax Then
                    ' ptMax ends as the largest point count of any row, and the ReDim Preserve
                    ' after the loop keeps that many columns. Example: rows with 4, 6 and 2 points
                    ' leave 6 columns, and the shorter rows keep (0,0) in their unused tail
                    ' columns.
                    ptMax = ptCnt
                End If
            End If
        Next

        'pEɑΉoCg炾߂ĊmۂZbg
        ReDim Preserve Hairetsu.HtchLineSep1(RptNum, ptMax - 1)

        '2A3iԁj̒
        If HtchType = HATCHTYPE.二重線 Or HtchType = HATCHTYPE.三重線 Then
            ' ptMax is not reset here. HtchLineSep2, and later HtchLineSep3, is therefore trimmed
            ' to the widest count over all families built so far and is never narrower than
            ' HtchLineSep1.
            For shti = 0 To RptNum
                ' Each second-family row is the first-family row of the same index moved once more
                ' by TrnsAnglLPtch along the same axis. With the example above and TrnsAnglLPtch
                ' 50, the rows lie at y = 150, 450 and 750.
                If AnglFlg = 0 Then
                    'W
                    Hairetsu.HtchLine2(shti).StPoint.ptX = Hairetsu.HtchLine1(shti).StPoint.ptX
                    Hairetsu.HtchLine2(shti).StPoint.ptY = Hairetsu.HtchLine1(shti).StPoint.ptY + TrnsAnglLPtch
                    Hairetsu.HtchLine2(shti).EnPoint.ptX = Hairetsu.HtchLine1(shti).EnPoint.ptX
                    Hairetsu.HtchLine2(shti).EnPoint.ptY = Hairetsu.HtchLine1(shti).EnPoint.ptY + TrnsAnglLPtch
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine2(shti).StPoint.ptX = Hairetsu.HtchLine1(shti).StPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(shti).StPoint.ptY = Hairetsu.HtchLine1(shti).StPoint.ptY
                    Hairetsu.HtchLine2(shti).EnPoint.ptX = Hairetsu.HtchLine1(shti).EnPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(shti).EnPoint.ptY = Hairetsu.HtchLine1(shti).EnPoint.ptY
                End If

                'ԂƂoCg̍s
                DblArr = HtchSepMake(Hairetsu.HtchLine2(shti).StPoint.ptX, Hairetsu.HtchLine2(shti).StPoint.ptY, Hairetsu.HtchLine2(shti).EnPoint.ptX, Hairetsu.HtchLine2(shti).EnPoint.ptY)

                ' A second-family row wider than every earlier row raises ptMax. That widens
                ' HtchLineSep2 and, for triple lines, HtchLineSep3, but not the already trimmed
                ' HtchLineSep1.
                ptCnt = 0
                For i = 0 To UBound(DblArr)
                    'pE̊eoCgW
                    Hairetsu.HtchLineSep2(shti, i).ptX = DblArr(i).ptX
                    Hairetsu.HtchLineSep2(shti, i).ptY = DblArr(i).ptY
                    'rddWƂȂĂȂꍇǂ݊Js^
                    If Hairetsu.HtchLineSep2(shti, i).ptX = 0 And Hairetsu.HtchLineSep2(shti, i).ptY = 0 Then
                    Else
                        'rĂȂꍇǂ݊Js^
                        ptCnt = ptCnt + 1 'sԍJE^g
                    End If
                Next i
                'ONpEɑΉoCgāAő傫ȒlɂĂ
                If ptCnt > ptMax Then
                    ptMax = ptCnt
                End If
            Next

            'pEɑΉoCg炾߂ĊmۂZbg
            ReDim Preserve Hairetsu.HtchLineSep2(RptNum, ptMax - 1)

            '@3(ԂŉH´ꍇ̍ŌԂ)̒
            If HtchType = HATCHTYPE.三重線 Then
                ' Third-family rows are shifted from the second family, so they sit
                ' 2*TrnsAnglLPtch from the first family; in the example that is y = 200, 500 and
                ' 800.
                For shti = 0 To RptNum
                    If AnglFlg = 0 Then
                        'W
                        Hairetsu.HtchLine3(shti).StPoint.ptX = Hairetsu.HtchLine2(shti).StPoint.ptX
                        Hairetsu.HtchLine3(shti).StPoint.ptY = Hairetsu.HtchLine2(shti).StPoint.ptY + TrnsAnglLPtch
                        Hairetsu.HtchLine3(shti).EnPoint.ptX = Hairetsu.HtchLine2(shti).EnPoint.ptX
                        Hairetsu.HtchLine3(shti).EnPoint.ptY = Hairetsu.HtchLine2(shti).EnPoint.ptY + TrnsAnglLPtch
                    ElseIf AnglFlg = 90 Then
                        Hairetsu.HtchLine3(shti).StPoint.ptX = Hairetsu.HtchLine2(shti).StPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(shti).StPoint.ptY = Hairetsu.HtchLine2(shti).StPoint.ptY
                        Hairetsu.HtchLine3(shti).EnPoint.ptX = Hairetsu.HtchLine2(shti).EnPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(shti).EnPoint.ptY = Hairetsu.HtchLine2(shti).EnPoint.ptY
                    End If

                    'ԂƂoCg̍s
                    DblArr = HtchSepMake(Hairetsu.HtchLine3(shti).StPoint.ptX, Hairetsu.HtchLine3(shti).StPoint.ptY, Hairetsu.HtchLine3(shti).EnPoint.ptX, Hairetsu.HtchLine3(shti).EnPoint.ptY)

                    ptCnt = 0
                    For i = 0 To UBound(DblArr)
                        'pE̊eoCgW
                        Hairetsu.HtchLineSep3(shti, i).ptX = DblArr(i).ptX
                        Hairetsu.HtchLineSep3(shti, i).ptY = DblArr(i).ptY
                        'rddWƂȂĂȂꍇǂ݊Js^
                        If Hairetsu.HtchLineSep3(shti, i).ptX = 0 And Hairetsu.HtchLineSep3(shti, i).ptY = 0 Then
                        Else
                            'rĂȂꍇǂ݊Js^
                            ptCnt = ptCnt + 1 'sԍJE^g
                        End If
                    Next i
                    'ONpEɑΉoCgāAő傫ȒlɂĂ
                    If ptCnt > ptMax Then
                        ptMax = ptCnt
                    End If
                Next

                'pEɑΉoCg炾߂ĊmۂZbg
                ReDim Preserve Hairetsu.HtchLineSep3(RptNum, ptMax - 1)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds hatch lines on both sides of the base line in 2*RptNum+2 rows. Rows 0 to RptNum get
    ''' +TrnsAnglGPtch*shti as in EachSepMake1, and row RptNum+1+shti gets -TrnsAnglGPtch*shti for
    ''' shti 1 to RptNum. Row RptNum+1 is written by neither loop, so its line and points stay as
    ''' the ReDim left them. With RptNum 2 and pitch 300 the rows are offset by 0, +300, +600,
    ''' untouched, -300, -600.
    ''' </summary>
    Public Sub EachSepMake2(ByVal RptNum As Integer, ByVal TrnsAnglGPtch As Double, ByVal TrnsAnglLPtch As Double, ByVal AnglFlg As Integer)
        Dim SlctNum As Integer
        Dim i As Integer
        Dim shti As Integer

        'y~ǒu[NtCʒu
        'RNGԍ
        SlctNum = Hairetsu.stPolylineRng.GetLength(0) - 1
        ' An upper bound of RptNum*2+1 gives RptNum*2+2 rows: RptNum+1 for the positive side, one
        ' at index RptNum+1, and RptNum for the negative side.
        ReDim Hairetsu.HtchLine1(RptNum * 2 + 1)        '񕪊J̉[NW
        ReDim Hairetsu.HtchLine2(RptNum * 2 + 1)        '񕪊J̉[NW
        ReDim Hairetsu.HtchLine3(RptNum * 2 + 1)        '񕪊J̉[NW
        ReDim Hairetsu.HtchLineSep1(RptNum * 2 + 1, SlctNum) '
        ReDim Hairetsu.HtchLineSep2(RptNum * 2 + 1, SlctNum) '
        ReDim Hairetsu.HtchLineSep3(RptNum * 2 + 1, SlctNum) '
        Dim ptMax As Integer
        Dim ptCnt As Integer
        Dim DblArr() As Hairetsu.POINT      'Ԃ|񂩂XeoCg1̔z
        ' The first pass matches EachSepMake1 and fills only rows 0 to RptNum.
        For shti = 0 To RptNum
            If shti = 0 Then
                'ʌŊJnʒuŃ{[Wh

                'W̊čs
                Hairetsu.HtchLine1(shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                Hairetsu.HtchLine1(shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                Hairetsu.HtchLine1(shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                Hairetsu.HtchLine1(shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                'ԂƂoCg̍s
                DblArr = HtchSepMake(Hairetsu.HtchLine1(0).StPoint.ptX, Hairetsu.HtchLine1(0).StPoint.ptY, Hairetsu.HtchLine1(0).EnPoint.ptX, Hairetsu.HtchLine1(0).EnPoint.ptY)

                '--------------------------------------------

                'pE̊eoCgWi[
                'pE̔z
                ptMax = 0
                For i = 0 To UBound(DblArr)
                    'pE̊eoCgW
                    Hairetsu.HtchLineSep1(0, i).ptX = DblArr(i).ptX
                    Hairetsu.HtchLineSep1(0, i).ptY = DblArr(i).ptY
                    'rddWƂȂĂȂꍇǂ݊Js^
                    If Hairetsu.HtchLineSep1(0, i).ptX = 0 And Hairetsu.HtchLineSep1(0, i).ptY = 0 Then
                    Else
                        'rĂȂꍇǂ݊Js^
                        ptMax = ptMax + 1 'sԍJE^g
                    End If
                Next i
            Else
                'hbgɂwI`
                If AnglFlg = 0 Then
                    'W
                    Hairetsu.HtchLine1(shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                    Hairetsu.HtchLine1(shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY + TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                    Hairetsu.HtchLine1(shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY + TrnsAnglGPtch * shti
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine1(shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX + TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                    Hairetsu.HtchLine1(shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX + TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                End If

                'ԂƂoCg̍s
                DblArr = HtchSepMake(Hairetsu.HtchLine1(shti).StPoint.ptX, Hairetsu.HtchLine1(shti).StPoint.ptY, Hairetsu.HtchLine1(shti).EnPoint.ptX, Hairetsu.HtchLine1(shti).EnPoint.ptY)

                ptCnt = 0
                For i = 0 To UBound(DblArr)
                    'pE̊eoCgW
                    Hairetsu.HtchLineSep1(shti, i).ptX = DblArr(i).ptX
                    Hairetsu.HtchLineSep1(shti, i).ptY = DblArr(i).ptY
                    'rddWƂȂĂȂꍇǂ݊Js^
                    If Hairetsu.HtchLineSep1(shti, i).ptX = 0 And Hairetsu.HtchLineSep1(shti, i).ptY = 0 Then
                    Else
                        'rĂȂꍇǂ݊Js^
                        ptCnt = ptCnt + 1 'sԍJE^g
                    End If
                Next i
                'ONpEɑΉoCgāAő傫ȒlɂĂ
                If ptCnt > ptMax Then
                    ptMax = ptCnt
                End If
            End If
        Next


        ' shti 0 is skipped because the unshifted base line is already row 0. The other values
        ' write the negative side starting at index RptNum+2.
        For shti = 0 To RptNum
            If shti <> 0 Then
                'hbgɂwI`
                If AnglFlg = 0 Then
                    'W
                    Hairetsu.HtchLine1(RptNum + 1 + shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX
                    ' The pitch is subtracted here, mirroring the positive rows across the base
                    ' line.
                    Hairetsu.HtchLine1(RptNum + 1 + shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY - TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(RptNum + 1 + shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX
                    Hairetsu.HtchLine1(RptNum + 1 + shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY - TrnsAnglGPtch * shti
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine1(RptNum + 1 + shti).StPoint.ptX = Hairetsu.BaseLine.StPoint.ptX - TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(RptNum + 1 + shti).StPoint.ptY = Hairetsu.BaseLine.StPoint.ptY
                    Hairetsu.HtchLine1(RptNum + 1 + shti).EnPoint.ptX = Hairetsu.BaseLine.EnPoint.ptX - TrnsAnglGPtch * shti
                    Hairetsu.HtchLine1(RptNum + 1 + shti).EnPoint.ptY = Hairetsu.BaseLine.EnPoint.ptY
                End If

                'ԂƂoCg̍s
                DblArr = HtchSepMake(Hairetsu.HtchLine1(RptNum + 1 + shti).StPoint.ptX, Hairetsu.HtchLine1(RptNum + 1 + shti).StPoint.ptY, Hairetsu.HtchLine1(RptNum + 1 + shti).EnPoint.ptX, Hairetsu.HtchLine1(RptNum + 1 + shti).EnPoint.ptY)

                ' ptMax still holds the widest positive row, so the trim after this loop covers
                ' both sides; row RptNum+1 is never counted.
                ptCnt = 0
                For i = 0 To UBound(DblArr)
                    'pE̊eoCgW
                    Hairetsu.HtchLineSep1(RptNum + 1 + shti, i).ptX = DblArr(i).ptX
                    Hairetsu.HtchLineSep1(RptNum + 1 + shti, i).ptY = DblArr(i).ptY
                    'rddWƂȂĂȂꍇǂ݊Js^
                    If Hairetsu.HtchLineSep1(RptNum + 1 + shti, i).ptX = 0 And Hairetsu.HtchLineSep1(RptNum + 1 + shti, i).ptY = 0 Then
                    Else
                        'rĂȂꍇǂ݊Js^
                        ptCnt = ptCnt + 1 'sԍJE^g
                    End If
                Next i
                'ONpEɑΉoCgāAő傫ȒlɂĂ
                If ptCnt > ptMax Then
                    ptMax = ptCnt
                End If
            End If
        Next

        'pEɑΉoCg炾߂ĊmۂZbg
        ReDim Preserve Hairetsu.HtchLineSep1(RptNum * 2 + 1, ptMax - 1)

        '2A3iԁj̒
        If HtchType = HATCHTYPE.二重線 Or HtchType = HATCHTYPE.三重線 Then
            ' This loop runs over every row, including RptNum+1, whose first-family line keeps its
            ' default. The offset is always +TrnsAnglLPtch, even for negative-side rows. For
            ' example, a row at -300 with TrnsAnglLPtch 50 gets its second line at -250, nearer
            ' the base line.
            For shti = 0 To RptNum * 2 + 1
                If AnglFlg = 0 Then
                    'W
                    Hairetsu.HtchLine2(shti).StPoint.ptX = Hairetsu.HtchLine1(shti).StPoint.ptX
                    Hairetsu.HtchLine2(shti).StPoint.ptY = Hairetsu.HtchLine1(shti).StPoint.ptY + TrnsAnglLPtch
                    Hairetsu.HtchLine2(shti).EnPoint.ptX = Hairetsu.HtchLine1(shti).EnPoint.ptX
                    Hairetsu.HtchLine2(shti).EnPoint.ptY = Hairetsu.HtchLine1(shti).EnPoint.ptY + TrnsAnglLPtch
                ElseIf AnglFlg = 90 Then
                    Hairetsu.HtchLine2(shti).StPoint.ptX = Hairetsu.HtchLine1(shti).StPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(shti).StPoint.ptY = Hairetsu.HtchLine1(shti).StPoint.ptY
                    Hairetsu.HtchLine2(shti).EnPoint.ptX = Hairetsu.HtchLine1(shti).EnPoint.ptX + TrnsAnglLPtch
                    Hairetsu.HtchLine2(shti).EnPoint.ptY = Hairetsu.HtchLine1(shti).EnPoint.ptY
                End If

                'ԂƂoCg̍s
                DblArr = HtchSepMake(Hairetsu.HtchLine2(shti).StPoint.ptX, Hairetsu.HtchLine2(shti).StPoint.ptY, Hairetsu.HtchLine2(shti).EnPoint.ptX, Hairetsu.HtchLine2(shti).EnPoint.ptY)

                ptCnt = 0
                For i = 0 To UBound(DblArr)
                    'pE̊eoCgW
                    Hairetsu.HtchLineSep2(shti, i).ptX = DblArr(i).ptX
                    Hairetsu.HtchLineSep2(shti, i).ptY = DblArr(i).ptY
                    'rddWƂȂĂȂꍇǂ݊Js^
                    If Hairetsu.HtchLineSep2(shti, i).ptX = 0 And Hairetsu.HtchLineSep2(shti, i).ptY = 0 Then
                    Else
                        'rĂȂꍇǂ݊Js^
                        ptCnt = ptCnt + 1 'sԍJE^g
                    End If
                Next i
                'ONpEɑΉoCgāAő傫ȒlɂĂ
                If ptCnt > ptMax Then
                    ptMax = ptCnt
                End If
            Next

            'pEɑΉoCg炾߂ĊmۂZbg
            ReDim Preserve Hairetsu.HtchLineSep2(RptNum * 2 + 1, ptMax - 1)

            '@3(ԂŉH´ꍇ̍ŌԂ)̒
            If HtchType = HATCHTYPE.三重線 Then
                ' As with the second family, each third line is shifted again by +TrnsAnglLPtch
                ' from its second line on both sides of the base line.
                For shti = 0 To RptNum * 2 + 1
                    If AnglFlg = 0 Then
                        'W
                        Hairetsu.HtchLine3(shti).StPoint.ptX = Hairetsu.HtchLine2(shti).StPoint.ptX
                        Hairetsu.HtchLine3(shti).StPoint.ptY = Hairetsu.HtchLine2(shti).StPoint.ptY + TrnsAnglLPtch
                        Hairetsu.HtchLine3(shti).EnPoint.ptX = Hairetsu.HtchLine2(shti).EnPoint.ptX
                        Hairetsu.HtchLine3(shti).EnPoint.ptY = Hairetsu.HtchLine2(shti).EnPoint.ptY + TrnsAnglLPtch
                    ElseIf AnglFlg = 90 Then
                        Hairetsu.HtchLine3(shti).StPoint.ptX = Hairetsu.HtchLine2(shti).StPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(shti).StPoint.ptY = Hairetsu.HtchLine2(shti).StPoint.ptY
                        Hairetsu.HtchLine3(shti).EnPoint.ptX = Hairetsu.HtchLine2(shti).EnPoint.ptX + TrnsAnglLPtch
                        Hairetsu.HtchLine3(shti).EnPoint.ptY = Hairetsu.HtchLine2(shti).EnPoint.ptY
                    End If

                    'ԂƂoCg̍s
                    DblArr = HtchSepMake(Hairetsu.HtchLine3(shti).StPoint.ptX, Hairetsu.HtchLine3(shti).StPoint.ptY, Hairetsu.HtchLine3(shti).EnPoint.ptX, Hairetsu.HtchLine3(shti).EnPoint.ptY)

                    ptCnt = 0
                    For i = 0 To UBound(DblArr)
                        'pE̊eoCgW
                        Hairetsu.HtchLineSep3(shti, i).ptX = DblArr(i).ptX
                        Hairetsu.HtchLineSep3(shti, i).ptY = DblArr(i).ptY
                        'rddWƂȂĂȂꍇǂ݊Js^
                        If Hairetsu.HtchLineSep3(shti, i).ptX = 0 And Hairetsu.HtchLineSep3(shti, i).ptY = 0 Then
                        Else
                            'rĂȂꍇǂ݊Js^
                            ptCnt = ptCnt + 1 'sԍJE^g
                        End If
                    Next i
                    'ONpEɑΉoCgāAő傫ȒlɂĂ
                    If ptCnt > ptMax Then
                        ptMax = ptCnt
                    End If
                Next

                'pEɑΉoCg炾߂ĊmۂZbg
                ReDim Preserve Hairetsu.HtchLineSep3(RptNum * 2 + 1, ptMax - 1)
            End If
        End If
    End Sub

    'HƓ̌`̌`󂢂pꍇo[ܲn_̍쐬
    Public Sub RoukaOfstMake(ByVal Num As Integer, ByVal Ts As Integer, ByVal RvrsFlg As Integer, ByVal StPoint As Hairetsu.POINT, ByVal RoomRoukaOfst(,) As Hairetsu.Line, ByVal RoukaKaidanPreLn(,) As Hairetsu.Line, ByVal RoukaKaidanLst(,) As Hairetsu.Line, ByVal KaidanNum As Integer, ByRef HokouRouka() As Hairetsu.Line, ByRef TtlLng As Double)
        'pEExEp̃R[hF
        'H̕ϐ̗Rʍ8ȏĂ


        '------------------------------------------------ו
        Dim EndFlg As Integer
        ' EndFlg records how the walk ended. 0 means the step limit was reached, 1 means the end
        ' point met a RoukaKaidanPreLn start point, 2 means it met a RoukaKaidanPreLn end point,
        ' and 3 means no offset line continued the route.
        Dim JunbanOld As Integer
        Dim i As Integer
        Dim j As Integer
        ' Overwritten by the stair search on each step; after the walk it names the stair column
        ' that was reached when EndFlg is 1 or 2.
        Dim KaidanIdx As Integer
        Dim LnStY As Double
        Dim EndPointX As Double
        Dim LnEnY As Double
        Dim EndPointY As Double
        Dim LnStX As Double
        Dim LnEnX As Double
        ' 0 means no offset line continued from the current point; 1 or 2 tells which end of the
        ' matched line was at the current point.
        Dim MatchFlg As Integer
        ' 1 walks each offset line from its start point to its end point, and 2 walks it from its
        ' end point to its start point. It is copied from RvrsFlg on the first step and never
        ' changes after that. Any other RvrsFlg value matches no line, so the walk stops at once
        ' with EndFlg 3.
        Dim ReverseFlg As Integer
        Dim StepCnt As Integer
        'H }gݗLiอݑ}jo[NXg [ʒu[Êp[
        'HȕψCZbg
        If (Ts + 2) > -1 Then
            ' Walks from StPoint along the offset lines of room Num until it reaches a stair line,
            ' recording each walked segment in HokouRouka and the walked length in TtlLng. The
            ' caller's HokouRouka is replaced, not extended: it gets Ts*2+2 slots, one for each of
            ' the at most Ts*2 steps of the walk and two for the stair lines, and is cut down
            ' only when a stair line is reached.
            ReDim HokouRouka(Ts * 2 + 1)
        Else
            ' Reached only when Ts is -3 or less; the route array then has a single slot.
            ReDim HokouRouka(0)
        End If

        'HnoC[NW Ɓ@@@ @iOsϐ̂Ɂj
        '@StPoint@̒lŏ
        Dim StartPointX As Double
        Dim StartPointY As Double
        ' The cursor moves along the route from here, and the StPoint argument itself is not
        ' changed.
        StartPointX = StPoint.ptX
        StartPointY = StPoint.ptY

        '[NXgnn_
        HokouRouka(0).StPoint.ptX = StartPointX
        ' Slot 0 gets its start here; each later slot gets its start at the top of the step that
        ' fills it.
        HokouRouka(0).StPoint.ptY = StartPointY
        '[NXg̏\ @@@ @ iOsϐ̂Ɂj
        'orEorɕK`ł邩
        EndFlg = 0
        ReverseFlg = 0  '񂵊iߋɋt܂Ԃꍇ
        KaidanIdx = 0   '񂵊iߋɊK̊NԂꍇ
        JunbanOld = -1   '񂵊iߋɊK̊N̒̂ randomize
        'TtlLng
        TtlLng = 0
        '[NW
        'Ė@iNgԂɍċAI@\
        i = 0
        ' StepCnt starts at zero and limits the walk to Ts*2 steps, so a closed chain of offset
        ' lines cannot loop forever. When Ts is zero or less the loop never runs, nothing is
        ' walked and TtlLng stays 0.
        Do While EndFlg = 0 And StepCnt < Ts * 2
            '񂵊iߋ̊Nɏꍇނ
            'H
            If i > 0 Then
                '񂵊iߋ̊Nɏꍇނn_Ƃ
                HokouRouka(i).StPoint.ptX = EndPointX
                ' The next segment starts where the last one ended, so the route is continuous.
                ' Example: start (0,0), RvrsFlg 1, offset lines (0,0)-(3000,0) and
                ' (3000,0)-(3000,4000). Step 1 fills slot 0 with (0,0)-(3000,0) and TtlLng becomes
                ' 3000. Step 2 starts here at (3000,0), fills slot 1 with (3000,0)-(3000,4000) and
                ' raises TtlLng to 7000.
                HokouRouka(i).StPoint.ptY = EndPointY
                'n_̍Őgn_Ɉڂ
                'n_̍ow
                StartPointX = EndPointX
                StartPointY = EndPointY
            ElseIf i = 0 Then
                'ʌڂĂʕύXȂ
                ReverseFlg = RvrsFlg
            End If

            'H񂹉\Ȑ̒u邩AēꏈĂ邩
            MatchFlg = 0
            ' The j values read RoomRoukaOfst columns 0 to Ts, then 1 to Ts again, so room Num
            ' needs Ts+1 columns. The first column that matches wins, and two points count as
            ' equal when both coordinates differ by less than 0.0001.
            For j = 0 To Ts * 2
                '񂷂 H݂
                '񂷂ێ
                If j < Ts Then
                    'H\̈ʒuH̔ԍ ூ񂷉\Ȑ̎n_Ə I_X W
                    LnStX = RoomRoukaOfst(Num, j).StPoint.ptX
                    LnStY = RoomRoukaOfst(Num, j).StPoint.ptY
                    LnEnX = RoomRoukaOfst(Num, j).EnPoint.ptX
                    LnEnY = RoomRoukaOfst(Num, j).EnPoint.ptY
                ElseIf j = Ts Then
                    '񂷂Ȃ̂ŁA@2͏ɑ݂|񂷂ΔϏ\Ȑ܂@ȂςȒȉ\Ȑ ʂ𖳎
                    'H\̈ʒuH̔ԍ ூ񂷉\Ȑ̎n_Ə I_X W
                    LnStX = RoomRoukaOfst(Num, Ts).StPoint.ptX
                    LnStY = RoomRoukaOfst(Num, Ts).StPoint.ptY
                    LnEnX = RoomRoukaOfst(Num, Ts).EnPoint.ptX
                    LnEnY = RoomRoukaOfst(Num, Ts).EnPoint.ptY
                Else
                    '񂷂ԂƂ
                    'H\̈ʒuH̔ԍ ூ񂷉\Ȑ̎n_Ə I_X W
                    LnStX = RoomRoukaOfst(Num, j - Ts).StPoint.ptX
                    LnStY = RoomRoukaOfst(Num, j - Ts).StPoint.ptY
                    LnEnX = RoomRoukaOfst(Num, j - Ts).EnPoint.ptX
                    LnEnY = RoomRoukaOfst(Num, j - Ts).EnPoint.ptY
                End If

                '񂷂q񂻂肠̂LC
                If (ReverseFlg = 1 And Math.Abs(StartPointX - LnStX) < 0.0001) And Math.Abs(StartPointY - LnStY) < 0.0001 Then
                    '񂷕unItJn_vIK񂷌OoȂI ݂Ȃ
                    'ݓ [ʒuo[ [ʒu[Êp[ Mɂ
                    EndPointX = LnEnX
                    ' Each match fills HokouRouka(i) and advances i.
                    EndPointY = LnEnY
                    ' With ReverseFlg 1 the matched line's start point is at the cursor, so the
                    ' segment is recorded as walked to that line's end point.
                    HokouRouka(i).EnPoint.ptX = LnEnX
                    HokouRouka(i).EnPoint.ptY = LnEnY
                    ReverseFlg = 1   '񂵊iߋɋt܂Ԃݏ
                    i = i + 1
                    MatchFlg = 1
                    Exit For '[vI
                ElseIf (ReverseFlg = 2 And Math.Abs(StartPointX - LnEnX) < 0.0001) And Math.Abs(StartPointY - LnEnY) < 0.0001 Then
                    '񂷕upItJn_vIK񂷌OoȂI ݂Ȃ
                    'ݓ [ʒuo[ [ʒu[Êp[ Mɂ
                    EndPointX = LnStX
                    EndPointY = LnStY
                    ' With ReverseFlg 2 the matched line's end point is at the cursor, so the
                    ' segment is recorded backwards, ending at that line's start point.
                    HokouRouka(i).EnPoint.ptX = LnStX
                    HokouRouka(i).EnPoint.ptY = LnStY
                    ReverseFlg = 2   '񂵊iߋɋt܂Ԃݏ
                    i = i + 1
                    MatchFlg = 2
                    Exit For '[vI
                End If
            Next

            '񂷈ڑ񂷗]o[NXgCK v񂷌
            '
            'H߂Ă񂹂i蒷񂷌[ vڋ߂Ƀ[vĂ܂ꍇ̒pꍇp
            TtlLng = TtlLng + Math.Sqrt((StartPointX - EndPointX) ^ 2 + (StartPointY - EndPointY) ^ 2) 'ힹ߂Ă񂹂i蒷
            ' The line above adds the length of the segment just walked; for example, (0,0) to
            ' (3000,4000) adds 5000. After the first step a failed search adds zero, because
            ' StartPointX/Y already equal EndPointX/Y. With no match EndFlg becomes 3 and the
            ' route ends without a stair line.
            If MatchFlg > 0 Then  '񂷂ꍇ

                '񂷂߃[vI@ ni蒷񂷌j
                For KaidanIdx = 0 To KaidanNum
                    '߂Ă񂹂Ȃ牺K̉񂷂Kׂ̈ YflȏIDs
                    '߂Ă񂹂Ȃ牺K̉񂷂Kׂ̈ Xflȏ[vI
                    If Math.Abs(EndPointX - RoukaKaidanPreLn(Num, KaidanIdx).StPoint.ptX) < 0.0001 And Math.Abs(EndPointY - RoukaKaidanPreLn(Num, KaidanIdx).StPoint.ptY) < 0.0001 Then
                        '߂Ă񂹂Ȃ牺K̉񂷂Kׂ̈ YflȏIDs
                        EndFlg = 1
                        ' Exit For leaves KaidanIdx on the matched stair. Without a match the loop
                        ' leaves it at KaidanNum+1, so it is used as an index after the loop only
                        ' when EndFlg is 1 or 2. RoukaKaidanPreLn needs KaidanNum+1 columns for
                        ' room Num.
                        Exit For
                    ElseIf Math.Abs(EndPointX - RoukaKaidanPreLn(Num, KaidanIdx).EnPoint.ptX) < 0.0001 And Math.Abs(EndPointY - RoukaKaidanPreLn(Num, KaidanIdx).EnPoint.ptY) < 0.0001 Then
                        '߂Ă񂹂Ȃ牺K̉񂷂Kׂ̈ Xflȏ[vI
                        EndFlg = 2
                        ' For each stair the start point is tested before the end point, and the
                        ' lowest stair index that matches either way ends the search.
                        Exit For
                    End If
                Next
            Else
                '[NCJn_Ĉʒuv[vI
                EndFlg = 3
            End If

            ' Counted after the stair check, so a route that reaches a stair on its last allowed
            ' step still ends with EndFlg 1 or 2.
            StepCnt = StepCnt + 1
        Loop

        '2j񂹂ԂƂ
        'Ofilģ
        If EndFlg = 1 Then
            '߂Ă񂹂Ȃ牺K̉񂷂Kׂ̈ YflȏIDs
            HokouRouka(i).StPoint.ptX = RoukaKaidanLst(Num, KaidanIdx).EnPoint.ptX
            ' Slot i has had no start point yet, because the loop ended before its next step. Both
            ' ends come from the RoukaKaidanLst line, reversed, and its length is not added to
            ' TtlLng. Continuing the example: if RoukaKaidanPreLn(Num,k) starts at (3000,4000),
            ' slot 2 holds RoukaKaidanLst(Num,k) from end to start and the array keeps 3 slots.
            HokouRouka(i).StPoint.ptY = RoukaKaidanLst(Num, KaidanIdx).EnPoint.ptY
            HokouRouka(i).EnPoint.ptX = RoukaKaidanLst(Num, KaidanIdx).StPoint.ptX
            HokouRouka(i).EnPoint.ptY = RoukaKaidanLst(Num, KaidanIdx).StPoint.ptY
            '߂ۂ̃[NXg񂷕KLiꍇLiɁj
            ReDim Preserve HokouRouka(i)
        ElseIf EndFlg = 2 Then
            '߂Ă񂹂Ȃ牺K̉񂷂Kׂ̈ Xflȏ[vI
            'ߎ񂵂Ƃi ... ...m̉񂵒ǉ܂iȊ̉񂵓ƂȂ犮NԂĂ܂
            HokouRouka(i).StPoint.ptX = RoukaKaidanPreLn(Num, KaidanIdx).EnPoint.ptX
            ' Reaching a PreLn end appends that PreLn reversed, then the RoukaKaidanLst line
            ' reversed, and only the PreLn length is added to TtlLng. When the walk stops with
            ' EndFlg 0 or 3, HokouRouka keeps all Ts*2+2 slots, and the unused ones stay at their
            ' defaults.
            HokouRouka(i).StPoint.ptY = RoukaKaidanPreLn(Num, KaidanIdx).EnPoint.ptY
            HokouRouka(i).EnPoint.ptX = RoukaKaidanPreLn(Num, KaidanIdx).StPoint.ptX
            HokouRouka(i).EnPoint.ptY = RoukaKaidanPreLn(Num, KaidanIdx).StPoint.ptY
            'Kɗs̕ǉ
            HokouRouka(i + 1).StPoint.ptX = RoukaKaidanLst(Num, KaidanIdx).EnPoint.ptX
            ' After at most Ts*2 matches, i is at most Ts*2, so i+1 still fits in the Ts*2+2 slots
            ' allocated at the start.
            HokouRouka(i + 1).StPoint.ptY = RoukaKaidanLst(Num, KaidanIdx).EnPoint.ptY
            HokouRouka(i + 1).EnPoint.ptX = RoukaKaidanLst(Num, KaidanIdx).StPoint.ptX
            HokouRouka(i + 1).EnPoint.ptY = RoukaKaidanLst(Num, KaidanIdx).StPoint.ptY

            '߂ۂ̃[NXg񂷕KLiꍇLiɁj
            ReDim Preserve HokouRouka(i + 1)
            '߂Ă񂹂Ȃ牺K̉񂷂Kׂ̈ Xflȏ[vI
            '߂ۂ̃[NXg񂷕KLiꍇLiɁj
            'sԂɉ񂰂̒Ԃǉ
            TtlLng = TtlLng + Math.Sqrt((RoukaKaidanPreLn(Num, KaidanIdx).EnPoint.ptX - RoukaKaidanPreLn(Num, KaidanIdx).StPoint.ptX) ^ 2 + (RoukaKaidanPreLn(Num, KaidanIdx).EnPoint.ptY - RoukaKaidanPreLn(Num, KaidanIdx).StPoint.ptY) ^ 2)
        End If
    End Sub

End Class

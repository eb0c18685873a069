''' <summary>
''' Decides, after each solve, whether a solid should dissolve or precipitate, working on shared row
''' blocks counted by Nn(1) to Nn(6) and on the matrices a and B. solidx runs the steps in a fixed
''' order: AmountofSolids solves amounts and component activities for the Nn(3) and Nn(4) rows,
''' satur scores the Nn(5) and Nn(6) rows, dissolve handles a negative Nn(4) amount, and precipit
''' runs only if nothing dissolved. Rows move between the Nn(4) and Nn(5) blocks through exrow plus
''' a change in the counts, and the shared Action string records the outcome. iap writes saturation
''' indices for minerals read from the Sdabase file.
''' </summary>
Module modSolidx
    ''' <summary>
    ''' Per-row score from satur: the row's log saturation divided by its summed reaction
    ''' coefficients, indexed by matrix row.
    ''' </summary>
    Private mSeleckt() As Double

    Public Sub solidx()

        Dim conconly As String
        Dim j As Integer
        ' Default outcome unless dissolve or precipit replaces it.
        Action = "finished"
        ' Erased so that satur's ReDim Preserve builds a fresh zeroed array sized to the current
        ' block counts.
        Erase mSeleckt

        ' AmountofSolids is needed only when the Nn(3) or Nn(4) block has rows; passing "n" also
        ' makes it update T and Gk.
        j = Nn(3) + Nn(4)
        If j <> 0 Then
            conconly = "n"
            AmountofSolids(conconly)
        End If

        satur()

        dissolve()

        ' A dissolution ends the call, so no solid is added in the same call.
        If Action = "dissolved" Then Exit Sub

        precipit()
    End Sub

    Public Sub iap()
        Dim pp As Double, idc As Single
        Dim xckpp As Single, xcksum As Single, lsiab As Single
        Dim i As Integer, j As Integer
        Dim Cx(12) As Single
        Dim LIAP As Single
        Dim iaps(20) As Integer, nter2(12) As Integer, k As Integer
        Dim iapde As String, iapss As String
        Dim iap_n As Integer
        Dim iap_x As Integer
        Dim lsiat As Single
        Dim nter As Integer, Namn00 As String
        Dim aqslope As Single, aqslop As Double
        Dim dh As Single, jj As Short
        Dim iadynam As String, iapsum As Double
        Dim iadxxx As Integer, lsi As Double
        Dim aqpcoef(20) As Double, aqncoef(20) As Double, aqlc(20) As Double
        Dim logk1(20) As Double, logk2(20) As Double, logk3(20) As Double, logk4(20) As Double

        ' Kkthr = 2 turns the report off entirely.
        If Kkthr = 2 Then Exit Sub
        Array.Clear(Cx, 0, Cx.Length)
        Array.Clear(nter2, 0, nter2.Length)
        ' File 7 is rewound and its first item is skipped; each following record has nine fields,
        ' and a record whose first field is 0 ends the list and rewinds the file again.
        k = 1
        Seek(7, 1)
        Input(7, iapde)
        Do
            Input(7, iaps(k))
            Input(7, iapde)
            Input(7, aqpcoef(k))
            Input(7, aqncoef(k))
            Input(7, aqlc(k))
            Input(7, logk1(k))
            Input(7, logk2(k))
            Input(7, logk3(k))
            Input(7, logk4(k))
            ' The terminating record is read in full, but k does not advance past it, so iap_n
            ' counts only the real records.
            If iaps(k) = 0 Then
                Seek(7, 1)
                Exit Do
            End If
            k = k + 1

        Loop
        iap_n = k - 1
        iap_x = 0
        If Detout = 0 Then
            WriteLine(6, "Part 6 of output file")
            If State = "both" Then
                WriteLine(6, "Saturation indices and stoichiometry of all minerals")
            ElseIf State = "over" Then
                WriteLine(6, "Saturation indices and stoichiometry of all supersaturated minerals")
            ElseIf State = "under" Then
                WriteLine(6, "Saturation indices and stoichiometry of all undersaturated minerals")
            End If
            WriteLine(6, "ID", "Name", "log IAP", "Sat. Index", "No. of components in mineral", "Stoichiometry on line below")
        End If
        FileOpen(4, Sdabase, OpenMode.Input)
        ' Each Sdabase record holds an id, a name, two log K terms, six values read but unused, jj
        ' pairs of coefficient and component id, and three trailing fields; an id of 0 ends the
        ' file and the procedure.
        Do
            Input(4, nter)
            If nter = 0 Then
                FileClose(4)
                Exit Sub
            End If

            ' Cleared per mineral so that a mineral with fewer components does not print the
            ' previous one's leftovers among the eight printed pairs.
            Array.Clear(Cx, 0, Cx.Length)
            Array.Clear(nter2, 0, nter2.Length)
            Input(4, Namn00)
            Input(4, aqslope)
            Input(4, aqslop)
            Input(4, xckpp)
            Input(4, xcksum)
            Input(4, lsiat)
            Input(4, dh)
            Input(4, lsiab)
            Input(4, idc)
            Input(4, jj)
            For i = 1 To jj
                Input(4, Cx(i))
                Input(4, nter2(i))
            Next

            Input(4, LIAP)
            Input(4, iapde)
            Input(4, iapss)
            iadynam = Nothing
            iapsum = 0.0R
            ' log IAP is the coefficient-weighted sum of component log activities Gx; for example
            ' 1×(-3.2) + 2×(-4.1) = -11.4.
            For j = 1 To jj
                iadxx(nter2(j))
                iadxxx = Iadx
                If iadxxx = 0 Then
                    ' A component that iadxx cannot place (Iadx = 0) skips the whole mineral,
                    ' which is then neither computed nor printed.
                    GoTo 160
                End If
                iapsum = iapsum + Cx(j) * Gx(iadxxx)
            Next
            If Kount <> 0 Then
                For j = 1 To Kount
                    If Idydum(j) = nter Then
                        iadynam = "**"
                    End If
                Next
            End If
            ' The default term is linear in Vh; a matching file-7 record replaces it with the
            ' temperature expression in Tempk.
            pp = aqslop - aqslope * Vh
            For j = 1 To iap_n
                If iaps(j) = nter Then
                    pp = aqpcoef(j) + aqncoef(j) * Tempk + aqlc(j) / Tempk + logk1(j) * Log10(CDbl(Tempk)) + logk2(j) * Tempk * Tempk + logk3(j) / (Tempk * Tempk) + logk4(j) / System.Math.Sqrt(Tempk)
                    Exit For
                End If
            Next
            ' For example, log IAP -11.4 with pp 10.9 gives a saturation index of -0.5.
            lsi = iapsum + pp
            ' The empty branches act as filters: "over" drops undersaturated minerals, "under"
            ' drops supersaturated ones, and every mode drops values outside Minsatval to
            ' Maxsatval.
            If State = "over" And lsi < 0.0R Then
            ElseIf State = "under" And lsi > 0.0R Then
            ElseIf lsi < Minsatval Or lsi > Maxsatval Then
            Else
                If Detout = 0 Then
                    WriteLine(6, nter, Namn00, iapsum, lsi, jj)
                    ' Only the first eight coefficient/id pairs are printed, although up to twelve
                    ' can be stored.
                    WriteLine(6, Cx(1), nter2(1), Cx(2), nter2(2), Cx(3), nter2(3), Cx(4), nter2(4), Cx(5), nter2(5), Cx(6), nter2(6), Cx(7), nter2(7), Cx(8), nter2(8))
                End If
            End If
160:
        Loop
    End Sub

    Public Function Log10(ByRef X As Double) As Double
        ' Uses the natural-log ratio, so zero gives negative infinity and a negative input gives
        ' NaN.
        Log10 = System.Math.Log(X) / System.Math.Log(10.0R)
    End Function

    Public Sub satur()
        Dim k As Short, xci As Double, sumreac As Double, j1 As Integer

        ' Only the Nn(5) and Nn(6) rows, which follow the first four blocks, are scored.
        If Nn(5) + Nn(6) = 0 Then Exit Sub
        Dim lyi As Integer
        lyi = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        Dim nqx As Integer
        nqx = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        ReDim Preserve mSeleckt(nqx)
        For k = lyi To nqx
            ' Log saturation of row k: Gk(k) plus the a-weighted sum of the component Gx values.
            xci = Gk(k)
            sumreac = 0.0R
            For j1 = 1 To Nnn
                xci = xci + a(k, j1) * Gx(j1)
                ' Components with Idx = 2 are left out of the normaliser.
                If Idx(j1) <> 2 Then sumreac = sumreac + System.Math.Abs(a(k, j1))
            Next
            Gc(k) = xci
            ' A value with magnitude 38 or more leaves C at 0 instead of evaluating 10^xci.
            If System.Math.Abs(xci) < 38.0R Then
                C(k) = 10.0R ^ xci
            Else
                C(k) = 0.0R
            End If
            ' Dividing by the total absolute coefficient puts minerals of different formula size
            ' on a per-unit scale; for example, xci = 0.6 with coefficients 1 and -2 gives 0.2. A
            ' zero sum keeps the raw Gc.
            If sumreac <= 1.0E-310 Then
                mSeleckt(k) = Gc(k)
            Else
                mSeleckt(k) = Gc(k) / sumreac
            End If
        Next

    End Sub

    Public Sub dissolve()
        Dim i As Short, xmin As Double
        Dim ishi As Integer, ilo As Integer
        Dim j3 As Integer

        If Nn(4) = 0 Then Exit Sub
        Imin = 0
        ' Because the minimum starts at 0, only a negative amount selects a solid; with no
        ' negative amount, Imin stays 0 and nothing changes.
        xmin = 0.0R
        ishi = Nn(1) + Nn(2) + Nn(3) + 1
        ilo = Nn(1) + Nn(2) + Nn(3) + Nn(4)
        For i = ishi To ilo
            If C(i) < xmin Then
                xmin = C(i)
                Imin = i
            End If
        Next i
        If Imin = 0 Then Exit Sub

        ' The current state is written out once before the change, and iap then lists
        ' supersaturated minerals; State stays "over" afterwards.
        If (Iprint = 2 Or Iprint = 0) And K1 = 0 Then
            Call outcmp()
            Lastime = "n"
            Dontprintspecies = True
            Call outspc()
            Dontprintspecies = False
            Call outpc()
            State = "over"
            Call iap()
        End If
        If Detout = 0 Then WriteLine(6, "Iterations= ", Iter, "Solid ", Namn(Imin), " dissolves")

        ' exrow receives the chosen row and the last Nn(4) row, and the label below reads
        ' Namn(ilo), so it expects the dissolving solid there once the counts shift.
        Call exrow(Imin, ilo)

        Nn(5) = Nn(5) + 1
        Nn(4) = Nn(4) - 1
        j3 = ilo
        frmMain.DefInstance.lblWork.Text = "The mineral " & Namn(ilo) & " has dissolved!"
        frmMain.DefInstance.lblWork.Refresh()
        Action = "dissolved"
    End Sub

    Public Sub precipit()
        Dim cck As Double
        Dim mindum() As Integer
        Dim prv As String
        Dim prv2 As String
        Dim X0 As Short, nncs As Short
        Dim nnc As Integer, j1v As Integer
        Dim ishi As Integer, iclean As Short, icount As Short
        Dim id2 As Integer, ivcon As Integer
        Dim j As Short, j1 As Integer, j2 As Integer, j3stor As Integer
        Dim ivc As Integer, maxpass As Short, ispass As Short
        ReDim mindum(24)

        ' Netgain counts the solids added across the passes of this call.
        Netgain = 0
        maxpass = 0
        j1v = 0
        ispass = 1
Precn:
        ' Each pass picks the Nn(5) candidate with the largest positive score; zero scores count
        ' toward nncs but can never be chosen, because cck starts at 0.
        cck = 0.0R
        nncs = 0
        ivcon = 0
        ishi = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        nnc = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
        For X0 = ishi To nnc
            If mSeleckt(X0) < 0.0R Then GoTo 431
            nncs = nncs + 1
            If mSeleckt(X0) > cck Then
                cck = mSeleckt(X0)
                ivcon = X0
            End If
431:    Next
        If ivcon = 0 Then Exit Sub

        maxpass = maxpass + 1
        Netgain = Netgain + 1
        ' Output is written on the first pass only.
        If ispass = 1 AndAlso ((Iprint = 2 Or Iprint = 0) And K1 = 0) Then
            Call outcmp()
            Lastime = "n"
            Dontprintspecies = True
            Call outspc()
            Dontprintspecies = False
            Call outpc()
            State = "over"
            Call iap()
            ispass = ispass + 1
        End If
        ' The id is kept because rows move; later positions are found again through iadyy(ivc).
        ivc = Idy(ivcon)
        Call exrow(ivcon, ishi)
        ' The score of the row now at ivcon moves with it, keeping mSeleckt aligned with the rows
        ' for the next pass.
        mSeleckt(ivcon) = mSeleckt(ishi)
        Nn(4) = Nn(4) + 1
        Nn(5) = Nn(5) - 1

        ' phasechk tests whether the enlarged Nn(4) block can still be pivoted; "y" means it
        ' cannot, and the addition is undone.
        Call phasechk(prv)
        If prv = "y" Then
            Nn(4) = Nn(4) - 1
            Nn(5) = Nn(5) + 1
            ' Counts and row order are restored, and dissolv2 then removes a buffering solid to
            ' make room.
            Call exrow(ivcon, ishi)
            Call iadyy(ivc)
            ivcon = Iady
            Call dissolv2(ivcon)
            ' If dissolv2 excluded the candidate instead, Action is not "dissolved" and the call
            ' ends without a precipitation.
            If Action <> "dissolved" Then Exit Sub
            ' Rows may have moved inside dissolv2, so the block start and the candidate's row are
            ' recomputed before it is added again.
            ishi = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
            Call iadyy(ivc)
            ivcon = Iady
            Call exrow(ivcon, ishi)
            Nn(4) = Nn(4) + 1
            Nn(5) = Nn(5) - 1
            Call iadyy(ivc)
            ivcon = Iady
            If Detout = 0 Then WriteLine(6, "Iterations= ", Iter, "Solid: ", Namn(ivcon), "precipitates")
            j3stor = ivcon
            Action = "replaced"
            ' One solid left and one entered, so this pass adds nothing to the net gain.
            Netgain = Netgain - 1
            Exit Sub
        End If

        'Do Cleanup Stuff

        Call iadyy(ivc)
        ivcon = Iady
        ' Collects the ids of the new solid's components that are not in Idxopen; j1v and mindum
        ' are not reset, so a second pass extends the first pass's list.
        For j1 = 1 To Nnn
            prv2 = "n"
            If System.Math.Abs(a(ivcon, j1)) <= 1.0E-39! Then GoTo 115
            For j = 1 To Nopen
                If Idx(j1) = Idxopen(j) Then prv2 = "y"
            Next
            If prv2 = "n" Then
                j1v = j1v + 1
                mindum(j1v) = Idx(j1)
            End If
115:    Next j1
        j2 = ishi + 1
        iclean = 0
        icount = 0
        id2 = nnc + Nn(6)
        ' Truncates the scores to the Nn(5) block, dropping the Nn(6) rows.
        ReDim Preserve mSeleckt(nnc)
        ' Each remaining candidate after the new solid that shares any collected component gets
        ' score 0, so the next pass cannot choose it.
        For X0 = j2 To nnc
            If mSeleckt(X0) < 0.0R Then GoTo 75
            icount = icount + 1
            prv2 = "n"
            For j1 = 1 To Nnn
                If System.Math.Abs(a(X0, j1)) <= 1.0E-39! Then GoTo 165
                For j = 1 To j1v
                    If Idx(j1) = mindum(j) Then prv2 = "y"
                Next j
165:        Next j1
            If prv2 = "y" Then
                mSeleckt(X0) = 0.0R
                iclean = iclean + 1
            End If
75:     Next X0
        For j1 = 1 To Nnn
            If Tdissolved(j1) = "t" Or Tdissolved(j1) = "y" Then
                ' A flagged component that the new solid contains gets its total recomputed from
                ' the first two blocks.
                If B(ivcon, j1) > 0.0! Then Call CalculateNewT(j1)
            End If
        Next j1
        nncs = icount - iclean
        If Detout = 0 Then WriteLine(6, "Iterations= ", Iter, "Solid: ", Namn(ivcon), "precipitates")
        j3stor = ivcon
        frmMain.DefInstance.lblWork.Text = "The mineral " & Namn(ivcon) & " has precipitated!"
        frmMain.DefInstance.lblWork.Refresh()
        Action = "precipitated"

        ' At most two solids are added per call, and a second pass runs only when more than two
        ' eligible candidates remain.
        If nncs <= 2 Or maxpass >= 2 Then Exit Sub
        GoTo Precn
    End Sub

    Public Sub phasechk(ByRef prv As String)
        '                                      checks if end of pivoting
        '                                      might cause problems
        Dim j0 As Integer, j As Integer
        Dim ix1 As Integer, j1 As Short, jr As Integer, js As Integer
        Dim jt As Integer, ix3 As Integer
        Dim nn4 As Integer, jj As Integer
        Dim ivto As Integer, ivtoo As Integer
        Dim atst(,) As Double
        nn4 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        ' Elimination runs on a copy, so a itself is not changed.
        ReDim atst(nn4, Nnn)
        For j1 = 1 To nn4
            For j = 1 To Nnn
                atst(j1, j) = a(j1, j)
            Next j
        Next j1
        jr = Nn(3) + Nn(4)
        ' If both blocks are empty, prv is returned unchanged.
        If jr = 0 Then Exit Sub
        j0 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        jj = Nnn + 1
        prv = "n"
        ' Rows are taken from the last Nn(4) row upward, each paired with a shrinking last column
        ' jj, as in a back-elimination of the solid block.
        For js = 1 To jr
            j0 = j0 - 1
            jj = jj - 1
            For jt = 1 To jj
                ix1 = jj - (jt - 1)
                ' Searches columns jj down to 1 for a pivot above 1e-3; a row with none makes prv
                ' "y".
                If System.Math.Abs(atst(j0, ix1)) > 1.0E-03 Then GoTo 415
            Next jt
            prv = "y"
            Exit Sub
415:        ix3 = jj - (jt - 1)
            Call excolck(ix3, jj, atst)
            ivtoo = jj - 1
            ivto = j0 - 1
            For j1 = 1 To ivto
                For jt = 1 To ivtoo
                    If System.Math.Abs(atst(j0, jt)) > 1.0E-39! And System.Math.Abs(atst(j1, jj)) > 1.0E-39! Then
                        ' Clears column jj from every earlier row. For example, pivot values 4 at
                        ' jt and 2 at jj turn a row holding 5 and 3 into 5 - 4·3/2 = -1. Column jj
                        ' itself is skipped, because later rows search only up to jj-1.
                        atst(j1, jt) = atst(j1, jt) - atst(j0, jt) * atst(j1, jj) / atst(j0, jj)
                    End If
                Next jt
            Next j1
        Next js
    End Sub

    Public Sub excolck(ByRef j0 As Integer, ByRef jj As Integer, ByRef atst As Double(,))
        '                              exchanges elements in two columns using ByRef
        Dim pcl As Double
        Dim jt As Integer
        Dim nn4 As Short
        ' Swaps across all rows of the six blocks, so atst needs at least that many rows.
        nn4 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        For jt = 1 To nn4
            pcl = atst(jt, j0)
            atst(jt, j0) = atst(jt, jj)
            atst(jt, jj) = pcl
        Next jt
    End Sub

    Public Sub dissolv2(ByRef imaxx As Integer)
        Dim ssssi(24) As Double, itt As Short
        Dim nno As Integer, nnyc As Integer
        Dim iash As Integer
        Dim iaso As Short
        Dim iasp(24) As Integer, iasq(24) As Integer, bufferid(24) As Integer
        Dim i As Integer
        Dim m As Integer, iz As Integer
        Dim mmm As String
        Dim nz As Integer, xtord As Double, iashi As Integer
        Dim j2q As Integer
        Dim nl As Integer
        Dim nl2 As Integer
        Dim iss As Single, iss2 As Single
        Dim j2j As Integer
        Dim im2 As Integer
        Dim totsat(24) As Double
        itt = 0
        iashi = 0
        For i = 1 To Nnn
            ' Gathers the ids of the solid's components with a coefficient above 1e-3, ignoring
            ' Idx = 2.
            If System.Math.Abs(a(imaxx, i)) > 1.0E-03 And Idx(i) <> 2 Then
                itt = itt + 1
                iasp(itt) = Idx(i)
            End If
        Next i

        nno = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        nnyc = nno + Nn(5) - 1
        '        `````````````````````````````````````````````````````````````````````````find minerals that can buffer the
        '        `````````````````````````````````````````````````````````````````````````solid being dissolved
        i = 0
        For j2q = 1 To itt
            If iasp(j2q) <> 0 Then
                i = i + 1
                iasq(i) = iasp(j2q)
            End If
        Next j2q
        nl2 = i
        Array.Clear(bufferid, 0, bufferid.Length)
        Imin = 0
        xtord = 0.0R
        nz = 0
        ' For each component, takes the first Idepend entry whose column 2 matches it and whose
        ' column 3 is 4, and stores that entry's id and current amount C as a buffer candidate.
        For j2q = 1 To nl2
            For i = 1 To Nxf
                If Idepend(i, 2) = iasq(j2q) And Idepend(i, 3) = 4 Then
                    Call iadyy(Idepend(i, 1))
                    nz = nz + 1
                    ssssi(nz) = C(Iady)
                    bufferid(nz) = Idepend(i, 1)
                    GoTo 105
                End If
            Next i
105:    Next j2q
        nl = nz
        If nl = 0 Then
            For j2q = 1 To nl2
                ' Integer division by 10 matches ids that differ only in the last digit, so 1231
                ' and 1234 both give 123; the first such entry is used directly.
                iss = iasq(j2q) \ 10
                For i = 1 To Nxf
                    iss2 = Idepend(i, 2) \ 10
                    If iss2 = iss And Idepend(i, 3) = 4 Then
                        Call iadyy(Idepend(i, 1))
                        Imin = Iady
                        GoTo 2550
                    End If
                Next i
            Next j2q
            ' With no buffer at all, the solid is recorded in the exclusion list with code 2 and
            ' excluded, and Action is left unset.
            If Imin = 0 Then
                Iflag = 2
                Nexclude = Nexclude + 1
                Newexcl(Nexclude) = Namn(imaxx)
                Iexcode(Nexclude) = Iflag
                Call exclude(imaxx, iashi)
                Exit Sub
            End If

        ElseIf nl = 1 Then
            Call iadyy(bufferid(1))
            Imin = Iady
        ElseIf nl >= 2 Then
            ' Each buffer scores its amount times the sum of its positive coefficients over
            ' components that are neither open nor Idx = 2, and the smallest score wins, with ties
            ' going to the earlier buffer. For example, 0.01 with coefficients 1 and 2 scores 0.03
            ' and beats 0.02 with coefficient 3, which scores 0.06.
            For nz = 1 To nl
                totsat(nz) = 0.0R

                Call iadyy(bufferid(nz))
                j2j = Iady
                For m = 1 To Nnn
                    mmm = "n"
                    For iz = 1 To Nopen
                        If Idx(m) = Idxopen(iz) Then mmm = "y"
                    Next iz
                    If Idx(m) = 2 Then mmm = "y"

                    If mmm = "n" And a(j2j, m) > 0.0! Then
                        totsat(nz) = totsat(nz) + a(j2j, m) * ssssi(nz)
                    End If
                Next m
            Next
            xtord = totsat(1)
            Call iadyy(bufferid(1))
            If Iady <> 0 Then Imin = Iady
            For nz = 1 To nl
                If totsat(nz) < xtord Then
                    xtord = totsat(nz)
                    Call iadyy(bufferid(nz))
                    Imin = Iady
                End If
            Next
        End If
2550:   If Detout = 0 Then WriteLine(6, "Iterations= ", Iter, "Solid ", Namn(Imin), "dissolves by dissolution rule 2.")

        im2 = Imin
        ' Marks the switcher call as coming from here; cleared right after.
        Sentfromprocedure = "dissolv2"
        iash = 0
        iaso = 0
        Call switcher(im2, iash, iaso)
        Action = "dissolved"
        Sentfromprocedure = Nothing
    End Sub

    Public Sub AmountofSolids(ByRef conconly As String)

        Dim h(), ch1, sor As Double
        Dim i, k, l0, j0, k0 As Integer
        Dim j As Short
        Dim cctr As Double
        Dim nv As String
        Dim ip As Integer, jp As Short
        Dim ncx As Integer
        Dim isw As Integer

        '---------------convert to simultaneous equations for solids----------
        Dim ncr As Integer

        ' Each solid row is paired with one of the last ncr columns, the first with column Nnn -
        ' ncr + 1.
        ncr = Nn(3) + Nn(4)

        ReDim h(Nnn)
        l0 = Nn(1) + Nn(2)
        j0 = Nnn - ncr + 1
        ReDim h(Nnn)
        ' h holds each paired column's mass-balance residual: -T plus what the first two blocks
        ' already carry through B·C.
        For i = j0 To Nnn
            h(i) = -T(i)
            For j = 1 To l0
                h(i) = h(i) + B(j, i) * C(j)
            Next j
        Next i

        k = Nn(1) + Nn(2) + 1
        j0 = Nnn - ncr + 1
        For k0 = 1 To ncr
            ' For an Aqflag row, the previous C and Gc are saved, so the computed amount only
            ' feeds the residual and is then restored.
            If Aqflag(k) > 0.0R Then
                ch1 = C(k)
                sor = Gc(k)
            End If
            ' Sets the amount so that the column's residual becomes zero; for example, T = 0.5
            ' with 0.3 carried gives h = -0.2, and with B = 1 the amount is 0.2.
            C(k) = -h(j0) / B(k, j0)
            nv = Namn(k)
            isw = Idx(j0)
            If System.Math.Abs(C(k)) <= 1.0E-310 Then
                Gc(k) = 0.0R
            Else
                Gc(k) = Log10(System.Math.Abs(C(k)))
            End If
            ' This and the later residuals now include this solid, so each later solid sees only
            ' what is left.
            For jp = j0 To Nnn
                h(jp) = h(jp) + B(k, jp) * C(k)
            Next jp
            ip = j0 - 1
            ncx = k - 1
            If Aqflag(k) > 0.0R Then
                C(k) = ch1
                Gc(k) = sor
            End If
            ' Gx of the paired column is set so that Gk(k) plus the row's a-weighted sum is
            ' exactly 0; this is skipped for component 330 when Chargeoption is on.
            cctr = Gk(k)
            For i = 1 To ip
                cctr = cctr + a(k, i) * Gx(i)
            Next i
            If Idx(j0) = 330 And Chargeoption = True Then
            Else
                Gx(j0) = -cctr / a(k, j0)
                X(j0) = 10.0R ^ Gx(j0)
            End If
            ' Eliminates column j0 from the earlier rows of B and a, and rounds entries below 1e-3
            ' to 0.
            For jp = 1 To ncx
                For i = 1 To ip
                    If System.Math.Abs(B(k, i)) > 0.0! And System.Math.Abs(B(jp, j0)) > 0.0! Then
                        B(jp, i) = B(jp, i) + B(k, i) * B(jp, j0) / B(k, j0)
                    End If
                    If System.Math.Abs(a(k, i)) > 1.0E-39! And System.Math.Abs(a(jp, j0)) > 1.0E-39! Then
                        a(jp, i) = a(jp, i) + a(k, i) * a(jp, j0) / a(k, j0)
                    End If
                    If System.Math.Abs(B(jp, i)) < 1.0E-03 Then B(jp, i) = 0.0!
                    If System.Math.Abs(a(jp, i)) < 1.0E-03 Then a(jp, i) = 0.0!
                Next i
            Next jp
            ' With "n", the totals T and the constants Gk are reduced in step with the matrices.
            If conconly = "n" Then
                For i = 1 To ip
                    If B(k, j0) <> 0.0! Then T(i) = T(i) + B(k, i) * T(j0) / B(k, j0)
                Next i
                For jp = 1 To ncx
                    If a(k, j0) <> 0.0! Then Gk(jp) = Gk(jp) + a(jp, j0) * Gk(k) / a(k, j0)
                Next jp
            End If
            k = k + 1
            j0 = j0 + 1
        Next k0
    End Sub

    Public Sub CalculateNewT(ByRef j0 As Integer)
        Dim sumo As Double
        Dim ishi As Integer
        Dim j1 As Short

        ' The new total is what the first two blocks currently hold of component j0; the old total
        ' goes to Tttorig.
        ishi = Nn(1) + Nn(2)
        sumo = 0.0R

        For j1 = 1 To ishi
            sumo = sumo + B(j1, j0) * C(j1)
        Next j1
        Tttorig(j0) = T(j0)
        T(j0) = sumo
        ' Only the last processed component's flag survives ("y" gives 1, "t" gives 2), and
        ' marking the component "n" stops precipit from recomputing it.
        If Tdissolved(j0) = "y" Then Tttorigflag = 1
        If Tdissolved(j0) = "t" Then Tttorigflag = 2
        Tdissolved(j0) = "n"
    End Sub
End Module

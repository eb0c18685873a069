' Prepares the species and component tables, held in module-level arrays, before an equilibrium
' run. Species rows sit in consecutive blocks whose sizes are Nn(1) to Nn(6), and the routines
' that move or reclassify rows do so by changing those counts so the blocks stay contiguous. prep2
' is the driver: it optionally checks diffuse-layer pairings through DL_origplaces, folds type-4
' solids into the totals, fills the per-problem sweep values, collects the components constrained
' by type-3 species, and sends redundant type-5 species to the excluded block through exclude.
' dummycmp inserts an extra component with its own basis species at the end of block 1. The SHM_
' routines each give one surface species its site codes, a unique Idy value and its log K, using
' the module-level idtu and siteno that persist between calls.
Partial Module modMaindrive

    ''' <summary>
    ''' Makes room by shifting every row from Nn(1)+1 to the last species up one place, then appends
    ''' component Nnn+1 and puts its basis species into the freed row idyy, which becomes the last
    ''' type-1 row. Only gk2, Namn and Gc are resized here, so the other per-species arrays must
    ''' already have room for row mmm+1, and the per-component arrays for column Nnn+1.
    ''' </summary>
    Public Sub dummycmp(ByRef gk2() As Double)
        'subroutine that adds one basis species of concentration 1.0e-8 which is not constrained

        Dim idyy As Integer
        Dim idctr As Integer
        Dim i As Integer
        Dim j As Integer
        Dim itemp As Integer
        Dim mmm As Integer

        idyy = Nn(1) + 1
        mmm = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)

        'dimension the arrays
        ReDim Preserve gk2(mmm + 1)
        ReDim Preserve Namn(mmm + 1)
        ReDim Preserve Gc(mmm + 1)

        ' The copy runs from the top row down so each row is moved before the row below overwrites
        ' it. Do...Loop While runs at least once, so with no rows beyond block 1 it still copies
        ' row mmm into mmm+1, which is then overwritten as the new row. Only columns 1 to the old
        ' Nnn of a and B are copied.
        idctr = mmm
        Do
            Idy(idctr + 1) = Idy(idctr)
            For i = 1 To Nnn
                a(idctr + 1, i) = a(idctr, i)
                B(idctr + 1, i) = B(idctr, i)
            Next i
            Dha(idctr + 1) = Dha(idctr)
            Dhb(idctr + 1) = Dhb(idctr)
            Spcz(idctr + 1) = Spcz(idctr)
            Dh(idctr + 1) = Dh(idctr)
            Namn(idctr + 1) = Namn(idctr)
            Gamma(idctr + 1) = Gamma(idctr)
            C(idctr + 1) = C(idctr)
            Gc(idctr + 1) = Gc(idctr)
            Gk(idctr + 1) = Gk(idctr)
            Gk_Orig(idctr + 1) = Gk_Orig(idctr)
            gk2(idctr + 1) = gk2(idctr)
            Alkfct(idctr + 1) = Alkfct(idctr)
            idctr = idctr - 1
        Loop While idctr >= idyy
        itemp = Nnn + 1
        Nnn = itemp
        Idx(itemp) = 1099
        ' -8 is log10 of the 1.0E-08 given to X and T.
        Gx(itemp) = -8
        X(itemp) = 1.0E-08
        T(itemp) = 1.0E-08
        ' Nn(1) grows by one, so the dummy row joins block 1 and every later block keeps its size
        ' but starts one row further on.
        Nn(1) = idyy
        Idy(idyy) = Idx(itemp)
        ' The new row has a zero coefficient for every component except a 1 for the new one, in
        ' both a and B. Gc below becomes Log10(1.0E-08) = -8.
        For j = 1 To itemp
            a(idyy, j) = 0
            B(idyy, j) = 0
        Next j
        a(idyy, itemp) = 1
        B(idyy, itemp) = 1
        Dha(idyy) = 0
        Dhb(idyy) = 0
        Spcz(idyy) = 0
        Dh(idyy) = 0
        Namn(idyy) = "Dummy"
        Gamma(idyy) = 0
        C(idyy) = T(itemp)
        Gc(idyy) = Log10(C(idyy))
        Gk(idyy) = 0
        Gk_Orig(idyy) = 0

        gk2(idyy) = 0
        Alkfct(idyy) = 0
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order. Type-4 solids become type 5 before the sweep values and Titrate,
    ''' and the constrained-component search finishes before type-5 rows are tested against it. The
    ''' labels SearchOpen, ExcludeConstrained and SetupIsomorphs mark loops that restart after a
    ''' change, because exclude moves rows.
    ''' </summary>
    Public Sub prep2()
        'subroutine that preprocesses the input data, before the equilibrium calculation(s)
        'and shuffles it to put it in the required order

        Dim iii As Integer
        Dim bbb As Integer
        Dim aaa As Integer
        Dim mm As Integer
        Dim mmm As Integer
        Dim idyy As Integer
        Dim itemp As Integer
        Dim irat1(,) As Short
        Dim ijunk As Short
        Dim inew As String
        Dim ique As String
        Dim maot1 As Integer
        Dim irmin As Integer
        Dim mn As Integer
        ' irnit counts the components of each type-3 species and later marks a species as used up
        ' by zeroing its count; its bound limits how many type-3 species can be handled to 60.
        Dim irnit(60) As Integer
        Dim ncon As Integer
        Dim nomorat As Integer

        'for solid/prime mineral DLM DL_Origplaced array; done here in case anything gets dissolved or excluded
        If DL_Diffuse = True Then             ' DL modification
            DL_origplaces()
            If Idom = 6 Then                  'Surface diffuse layer model
                DL_diffuseplaces()
            End If
        End If
        ' Each type-4 solid is dissolved: its B row times its amount C(mm) is added to the
        ' component totals T, and its amount is set to 0. Block 4 sits directly before block 5, so
        ' moving the whole count from Nn(4) to Nn(5) reclassifies those rows without moving them.
        ' For example, Nn(3..5) = 1, 2, 3 becomes 1, 0, 5.
        If Nn(4) <> 0 Then
            mmm = Nn(1) + Nn(2) + Nn(3) + 1
            bbb = Nn(1) + Nn(2) + Nn(3) + Nn(4)
            itemp = Nn(4)
            If Detout = 0 Then
                WriteLine(6, "The following TYPE 4 solids have been pre-dissolved:")
            End If
            For mm = mmm To bbb
                For aaa = 1 To Nnn
                    T(aaa) = T(aaa) + B(mm, aaa) * C(mm)
                Next aaa
                C(mm) = 0
                If Detout = 0 Then
                    WriteLine(6, Namn(mm))
                End If
            Next mm
            Nn(4) = Nn(4) - itemp
            Nn(5) = Nn(5) + itemp
        End If
        ' Problem mm gets mStartval + (mm - 1) * mValinc, so start 7 and step 0.5 give 8 for mm =
        ' 3. When a second start value is set, mUvalue falls by the step instead (6 for mm = 3)
        ' while mUvalue2 rises from mStartval2. Titration sets only the first value.
        If mMulgen = "Sweep - increment" Then
            For mm = 1 To mNprob
                If mStartval2 <> 0 Then
                    mUvalue(mm) = mStartval - (mm - 1) * mValinc
                    mUvalue2(mm) = mStartval2 + (mm - 1) * mValinc
                Else
                    mUvalue(mm) = mStartval + (mm - 1) * mValinc
                End If
            Next mm
        ElseIf mMulgen = "Titration/mixing" Then
            mUvalue(1) = mStartval
        End If
        If Detout = 0 Then
            ' Reports the value for the current problem Iprob. A component whose name ends in (g)
            ' and that has a nonzero second value is reported from mUvalue2 as a log activity
            ' rather than a -log activity.
            If mSweep = "ACTIVITY" And mMulgen = "Sweep - increment" Then
                If mIdxtitr(1) = 330 Then
                    WriteLine(6, "The fixed pH for this point is: ", mUvalue(Iprob))
                ElseIf mIdxtitr(1) = 1 Then
                    WriteLine(6, "The fixed Eh for this point is: ", mUvalue(Iprob))
                Else
                    ' The row of the titrated component is read from Iady after iadyy is called
                    ' with its index.
                    iadyy(mIdxtitr(1))
                    mm = Iady
                    If mUvalue2(Iprob) <> 0 And Right(Namn(mm), 3) = "(g)" Then
                        WriteLine(6, "The fixed log activity of component " + Namn(mm) + " is ", mUvalue2(Iprob))
                    Else
                        WriteLine(6, "The fixed -log activity of component " + Namn(mm) + " is ", mUvalue(Iprob))
                    End If
                End If
            ElseIf mSweep = "TOTAL CONC" And (mMulgen = "Sweep - increment" Or mMulgen = "Titration/mixing") Then
                WriteLine(6, "The total concentration of titrant for this point is: ", mUvalue(Iprob), " (mol/l)")
            ElseIf mMulgen = "Sweep - no increment" And mOnlymultioption = "TD" Then
                WriteLine(6, "The total concentration of titrant for this point is: ", mSweepva(Iprob), " (mol/l)")
            ElseIf mMulgen = "Evaporation" Then
                WriteLine(6, "The concentration factor for this point is: ", mSweepva(Iprob), " times")
            End If
        End If
        Call Titrate(mm, aaa, 0)

        ' Everything below needs type-3 species, so with none the routine ends here, after
        ' Titrate.
        If Nn(3) = 0 Then
            Exit Sub
        End If
        mmm = Nn(1) + Nn(2) + 1
        bbb = Nn(1) + Nn(2) + Nn(3)
        nomorat = 0
        ' irat1 lists, for each type-3 species in order, the Idx of each component with a nonzero
        ' coefficient in a; its second bound allows at most 12 such components per species.
        ' Coefficients no larger than 1.0E-39 in size count as zero.
        ReDim irat1(bbb - mmm + 1, 12)
        For mm = mmm To bbb
            nomorat = nomorat + 1
            irnit(nomorat) = 0
            For iii = 1 To Nnn
                If Math.Abs(a(mm, iii)) > 1.0E-39F Then
                    irnit(nomorat) = irnit(nomorat) + 1
                    aaa = irnit(nomorat)
                    irat1(nomorat, aaa) = Idx(iii)
                End If
            Next iii
        Next mm
        ' A type-3 species with exactly one component constrains that component directly, so the
        ' component goes into Idxopen and the species is marked done.
        ncon = nomorat
        iii = 0
        For nomorat = 1 To ncon
            If irnit(nomorat) = 1 Then
                iii = iii + 1
                Idxopen(iii) = irat1(nomorat, 1)
                irnit(nomorat) = 0
            End If
        Next nomorat
        Nopen = iii

        If Nopen = 0 Then
            GoTo ExcludeConstrained
        End If
' Repeats until a pass adds nothing. A remaining type-3 species with exactly one component not yet
' in Idxopen constrains that component too. For example, species P with component 1 alone fixes 1
' first, and species Q with components 1 and 2 then fixes 2 on the next pass. Species with zero,
' two or more such components wait for later passes.
SearchOpen:
        inew = "n"
        For nomorat = 1 To ncon
            If irnit(nomorat) = 0 Then
                GoTo NextRatio
            End If
            maot1 = irnit(nomorat)
            mn = 0
            For iii = 1 To maot1
                ique = "n"
                For aaa = 1 To Nopen
                    If irat1(nomorat, iii) = Idxopen(aaa) Then
                        ique = "y"
                    End If
                Next aaa
                If ique = "n" Then
                    mn = mn + 1
                    ' When mn ends at 1, this holds the single unconstrained component.
                    ijunk = irat1(nomorat, iii)
                End If
            Next iii
            If mn <> 1 Then
                GoTo NextRatio
            End If
            Nopen = Nopen + 1
            Idxopen(Nopen) = ijunk
            inew = "y"
            irnit(nomorat) = 0
NextRatio:
        Next nomorat
        If inew = "y" Then
            GoTo SearchOpen
        End If

        'This section resets type 5 species to excluded for sake of clarity.
ExcludeConstrained:
        ' Nothing is done without type-5 species or constrained components.
        If Nn(5) = 0 Then
            GoTo SetupIsomorphs
        ElseIf Nopen = 0 Then
            GoTo SetupIsomorphs
        End If
        ' A type-5 species whose every nonzero component is in Idxopen is excluded with code 2; a
        ' row with no nonzero coefficients also passes, as 0 = 0. After each exclusion the scan
        ' restarts from the top, because the type-5 block has changed.
        mmm = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        bbb = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
        For iii = mmm To bbb
            nomorat = 0
            itemp = 0
            For mm = 1 To Nnn
                If Math.Abs(a(iii, mm)) > 1.0E-39F Then
                    nomorat = nomorat + 1
                    For aaa = 1 To Nopen
                        If Idx(mm) = Idxopen(aaa) Then
                            itemp = itemp + 1
                        End If
                    Next aaa
                End If
            Next mm
            If itemp = nomorat Then
                Iflag = 2
                Nexclude = Nexclude + 1
                Newexcl(Nexclude) = Namn(iii)
                Iexcode(Nexclude) = Iflag
                irmin = iii
                Call exclude(irmin, 0)
                GoTo ExcludeConstrained
            End If
        Next iii

SetupIsomorphs:
        ' Each type-3 species is compared with every type-5 species. A type-5 row with the same
        ' pattern of nonzero coefficients across all components is excluded with code 1. itemp
        ' tracks the last type-5 row and shrinks by one with each exclusion.
        mmm = Nn(1) + Nn(2) + 1
        bbb = Nn(1) + Nn(2) + Nn(3)
        idyy = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
        itemp = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)

        For iii = mmm To bbb
            nomorat = 0
            irmin = idyy

            Do
                ique = "y"
                For aaa = 1 To Nnn
                    ' And binds tighter than Or, so this is true when exactly one of the two rows
                    ' has a nonzero coefficient for component aaa; any such component breaks the
                    ' match.
                    If Math.Abs(a(iii, aaa)) > 0 And Math.Abs(a(irmin, aaa)) <= 1.0E-39F Or Math.Abs(a(iii, aaa)) <= 1.0E-39F And Math.Abs(a(irmin, aaa)) > 0 Then
                        ique = "n"
                    End If
                Next aaa
                ' With no type-5 species, irmin starts past itemp, yet the Do body still runs
                ' once. This guard keeps a row outside block 5 from being excluded.
                If ique = "y" And irmin > itemp Then
                    ique = "n"
                End If

                If ique = "y" Then
                    nomorat = nomorat + 1
                    ' exclude prints the first entry of mIconflct as the conflicting type-3
                    ' species.
                    mIconflct(nomorat) = iii
                    Iflag = 1
                    Nexclude = Nexclude + 1
                    Newexcl(Nexclude) = Namn(irmin)
                    Iexcode(Nexclude) = Iflag
                    Call exclude(irmin, nomorat)
                    itemp = itemp - 1
                    ' After an exclusion the same position is tested again without advancing,
                    ' because exclude moves rows within the block. The loop ends once irmin passes
                    ' the shrunken itemp.
                    If irmin <= itemp Then
                        Continue Do
                    End If
                End If

                irmin = irmin + 1
            Loop While irmin <= itemp
        Next iii
        Erase irat1
    End Sub

    ''' <summary>
    ''' Sends the species at row iii to the excluded block. exrow brings it to row bbb, the last
    ''' type-5 row; moving one from Nn(5) to Nn(6) then shifts the block boundary so that row
    ''' becomes the first excluded one. Callers set the global Iflag first, which picks the message.
    ''' nconex is how many mIconflct entries are listed for Iflag 3.
    ''' </summary>
    Public Sub exclude(ByRef iii As Integer, ByRef nconex As Integer)
        'this code excludes minerals from the calculations, either because they
        'are isomorphic with minerals already on the type III list, or because
        'all of their components are constrained.

        Dim bbb As Integer
        Dim aaa As Integer

        bbb = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)

        If iii <> bbb Then
            Call exrow(iii, bbb)
        End If

        Nn(5) = Nn(5) - 1
        Nn(6) = Nn(6) + 1
        ' With Detout = 1 the routine returns before any message and before Action is set.
        If Detout = 1 Then
            Exit Sub
        ElseIf Iflag = 1 Then
            WriteLine(6, Namn(bbb), "has been assigned to the excluded list - It is isomorphic with the type III fixed solid species:", Namn(mIconflct(1)))
        ElseIf Iflag = 2 Then
            WriteLine(6, Namn(bbb), "has been assigned to the excluded list. All of its components are already constrained by one or more type III species")
        ElseIf Iflag = 3 Then
            WriteLine(6, Namn(bbb), "has been assigned to the excluded list. All of its components are already constrained by type III and type IV species")
            For aaa = 1 To nconex
                If aaa = 1 Then
                    WriteLine(6, "Type III species with priority constraints:", Namn(mIconflct(aaa)))
                Else
                    WriteLine(6, Namn(mIconflct(aaa)))
                End If
            Next aaa
        End If

        Action = "excluded"
    End Sub


    ''' <summary>
    ''' For each type-1 or type-2 species whose name ends in D or D(s), the base name drops the
    ''' first three characters and that suffix. DL_Origplace(i) holds the row of another species
    ''' with exactly that name: the last match if there are several, 0 if none. For example, a
    ''' 10-character name ending in D(s) keeps characters 4 to 6.
    ''' </summary>
    Public Sub DL_origplaces()
        'New for DL model - finds where each of the original H+ or OH- adsorption species is
        'Gets around the problem of where to put wplus when some surface species are excluded
Restart:
        Dim i As Integer
        Dim j As Integer
        Dim isurf As Integer
        Dim DL_name As String
        Dim ibb As Integer
        Dim iaa As Integer

        ' ReDim without Preserve clears DL_Origplace, so it is rebuilt from zero each time Restart
        ' is reached with a smaller range.
        isurf = Nn(1) + Nn(2)
        ReDim DL_Origplace(isurf)
        For i = 1 To isurf
            If Right(Namn(i), 1) = "D" Or Right(Namn(i), 4) = "D(s)" Then
                DL_name = Right(Namn(i), Len(Namn(i)) - 3)
                If Right(Namn(i), 1) = "D" Then
                    DL_name = Left(DL_name, Len(DL_name) - 1)
                Else
                    DL_name = Left(DL_name, Len(DL_name) - 4)
                End If
                For j = 1 To isurf
                    If j <> i And DL_name = Namn(j) Then
                        DL_Origplace(i) = j
                    End If
                Next j
            End If
        Next i
        ' An unmatched species is excluded with code 1 and carried along by successive exrow
        ' calls: first from its row to the last type-2 row, then from there to the last row of
        ' each following non-empty block up to type 5, so the block order is kept. Nn(2) then
        ' shrinks, Nn(6) grows, and the search restarts because rows and isurf have changed.
        For i = 1 To isurf
            If (Right(Namn(i), 1) = "D" Or Right(Namn(i), 4) = "D(s)") And DL_Origplace(i) = 0 Then
                Nexclude = Nexclude + 1
                Newexcl(Nexclude) = Namn(i)
                Iexcode(Nexclude) = 1
                iaa = Nn(1) + Nn(2)
                ibb = iaa
                Call exrow(i, iaa)
                If Nn(3) > 0 Then
                    iaa = Nn(1) + Nn(2) + Nn(3)
                    Call exrow(ibb, iaa)
                End If
                If Nn(4) > 0 Then
                    ibb = iaa
                    iaa = Nn(1) + Nn(2) + Nn(3) + Nn(4)
                    Call exrow(ibb, iaa)
                End If
                If Nn(5) > 0 Then
                    ibb = iaa
                    iaa = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
                    Call exrow(ibb, iaa)
                End If
                Nn(2) = Nn(2) - 1
                Nn(6) = Nn(6) + 1
                If Detout = 0 Then
                    WriteLine(6, Namn(iaa), "has been assigned to the excluded list as the corresponding solution species was not found in the database")
                End If
                GoTo Restart
            End If
        Next i
    End Sub

    ''' <summary>
    ''' r10 is the species' position in a run of sites split into four groups. r100 becomes the
    ''' position within its group, and the group number becomes siteno (0 to 3), which picks base
    ''' 1110, 1130, 1150 or 1170 for idt(1). Groups hold 8 when idt(2) is 330; otherwise they hold
    ''' mMonos(nosetsi), with sub-site offsets from mMonsite.
    ''' </summary>
    Sub SHM_Monodentate(ByRef gkt As Double, ByRef i As Integer, ByRef idyt As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef idt() As Integer)
        'setting up monodentate SCM adsorption sites

        Dim isitenos As Single
        Dim isitenos2 As Single
        Dim isitenos3 As Single
        Dim idctr As Integer
        Dim iSiteCode As Integer
        Dim redLineVal As Integer
        Dim isitesub As Integer
        Dim mmm As Integer

        mmm = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        ' redLineVal is used to differentiate between surface species types
        ' for Idq see Gdindex.xls
        ' So idxs of < 12,000,000 are +ve S; > 12,000,000 are -ve S
        If idyt > 12000000 Then
            redLineVal = 100
        Else : redLineVal = 0
        End If
        If idt(2) <> 330 Then
            ' The +0.5 gives boundaries an integer r10 falls cleanly below. With mMonos = 3 the
            ' limits are 3.5, 6.5 and 9.5, so r10 = 5 lands in group 2 with r100 = 2.
            isitenos = mMonos(nosetsi) + 0.5
            isitenos2 = 2 * mMonos(nosetsi) + 0.5
            isitenos3 = 3 * mMonos(nosetsi) + 0.5
        End If
        If (idt(2) = 330 And r10 < 8.5) Or (idt(2) <> 330 And r10 < isitenos) Then
            r100 = r10
        ElseIf idt(2) = 330 And r10 < 16.5 Then
            r100 = r10 - 8
        ElseIf idt(2) = 330 And r10 < 24.5 Then
            r100 = r10 - 16
        ElseIf idt(2) = 330 And r10 < 32.5 Then
            r100 = r10 - 24
        ElseIf r10 < isitenos2 Then
            r100 = r10 - mMonos(nosetsi)
        ElseIf r10 < isitenos3 Then
            r100 = r10 - 2 * mMonos(nosetsi)
        Else
            r100 = r10 - 3 * mMonos(nosetsi)
        End If

        'reads matrix of sites subs into idt
        If idt(2) = 330 Then
            isitesub = r100
        Else
            isitesub = mMonsite(nosetsi, r100)
        End If
        If (idt(2) = 330 And r10 < 8.5) Or (idt(2) <> 330 And r10 < isitenos) Then
            ' siteno is module-level, so it carries the group number to the K step below and past
            ' return.
            idt(1) = 1110 + redLineVal + isitesub
            siteno = 0
        ElseIf (idt(2) = 330 And r10 < 16.5) Or (idt(2) <> 330 And r10 < isitenos2) Then
            idt(1) = 1130 + redLineVal + isitesub
            siteno = 1
        ElseIf (idt(2) = 330 And r10 < 24.5) Or (idt(2) <> 330 And r10 < isitenos3) Then
            idt(1) = 1150 + redLineVal + isitesub
            siteno = 2
        Else
            idt(1) = 1170 + redLineVal + isitesub
            siteno = 3
        End If

        'Code to avoid surface charge duplication
        iSiteCode = idt(1) - redLineVal - 1102
        Idy(i) = idyt + iSiteCode * 10000
' Idy(i) is raised by 1 and the scan restarted until no row in 1 to mmm holds the same value. The
' scan covers every row in that range, so row i must lie beyond mmm for it to end.
CheckDuplicate:
        For idctr = 1 To mmm
            If Idy(idctr) = Idy(i) Then
                Idy(i) = Idy(i) + 1
                GoTo CheckDuplicate
            End If
        Next idctr

        ' setting up K values for monodentate surface sites
        If idyt = 11023301 Then
            Gk(i) = mLogkfa(r100)
        ElseIf (idyt = 12023301) Then
            Gk(i) = mLogkha(r100)
        Else
            If (Idy(i) > 11000000 And Idy(i) < 13000000) Then
                Gk(i) = gkt
                Gk(i) = Gk(i) + mLk2 * siteno
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the monodentate scheme for two sites. When r10 is 1, the at and idt entries from
    ''' position 2 onward shift up one and incmp grows, freeing positions 1 and 2. The group size is
    ''' mBinos(nosetsi), or 6 for names ending in (cat).
    ''' </summary>
    Public Sub SHM_Bidentate(ByRef gkt As Double, ByRef i As Integer, ByRef idyt As Integer, ByRef incmp As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef at() As Single, ByRef idt() As Integer, ByRef hstoich As Short)
        'setting up bidentate SCM adsorption sites

        Dim caty As Boolean
        Dim sites As Short
        Dim sitenolimits1 As Short
        Dim sitenolimits2 As Short
        Dim sitenolimits3 As Short
        Dim idctr As Integer
        Dim iSiteCode As Integer
        Dim redLineVal As Integer
        Dim mmm As Integer

        mmm = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        ' redLineVal is used to differentiate between surface species types
        ' for Idq see Gdindex.xls
        ' So idxs of < 12,000,000 are +ve S; > 12,000,000 are -ve S
        If Right(Namn(i), 5) = "(cat)" Then
            caty = True
        End If
        If idyt > 12000000 Then
            redLineVal = 100
        Else : redLineVal = 0
        End If
        If r10 = 1 Then
            incmp = incmp + 1
            For idctr = incmp To 3 Step -1
                at(idctr) = at(idctr - 1)
                idt(idctr) = idt(idctr - 1)
            Next idctr
        End If
        'Monovalent cations have half surface sites
        If hstoich = 2 Then
            at(1) = 1
            at(2) = 1
        ElseIf hstoich = 4 Then
            at(1) = 2
            at(2) = 2
        End If
        If Not caty Then
            sites = mBinos(nosetsi)
        Else
            sites = 6 'not broken down by site, therefore max no.
        End If
        sitenolimits1 = sites + 1
        sitenolimits2 = 2 * sites + 1
        sitenolimits3 = 3 * sites + 1
        If r10 < sitenolimits1 Then
            r100 = r10
        ElseIf r10 < sitenolimits2 Then
            r100 = r10 - sites
        ElseIf r10 < sitenolimits3 Then
            r100 = r10 - 2 * sites
        Else
            r100 = r10 - 3 * sites
        End If
        ' idtu and siteno are module-level and are set only at the first position of each group.
        ' For any other r10 they keep the values from an earlier call, so that first position must
        ' have been handled before.
        If r10 = 1 Then
            idtu = 1110 + redLineVal
            siteno = 0
        ElseIf r10 = sites + 1 Then
            idtu = 1130 + redLineVal
            siteno = 1
        ElseIf r10 = 2 * sites + 1 Then
            idtu = 1150 + redLineVal
            siteno = 2
        ElseIf r10 = 3 * sites + 1 Then
            idtu = 1170 + redLineVal
            siteno = 3
        End If
        'reads matrix of sites subs into idt
        If Not caty Then
            idt(1) = idtu + mBidsite1(nosetsi, r100)
            idt(2) = idtu + mBidsite2(nosetsi, r100)
        Else
            ' A (cat) species has no site table; its six positions pick the six distinct pairs
            ' drawn from offsets 5 to 8.
            If r100 = 1 Then
                idt(1) = idtu + 5
                idt(2) = idtu + 8
            ElseIf r100 = 2 Then
                idt(1) = idtu + 6
                idt(2) = idtu + 7
            ElseIf r100 = 3 Then
                idt(1) = idtu + 5
                idt(2) = idtu + 7
            ElseIf r100 = 4 Then
                idt(1) = idtu + 6
                idt(2) = idtu + 8
            ElseIf r100 = 5 Then
                idt(1) = idtu + 5
                idt(2) = idtu + 6
            ElseIf r100 = 6 Then
                idt(1) = idtu + 7
                idt(2) = idtu + 8
            End If
        End If
        'Code to avoid surface charge duplication
        iSiteCode = (idt(1) - (1102 + redLineVal)) * 10000
        Idy(i) = idyt + iSiteCode + 1
CheckDuplicate:
        For idctr = 1 To mmm
            If Idy(idctr) = Idy(i) Then
                Idy(i) = Idy(i) + 1
                GoTo CheckDuplicate
            End If
        Next idctr
        ' The group shift counts once per site: gkt 3, mLk2 -0.5 and siteno 1 give 2, or 1 when
        ' hstoich is 4, which replaces the first value.
        Gk(i) = gkt + siteno * 2 * mLk2
        If hstoich = 4 Then
            Gk(i) = gkt + siteno * 4 * mLk2
        End If
    End Sub

    ''' <summary>
    ''' Same scheme for three sites. At r10 = 1, entries from position 2 onward shift up by two,
    ''' freeing positions 1 to 3, each given coefficient 1. The group size is mTrinos(nosetsi), and
    ''' the three offsets come from mTrisite1 to mTrisite3.
    ''' </summary>
    Public Sub SHM_Tridentate(ByRef gkt As Double, ByRef i As Integer, ByRef idyt As Integer, ByRef incmp As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef at() As Single, ByRef idt() As Integer)
        'setting up tridentate SCM adsorption sites

        Dim sitenolimit1 As Short
        Dim sitenolimit2 As Short
        Dim sitenolimit3 As Short
        Dim idctr As Integer
        Dim iSiteCode As Integer
        Dim redLineVal As Integer
        Dim mmm As Integer

        mmm = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        ' redLineVal is used to differentiate between surface species types
        ' for Idq see Gdindex.xls
        ' So idxs of < 12,000,000 are +ve S; > 12,000,000 are -ve S
        If idyt > 12000000 Then
            redLineVal = 100
        Else : redLineVal = 0
        End If
        If r10 = 1 Then
            incmp = incmp + 2
            For idctr = incmp To 4 Step -1
                at(idctr) = at(idctr - 2)
                idt(idctr) = idt(idctr - 2)
            Next idctr
        End If
        at(1) = 1
        at(2) = 1
        at(3) = 1
        sitenolimit1 = mTrinos(nosetsi) + 1
        sitenolimit2 = 2 * mTrinos(nosetsi) + 1
        sitenolimit3 = 3 * mTrinos(nosetsi) + 1
        If r10 < sitenolimit1 Then
            r100 = r10
        ElseIf r10 < sitenolimit2 Then
            r100 = r10 - mTrinos(nosetsi)
        ElseIf r10 < sitenolimit3 Then
            r100 = r10 - 2 * mTrinos(nosetsi)
        Else
            r100 = r10 - 3 * mTrinos(nosetsi)
        End If
        ' As in the bidentate case, idtu and siteno change only at each group's first position.
        If r10 = 1 Then
            idtu = 1110 + redLineVal
            siteno = 0
        ElseIf r10 = mTrinos(nosetsi) + 1 Then
            idtu = 1130 + redLineVal
            siteno = 1
        ElseIf r10 = 2 * mTrinos(nosetsi) + 1 Then
            idtu = 1150 + redLineVal
            siteno = 2
        ElseIf r10 = 3 * mTrinos(nosetsi) + 1 Then
            idtu = 1170 + redLineVal
            siteno = 3
        End If
        'reads matrix of sites subs into idt
        idt(1) = idtu + mTrisite1(nosetsi, r100)
        idt(2) = idtu + mTrisite2(nosetsi, r100)
        idt(3) = idtu + mTrisite3(nosetsi, r100)
        'Code to avoid surface charge duplication
        iSiteCode = (idt(1) - (1102 + redLineVal)) * 10000
        Idy(i) = idyt + iSiteCode + 1
CheckDuplicate:
        For idctr = 1 To mmm
            If Idy(idctr) = Idy(i) Then
                Idy(i) = Idy(i) + 1
                GoTo CheckDuplicate
            End If
        Next idctr
        ' The shift is three times mLk2 per group, one per site: gkt 4, mLk2 -1 and siteno 2 give
        ' -2.
        Gk(i) = gkt + siteno * 3 * mLk2
    End Sub
End Module

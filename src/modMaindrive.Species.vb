' Builds the species tables for a calculation. It reads equation and inequality records from unit
' 1 and puts their constants into rows that already exist, or into new rows built from the
' thermodynamic records on unit 4. It then appends adsorption species read from unit 1 or from up
' to nine adsorption database slots opened on unit 31. Rows live in six contiguous blocks sized
' Nn(1) to Nn(6); each new row goes after the last block and is counted in block 6, and switcher
' is called for every row touched. Matrix a holds the coefficients and B mirrors it, except for
' rows whose id lies between id1 and id2 and for exchange coefficients. At the end, idum fixes the
' row order of block 3 before Gc is resized and unit 4 is closed.
Option Strict Off
Option Explicit On

Partial Module modMaindrive

    'Input section

    Sub intype(ByRef id1 As Integer, ByRef id2 As Integer)

        ' This subroutine reads the data for all species from the input files
        ' (activity calculations and adsorption).

        Dim act As Single
        Dim dhval As Double
        Dim checkpoint As Integer
        Dim logkt As Double
        Dim syncompim As Integer
        Dim id As Integer
        Dim itype As Integer
        Dim n As Integer
        Dim firstfield As Object
        Dim surftens As Single
        Dim lk2in As Single
        Dim jcolum As Short
        Dim dum2 As String
        Dim dum1 As Object
        Dim numdummy As Integer
        Dim ntype As Integer
        Dim syncomp As Integer
        Dim dum3 As String
        Dim dum4 As Object
        Dim dhin As Single
        Dim dhain As Single
        Dim dhbin As Single
        Dim ccve As Single
        Dim namedum As String
        Dim jcoldum As Short
        Dim spczin As Single
        ' Exchange coefficients and their component ids for one adsorption record, used from index
        ' 1, so a record can list at most eight exchange entries.
        Dim qsdum(8) As Single
        Dim i1 As Short
        ' Coefficients of one record, paired by index with the component ids in kxdum and filled
        ' from index 1, so at most 12 components fit.
        Dim adum(12) As Single
        Dim bidum As String
        Dim mark As Boolean
        Dim g1, g2, g3, g9 As Double
        ' razdum, xdum, gadum, typdum and nxdum hold one queued equation each, filled from index 1
        ' by nxcount, so at most 100 unmatched ids from unit 1 fit.
        Dim razdum(100) As Single
        Dim dHr As Double
        Dim xdum(100) As Single
        ' Slot 6 records kept by jcoldum for blending with slot 7 in suspension mode; the three
        ' arrays start with 50 entries and grow together.
        Dim jxdum(50) As String
        Dim xcons(50) As Double
        Dim rlk2dum(50) As Single
        Dim Gaspress_Only As Boolean
        Dim gadum(100) As Single
        Dim mcoltyp As Short
        Dim j, ibgn, in1 As Integer
        Dim mexchdum(8) As Integer
        Dim nicaid As Integer
        Dim kxdum(12) As Integer
        Dim kxdumy As Integer
        Dim ii As Integer
        Dim nxdum(100) As Short
        Dim iend, nxus, jscolall, dum As Integer
        Dim nexch As Integer
        Dim DBopened As Boolean
        Dim j1 As Integer
        Dim typdum(100) As Short
        Dim k2 As Integer
        Dim icol, icol2, icol3 As Short
        Dim nxcount, irow As Integer
        Dim k As Integer
        Dim check As Boolean
        Dim ltype As Short
        Dim iii As Short
        Dim monodum As String
        Dim logkts As Double
        Dim i As Integer
        Dim jscolx As Integer
        ' ids of ltype 3 records, stored by their position i in the group; at the end they fix the
        ' order of block 3 rows.
        Dim idum(100) As Integer
        Dim maxcomb, kk As Integer
        Dim icseh As Short
        Dim icat As Short
        Dim AdsorptionSpeciesFound As Boolean
        Dim tridum As String
        Dim g8 As Double
        Dim istart, iend2 As Integer
        Dim idtmp As Integer

        ' Counts ids from unit 1 that matched no existing row and wait for the unit 4 pass.
        nxcount = 0

        SHM_Humoxcomplex = 0 'Initializes # of defined humox complexes
        Array.Clear(SHM_Idyh, 0, SHM_Idyh.Length) 'Reset dif HS complexes

        Array.Clear(idum, 0, idum.Length) 'initializes idum array

        AdsorptionSpeciesFound = False 'Initialize logical variable
        DBopened = False

        Array.Clear(Gaspress, 0, Gaspress.Length)
        Array.Clear(Gasp_id, 0, Gasp_id.Length)
        Gascount = 0
        Gaspress_Only = False 'initializes gas pressures

        ' Reads groups from unit 1 until an empty first field; each group is an ltype code (above
        ' 6 aborts with error 5) and a count ntype of records.
        Do
            Input(1, firstfield)

            If Len(firstfield) = 0 Then 'If nothing more, finish
                Exit Do
            End If

            ltype = firstfield 'Read ltype

            Input(1, ntype) 'Read ntype

            'Check whether ltype is recognizable
            If ltype > 6 Then
                Ierr = 5
                If Detout = 0 Then
                    Call WriteLine(6, "Error in input file; ltype = " & ltype & ", ntype = " & ntype)
                End If
                Call Erreur()
                Exit Sub
            End If

            ' Makes room for two records that are not read from the file: the last two passes of
            ' the loop build ids 1203 and 1205 with zero log K and dH. Example: ntype 3 becomes 5,
            ' and passes 4 and 5 are built here.
            If ltype = 6 And mAddHA And Idom = 5 Then
                ntype = ntype + 2
            End If
            'Read approppriate data depending on type of equation or inequality
            'First, input composite species
            For i = 1 To ntype
                dHr = 0
                ' ltype 4 records carry a fifth number, dHr, which ends up in C; with
                ' mIsolidoption 1 it is divided by mLsratio, e.g. 6 with ratio 2 gives 3.
                If ltype = 4 Then
                    Input(1, id) 'Read id
                    Input(1, logkt) 'Read log k
                    Input(1, dhval) 'Read dH
                    Input(1, dHr) 'Read dHr
                    Input(1, dum2) 'Read formula
                    If mIsolidoption = 1 Then
                        dHr = dHr / mLsratio
                    End If
                Else
                    If ltype = 6 And mAddHA And Idom = 5 And i > ntype - 1.5 Then

                        If i = ntype - 1 Then
                            id = 1203
                            logkt = 0
                            dhval = 0
                            dum1 = "/PSIo(7)"
                        ElseIf i = ntype Then
                            id = 1205
                            logkt = 0
                            dhval = 0
                            dum1 = "/PSId(7)"
                        End If
                    Else
                        Input(1, id) 'Read id
                        Input(1, logkt) 'Read log k
                        Input(1, dhval) 'Read dH
                        Input(1, dum1) 'Read formula or gas pressure

                    End If
                    'new stuff for gases
                    If (ltype = 3 Or ltype = 5) And Not (VarType(dum1) = VariantType.String) Then
                        ' A numeric fourth field on an ltype 3 or 5 record is a gas pressure
                        ' followed by a gas id; the pressure is stored and subtracted from log K,
                        ' so log K 5 with pressure 2 becomes 3.
                        Gascount += 1
                        Gaspress(Gascount) = dum1
                        Input(1, dum2)
                        Gasp_id(Gascount) = dum2

                        logkt -= Gaspress(Gascount)
                        ' Once the titrated id comes with a gas pressure, Gaspress_Only stays True
                        ' for the rest of the call and checkpoint keeps that pressure's index.
                        If id = mIdxtitr(1) Then
                            Gaspress_Only = True
                            checkpoint = Gascount
                        End If

                    End If
                    'new part to print fixed pH or fixed pe.
                    If id = 1 Then
                        ' id 1 and id 330 mark a fixed pe and a fixed pH; the log K read becomes
                        ' the system value.
                        Fxdpe = "y"
                        Systempe = logkt
                    End If
                    If id = 330 Then
                        Fxdph = "y"
                        Systemph = logkt
                    End If
                    ' Only ltype 3 ids are recorded; the index is i, so a later ltype 3 group
                    ' writes over an earlier one from position 1.
                    If ltype = 3 Then
                        idum(i) = id
                    End If
                End If
                'same location
                If ltype = 3 And mIsweep > 0 AndAlso mSweep = "ACTIVITY" AndAlso id = mIdxtitr(1) Then
                    ' For an activity sweep on the titrated id, the start value is this log K, and
                    ' the second start value is its gas pressure when one was read, otherwise 0.
                    mStartval = logkt
                    If Gaspress_Only = True Then
                        mStartval2 = Gaspress(checkpoint)
                    Else
                        mStartval2 = 0.0#
                    End If
                End If


                ' Blocks are contiguous: with Nn = 2, 0, 3 block 3 spans rows 3 to 5; empty blocks
                ' are skipped.
                iend = 0
                For k = 1 To 6 'Search if id was already defined
                    If Nn(k) <> 0 Then
                        ibgn = iend + 1 'Beginning of search range
                        iend = iend + Nn(k) 'End of search range
                        For j = ibgn To iend
                            ' On a match the file value replaces Gk when the titrated gas entry
                            ' applies or Aqflag is 0 (And binds before Or in the test); otherwise
                            ' it is added and Aqflag keeps the added amount. A zero log K never
                            ' changes Gk.
                            If Idy(j) = id Then 'Species was already defined
                                'Use value of logkt from file
                                If Gaspress_Only = True And id = mIdxtitr(1) Or Aqflag(j) = 0 Then
                                    If Math.Abs(logkt) > 1.0E-310 Then
                                        Gk(j) = logkt
                                    End If
                                Else
                                    'Sweep analysis
                                    If mIsweep > 0 And mIdxtitr(1) = id And mSweep = "ACTIVITY" Then
                                        ' In an activity sweep the start value is the summed log
                                        ' K, not the file value.
                                        mStartval = Gk(j) + logkt
                                        Gk(j) = Gk(j) + logkt
                                        Aqflag(j) = logkt
                                    Else
                                        'End sweep analysis
                                        If Math.Abs(logkt) > 1.0E-310 Then
                                            Gk(j) = Gk(j) + logkt
                                        End If
                                        Aqflag(j) = logkt
                                    End If
                                End If
                                ' Nonzero dH and dHr overwrite Dh and C; zeros keep the stored
                                ' values.
                                If Math.Abs(dhval) > 1.0E-310 Then Dh(j) = dhval
                                If Math.Abs(dHr) > 1.0E-310 Then C(j) = dHr
                                'Check if component id can be checked against Nico's database info and overwrite Nico's info if different
                                If id <= 1299 And id > 2 And ltype = 3 Then
                                    ' ltype 3 ids from 3 to 1299 are passed to dupcmp with the
                                    ' matched row.
                                    nicaid = id
                                    dupcmp(j, nicaid)
                                End If

                                'Call switcher and ignore adsorption sites
                                j1 = j
                                switcher(j1, k, ltype)
                                ' The jump skips the queueing below, so a matched id never reaches
                                ' the unit 4 pass.
                                GoTo 110 'Found id in old set
                            End If
                        Next j
                    End If
                Next k
                ' Unmatched ids are queued with their file values; nxdum 0 marks them as not yet
                ' placed.
                nxcount = nxcount + 1
                'Put constant part of equation or inequality in dummy arrays
                xdum(nxcount) = dhval
                Idydum(nxcount) = id
                gadum(nxcount) = logkt
                razdum(nxcount) = dHr
                typdum(nxcount) = ltype
                nxdum(nxcount) = 0
110:        Next i
        Loop

        nxus = nxcount

        'Put constant term in equation or inequality in right place
        If nxus <> 0 Then 'There are equations or inequalities except mass balances

            ' Kount counts queued ids resolved by the unit 4 pass; the pass ends when it equals
            ' nxus.
            Kount = 0

            ' Each unit 4 record is read in full before matching: id, name, dH, log K, five more
            ' numbers, an activity factor, n coefficient/component pairs, one more number and two
            ' strings.
            Seek(4, 1) 'Read constant part from unit 4
30:         Input(4, itype)
            Input(4, namedum)
            Input(4, dhin)
            Input(4, logkt)
            Input(4, surftens)
            Input(4, lk2in)
            Input(4, spczin)
            Input(4, dhain)
            Input(4, dhbin)
            Input(4, act)
            Input(4, n)

            For k2 = 1 To n
                Input(4, adum(k2))
                Input(4, kxdum(k2))
            Next k2
            Input(4, ccve)
            Input(4, dum3)
            Input(4, dum3)

            ' A record with id 0 is reached only while some queued id is still unplaced, because
            ' the pass stops once all are resolved, so the check aborts with error 3. A second
            ' copy of an id already placed is never matched again and also ends here.
            If itype = 0 Then
                For k2 = 1 To nxus
                    If nxdum(k2) <> 1 Then
                        Ierr = 3 ' Error in temporary database
                        Erreur()
                        Exit Sub
                    End If
                Next k2
            End If

            ' For each record only the first queued entry with that id is handled.
            For j = 1 To nxus
                If itype = Idydum(j) Then 'Equation is already defined
                    For iii = 1 To n
                        ' If any component of the reaction is not a column of the system, the
                        ' entry counts as resolved and is dropped without a row.
                        Call iadxx(kxdum(iii))
                        If Iadx = 0 Then
                            nxdum(j) = 1 'Not an element of parsec
                            GoTo 25
                        End If
                    Next iii

                    'Add equation to exchange species part of data matrix
                    in1 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6) + 1
                    ' The new row goes right after all six blocks and is counted in block 6.
                    ReDim Preserve Namn(in1)
                    Idy(in1) = itype
                    Gk(in1) = gadum(j)
                    ' A zero log K or dH from unit 1 falls back to the unit 4 value, and Gk_Orig
                    ' keeps the log K chosen.
                    If Math.Abs(Gk(in1)) <= 1.0E-310 Then Gk(in1) = logkt
                    'Added 20100201
                    Gk_Orig(in1) = Gk(in1)

                    Dha(in1) = dhain
                    Dhb(in1) = dhbin
                    Spcz(in1) = spczin
                    Dh(in1) = xdum(j)
                    If Math.Abs(Dh(in1)) <= 1.0E-310 Then Dh(in1) = dhin

                    ' A nonzero value from the input replaces C, as for a species already present.
                    If Math.Abs(razdum(j)) > 1.0E-310 Then
                        C(in1) = razdum(j)
                    End If
                    Namn(in1) = namedum
                    Alkfct(in1) = act
                    For iii = 1 To n
                        Call iadxx(kxdum(iii))

                        ' a gets each coefficient in the column iadxx finds; B is copied from a
                        ' after this pass, outside the deleted id range.
                        a(in1, Iadx) = adum(iii)
                    Next iii

                    'Call switcher to update appropriate matrix and ignore adsorption sites
                    nxdum(j) = 1 'Eq. is now an element of parsec
                    Nn(6) = Nn(6) + 1

                    k = 6
                    ltype = typdum(j)
                    ' switcher gets block 6 and the ltype the entry was queued with, not the
                    ' current group's.
                    switcher(in1, k, ltype)

                    GoTo 25 'Look for more eqs.
                End If
            Next j
            ' No queued id matches this record, so the next record is read.
            GoTo 30

25:         Kount = Kount + 1
            ' When every queued id is resolved, unit 4 is rewound for later readers.
            If Kount <> nxus Then GoTo 30
            Seek(4, 1)

        End If

        ' B copies a for columns 1 to Nnn; rows whose id is between id1 and id2 get a zeroed
        ' instead and keep their old B. With id1 greater than id2 no row is removed.
        in1 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        For j = 1 To in1
            For k2 = 1 To Nnn
                If Idy(j) >= id1 And Idy(j) <= id2 Then 'Delete selected component and all reactions involving it
                    a(j, k2) = 0
                Else
                    B(j, k2) = a(j, k2)
                End If
            Next k2
        Next j

        ' From here Kount counts adsorption rows, and Idydum is reused to list their ids.
        Kount = 0
        check = False
65:
        ' check becomes True once a text field has started the database pass, so the next visit
        ' treats the input as ended.
        If check = False Then
            Input(1, firstfield)
        Else
            firstfield = "END"
        End If

        icat = 0
        jscolx = 0
        ntype = 0

        ' A text first field ends the numeric groups. With slots 1 and 6 and Isodatabase all
        ' empty, or after the database pass, control goes to 600; otherwise the slots are read as
        ' ltype 2.
        If TypeOf firstfield Is String Then
            If Len(mAdabase(1)) = 0 And Len(mAdabase(6)) = 0 And Len(Isodatabase) = 0 Or check Then
                GoTo 600 'Finish
            Else
                ltype = 2
                check = True
                AdsorptionSpeciesFound = True
            End If
        Else
            ltype = firstfield 'Read ltype

            'Check whether ltype is recognizable
            If ltype > 6 Then
                Ierr = 5
                If Detout = 0 Then
                    Call WriteLine(6, "Error in input file; ltype = " & ltype & ", ntype = " & ntype)
                End If
                Call Erreur()
                Exit Sub
            End If

            Input(1, ntype) 'Read ntype

        End If
120:    If icat = 0 And ntype > 0 And jscolx = 0 Then 'Initialize
            ' A numeric group first reads its ntype records from unit 1 itself; when that loop
            ' ends, control returns to 120 and walks the database slots.
            jscolx = ntype
            jcolum = 1
        Else

            ' After a database source, unit 31 is closed before the next slot is tried.
            If jcolum = 31 Then
                FileClose(31)
            End If

            'Read only species in adsorption species database
130:        icat = icat + 1
            ' Slots 1 to 9 are tried in turn, and slot 10 ends the pass. An empty slot is skipped,
            ' except that slots 8 and 9 fall back to Isodatabase when it is set.
            jcoldum = 0
            If icat = 10 Then
                GoTo 65 'No more adsorption species
            End If
            If Len(mAdabase(icat)) = 0 Then
                If Len(Isodatabase) = 0 Or icat < 7.5 Then
                    GoTo 130
                End If
            End If

            ' A database source is read for up to 200 records, ending earlier at a record with id
            ' 0.
            jscolx = 200

            If Len(mAdabase(icat)) = 0 Then
                If DBopened Then
                    GoTo 130
                End If
                ' Isodatabase is opened at most once per call, and its first field is skipped.
                FileOpen(31, Isodatabase, OpenMode.Input)
                DBopened = True
                Input(31, dum4)
            Else

                Dbnamecheck(mAdabase(icat))

                ' A slot name of "no" after Dbnamecheck aborts with error 14.
                If mAdabase(icat) = "no" Then
                    Ierr = 14
                    Erreur()
                    Exit Sub
                End If

                'Open old adsorption species data base
                FileClose(31)
                FileOpen(31, mAdabase(icat), OpenMode.Input)

                'NICA has additional compound
                If Idom = 6 And icat >= 6 Then
                    ' With Idom 6, slots 6 and above skip one leading field before the records.
                    Input(31, dum4)
                End If
            End If

            jcolum = 31

        End If

        'Read data for one adsorption species
        For i = 1 To jscolx
            monodum = "n"
            bidum = "n"
            tridum = "n"
            maxcomb = 1
            mcoltyp = 0
            mark = False
            nexch = 0
            Input(jcolum, id)
            Input(jcolum, namedum)
            Input(jcolum, dhin)
            Input(jcolum, logkt)
            Input(jcolum, surftens)
            Input(jcolum, lk2in)
            Input(jcolum, spczin)
            Input(jcolum, dhain)
            Input(jcolum, dhbin)
            Input(jcolum, ccve)
            Input(jcolum, act)

            ' n above 100 flags an exchange list after the components: n = 103 means three
            ' component pairs, then a count and that many exchange pairs.
            Input(jcolum, n)
            ' id 0 ends the current source and returns to 120 for the next slot.
            If id = 0 Then GoTo 120
            If n > 100 Then
                mark = True
                n = n - 100
            End If

            For k2 = 1 To n
                Input(jcolum, adum(k2))
                Input(jcolum, kxdum(k2))
            Next k2

            If mark = True Then
                Input(jcolum, nexch)
                For k2 = 1 To nexch
                    Input(jcolum, qsdum(k2))
                    Input(jcolum, mexchdum(k2))
                Next k2
            End If

            ' jcoldum numbers the records of the current source from 1 and indexes the slot 6
            ' arrays below.
            jcoldum = jcoldum + 1

            'new haumo
            If icat = 7 And id > 11000000 And id < 11999999 And SHM_Mode = "Aqueous" And Left(namedum, 3) = "/FA" Then
                ' In aqueous mode, slot 7 names with ids from 11000001 to 11999998 that start with
                ' /FA are renamed to /HA.
                namedum = Replace(namedum, "/FA", "/HA")
            End If

            If icat > 0 Then
                ' Database records pass their id and components through SC_Correctnumbers before
                ' the lookups.
                Call SC_Correctnumbers(id, n, icat, kxdum)
            End If

            For k2 = 1 To n
                ' The coefficient of a first component 1102 or 1202 is the binding type used below
                ' (1 mono, 2 or 4 bi, 3 tri). Those ids are looked up as 1111 and 1211, and with
                ' Idom 6 in slots 6 and up a near-zero SC_Solcon raises the first lookup id by 2;
                ' kxdum itself is unchanged.
                If k2 = 1 And (kxdum(k2) = 1102 Or kxdum(k2) = 1202) Then
                    mcoltyp = adum(k2)
                End If
                If kxdum(k2) = 1102 Then
                    kxdumy = 1111
                ElseIf kxdum(k2) = 1202 Then
                    kxdumy = 1211
                Else
                    kxdumy = kxdum(k2)
                End If
                If k2 = 1 And Idom = 6 And icat >= 6 And SC_Solcon(icat) < 5.0E-15 Then
                    kxdumy = kxdumy + 2
                End If
                Call iadxx(kxdumy)

                ' A component missing from the system drops the whole record.
                If Iadx = 0 Then
                    If Detout = 0 Then
                        Call WriteLine(6, "Could not find component no.  " & kxdumy & " in species  " & namedum & " - SPECIES IGNORED")
                    End If
                    GoTo 100
                End If
            Next k2

            If kxdum(1) = 1102 Or kxdum(1) = 1202 Or kxdum(1) = 1101 Or kxdum(1) = 1201 Then
                'humin
                For k2 = 2 To n 'with each humin; gelfractions
                    ' Coefficients of 1103/1105 and 1203/1205 are scaled by the gel fractions 6
                    ' and 7, e.g. 2 with fraction 0.5 becomes 1.
                    If kxdum(k2) = 1103 Or kxdum(k2) = 1105 Then
                        adum(k2) = SHM_Gelfraction(6) * adum(k2) 'fa
                    End If
                    If kxdum(k2) = 1203 Or kxdum(k2) = 1205 Then
                        adum(k2) = SHM_Gelfraction(7) * adum(k2) 'ha
                    End If
                Next k2
                ' numdummy becomes the last j from 2 to mNumsetsi whose mComno equals the second
                ' component, else 1; with 330 as second component it keeps its earlier value.
                If kxdum(2) <> 330 Then
                    numdummy = 1
                    For j = 2 To mNumsetsi
                        If kxdum(2) = mComno(j) Then
                            numdummy = j
                        End If
                    Next j
                End If
            End If
            'Check if mcoltyp is for bi or monotype complexation of humox
            If mcoltyp >= 1 Then
                mLk2 = lk2in
            End If

            ' maxcomb is the number of rows this record makes. Without heterogeneity data the
            ' count comes from the table for the second component (8 for 330); otherwise it is
            ' multiplied by SHM_Hetsitei, e.g. 8 × 3 = 24.
            If mcoltyp = 1 Then
                'monotype humox binding
                monodum = "y"
                If kxdum(1) = 1102 Or kxdum(1) = 1202 Then
                    If mLk2ind(1) = 0 And Len(mAdabase(6)) = 0 And Len(mAdabase(7)) = 0 Then
                        If kxdum(2) = 330 Then
                            maxcomb = 8
                        Else
                            maxcomb = mMonos(numdummy)
                        End If
                    Else
                        If kxdum(2) = 330 Then
                            maxcomb = 8 * SHM_Hetsitei
                        Else
                            maxcomb = SHM_Hetsitei * mMonos(numdummy)
                        End If
                    End If
                End If

            ElseIf mcoltyp = 2 Or mcoltyp = 4 Then
                'bidentate humox binding
                bidum = "y"
                ' Bidentate: 1102 tests mLk2ind(1) and slot 6, 1202 tests mLk2ind(2) and slot 7; a
                ' name ending in (cat) always gives SHM_Hetsitei × 6 rows.
                If kxdum(1) = 1102 Then
                    If mLk2ind(1) = 0 And Len(mAdabase(6)) = 0 Then
                        maxcomb = mBinos(numdummy)
                    Else
                        maxcomb = SHM_Hetsitei * mBinos(numdummy)
                    End If
                    If Right(namedum, 5) = "(cat)" Then
                        maxcomb = SHM_Hetsitei * 6
                    End If
                ElseIf kxdum(1) = 1202 Then

                    If mLk2ind(2) = 0 And Len(mAdabase(7)) = 0 Then
                        maxcomb = mBinos(numdummy)
                    Else
                        maxcomb = SHM_Hetsitei * mBinos(numdummy)
                    End If
                    If Right(namedum, 5) = "(cat)" Then
                        maxcomb = SHM_Hetsitei * 6
                    End If
                End If

            ElseIf mcoltyp = 3 Then
                'tridentate humox binding
                tridum = "y"
                ' Tridentate counts follow the same tests with mTrinos.
                If kxdum(1) = 1102 Then
                    If mLk2ind(1) = 0 And Len(mAdabase(6)) = 0 Then
                        maxcomb = mTrinos(numdummy)
                    Else
                        maxcomb = SHM_Hetsitei * mTrinos(numdummy)
                    End If

                ElseIf kxdum(1) = 1202 Then
                    If mLk2ind(2) = 0 And Len(mAdabase(7)) = 0 Then
                        maxcomb = mTrinos(numdummy)
                    Else
                        maxcomb = SHM_Hetsitei * mTrinos(numdummy)
                    End If
                End If
            End If

            'declaration of syncombs
            'SHM_Humoxcomplex: Amount of different humox complexes
            '1102 & 1101=CK
            '1202 & 1201=HA
            'SHM_Component1(SHM_Humoxcomplex):Element id of component1
            'SHM_Idyh(SHM_Humoxcomplex,hs1+2,hs2+1):Element id of syncomplex
            'SHM_Comp2(SHM_Humoxcomplex,hs1+2,hs2+1):Element id of component2

            If kxdum(1) > 810 And kxdum(1) < 859 And (kxdum(2) = 1102 Or kxdum(2) = 1202) Then
                ' A first component from 811 to 858 bound to 1102 or 1202 opens a new humox
                ' complex entry, but only when 1111 or 1211 is a column of the system.
                idtmp = 1111
                iadxx(idtmp)
                i1 = Iadx
                idtmp = 1211
                iadxx(idtmp)
                If i1 <> 0 Or Iadx <> 0 Then
                    SHM_HSsiteident(bidum, monodum, maxcomb, adum)
                    SHM_Humoxcomplex += 1
                    SHM_Component1(SHM_Humoxcomplex) = kxdum(1)
                End If
            End If

            'Multiply all gaps with polyelectrolyte
            If Idom = 5 And SHM_Mode = "Suspension" And (kxdum(1) = 1102 Or kxdum(1) = 1202 Or kxdum(1) = 1101 Or kxdum(1) = 1201) Then
                'the "CK" and "HA" are in solution
                If icat = 6 Then
                    ' Slot 6 records keep log K, name and mLk2 by record number; a slot 7 record
                    ' with the same name gets weighted sums, e.g. fractions 0.4 and 0.6 with log K
                    ' 2 and 3 give 0.8 + 1.8 = 2.6.
                    If jcoldum > UBound(jxdum) Then ReDim Preserve jxdum(jcoldum) : ReDim Preserve xcons(jcoldum) : ReDim Preserve rlk2dum(jcoldum)
                    xcons(jcoldum) = logkt
                    jxdum(jcoldum) = namedum
                    rlk2dum(jcoldum) = mLk2

                ElseIf icat = 7 Then
                    ' Each stored name equal to this one is applied in turn, each time to the
                    ' already blended value.
                    iii = 1
                    Do
                        If namedum = jxdum(iii) Then
                            logkt = mfFAinSolidHS * xcons(iii) + mfHAinSolidHS * logkt
                            mLk2 = mfFAinSolidHS * rlk2dum(iii) + mfHAinSolidHS * mLk2
                        End If
                        iii += 1
                    Loop Until iii > UBound(jxdum)
                End If 'icat
            End If
            'Same location
            jscolall = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
            ' An id already in any block skips the record with a message; under NICA_Susp the
            ' check is not made.
            For iii = 1 To jscolall
                If NICA_Susp = True Then
                    Exit For
                End If
                If Idy(iii) = id Then
                    If Detout = 0 Then
                        'Component was already defined
                        Call WriteLine(6, "There is a species in the thermodynamic database with this same ID: " & id & " - SPECIES IGNORED")
                    End If
                    GoTo 100
                End If
            Next iii
            'end same location
            For kk = 1 To maxcomb
                'For instance, one comp may have both monodentate, bidentate, and tridentate complex
                'This wil create 3 species in a set if no int part in binding energy is defined
                If Idom = 6 Then
                    ' With Idom 6, every row of a slot 9 record is skipped when SC_Solcon(7) is
                    ' exactly 1e-16, and outside NICA_Susp the first row is skipped when the
                    ' slot's own SC_Solcon is.
                    If (icat = 9 And SC_Solcon(7) = 1.0E-16) OrElse (Not NICA_Susp AndAlso (SC_Solcon(icat) = 1.0E-16 And kk = 1)) Then
                        GoTo 99
                    End If
                End If

                jscolall = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6) + 1 'This is the row number of the last exchanger or surface complex defined
                ' Rows are capped at 4000; more aborts with error 2.
                If jscolall > 4000 Then
                    Ierr = 2
                    Erreur()
                    Exit Sub
                End If
                Idy(jscolall) = id
                Gk(jscolall) = logkt
                Dha(jscolall) = dhain
                Dhb(jscolall) = dhbin
                Spcz(jscolall) = spczin
                Dh(jscolall) = dhin


                ' And binds before Or here, so the test means one of three isotherm models, or
                ' Idom 6 with a first component from 1341 to 1359. The Iso_ arrays are kept 20
                ' entries beyond the newest row.
                If Isomodeltype = "Langmuir-Freundlich" Or Isomodeltype = "NICA" Or Isomodeltype = "Temkin" Or Idom = 6 And kxdum(1) >= 1341 And kxdum(1) <= 1359 Then

                    ' Store components for Langmuir-Freundlich isotherm
                    ReDim Preserve Iso_id1(jscolall + 20)
                    ReDim Preserve Iso_ncomp(jscolall + 20)
                    ReDim Preserve Iso_logk(jscolall + 20)
                    ReDim Preserve Iso_Expm(jscolall + 20)
                    ReDim Preserve Iso_id2(jscolall + 20)
                    Iso_Expm(jscolall) = lk2in
                    mCalledfromintype = True
                    Iso_ncomp(jscolall) = 1
                    ' Temkin takes the first component as the isotherm species, the others the
                    ' second; a following component below 1000 becomes the second species.
                    ' Example: components 1321, 330, 811 under NICA give Iso_id1 330 and Iso_id2
                    ' 811.
                    If Isomodeltype = "Temkin" Then
                        ii = 1
                    Else
                        ii = 2
                    End If

                    Iso_id1(jscolall) = kxdum(ii)
                    Iso_logk(jscolall) = Gk(jscolall)
                    If n >= ii + 1 And kxdum(ii + 1) < 1000 Then
                        Iso_id2(jscolall) = kxdum(ii + 1)
                        Iso_ncomp(jscolall) = 2
                    End If
                End If

                If Isomodeltype = "NICA" Then
                    ' For NICA, Dh is cleared, surftens goes to Maxgk, and dhin of site 1321 or
                    ' 1322 sets Iso_p(1) or Iso_p(2).
                    Dh(jscolall) = 0
                    Maxgk(jscolall) = surftens
                    'put p in for nica
                    If kxdum(1) = 1321 Then
                        Iso_p(1) = dhin
                    End If
                    If kxdum(1) = 1322 Then
                        Iso_p(2) = dhin
                    End If
                End If

                ReDim Preserve Namn(jscolall)
                Namn(jscolall) = namedum
                ' Under NICA_Susp, slot 6 and 7 rows get ids raised by 20000 and the suffix "(s)".
                ' The first component moves 2 ids up, once per record, before its coefficient is
                ' written below.
                If NICA_Susp Then
                    If icat = 6 Or icat = 7 Then
                        If kk = 1 Then kxdum(1) = kxdum(1) + 2

                        Idy(jscolall) = Idy(jscolall) + 20000
                        Namn(jscolall) = Namn(jscolall) & "(s)"
                    ElseIf icat >= 8 Then
                        Namn(jscolall) = Namn(jscolall) & "(aq)"
                    End If
                End If

                'Works only with HMSPE
                If SHM_Mode = "Suspension" Then
                    ' In suspension mode, a first component from 1101 to 1198 adds (aq) to the
                    ' name, and one from 1201 to 1298 adds (s).
                    If kxdum(1) > 1100 And kxdum(1) < 1199 Then
                        Namn(jscolall) = Namn(jscolall) & "(aq)"
                    End If
                    If kxdum(1) > 1200 And kxdum(1) < 1299 Then
                        Namn(jscolall) = Namn(jscolall) & "(s)"
                    End If
                End If

                Alkfct(jscolall) = act
                If monodum = "y" Then
                    SHM_Monodentate(logkt, jscolall, id, numdummy, kk, syncomp, kxdum)
                End If

                If bidum = "y" Then
                    'Work possible syncombs
                    SHM_Bidentate(logkt, jscolall, id, n, numdummy, kk, syncomp, adum, kxdum, mcoltyp)
                End If

                ' tridentate
                If tridum = "y" Then
                    SHM_Tridentate(logkt, jscolall, id, n, numdummy, kk, syncomp, adum, kxdum)
                End If

                ' Runs only when monodum or bidum hold "ys"; this routine itself assigns only "n"
                ' and "y" to them. The row id is then filed under the current humox complex.
                If monodum = "ys" Or bidum = "ys" Then
                    'Work impossible syncombs
                    If monodum = "ys" Then
                        SHM_Monosurf(syncompim, jscolall, id, numdummy, kk, syncomp, kxdum)
                    Else
                        SHM_Bisurf(syncompim, jscolall, id, n, numdummy, kk, syncomp, adum, kxdum)

                    End If

                    SHM_Idyh(SHM_Humoxcomplex, syncomp, syncompim) = Idy(jscolall)
                    'Same componentID for impossible complexes (case for bident only)
                    SHM_Comp2(SHM_Humoxcomplex, syncomp, syncompim) = kxdum(2)

                End If
                Kount = Kount + 1
                Idydum(Kount) = Idy(jscolall)
                'icseh: Indicates if there is a double protonation

                icseh = 0
                ' icseh is 1 when the second component is one of the nine listed ids; the test
                ' does not depend on k2.
                For k2 = 1 To n
                    If kxdum(2) = 811 Or kxdum(2) = 812 Or kxdum(2) = 816 Or kxdum(2) = 821 Or kxdum(2) = 822 Or kxdum(2) = 826 Or kxdum(2) = 831 Or kxdum(2) = 832 Or kxdum(2) = 836 Then

                        icseh = 1
                    End If

                    iadxx(kxdum(k2))
                    icol = Iadx
                    ' Both a and B get the coefficient; exchange pairs below then overwrite B in
                    ' their columns only.
                    a(jscolall, icol) = adum(k2)
                    B(jscolall, icol) = adum(k2)
                Next k2
                'adsorbing protons
                If mark Then
                    For k2 = 1 To nexch
                        iadxx(mexchdum(k2))
                        icol = Iadx
                        B(jscolall, icol) = qsdum(k2)
                    Next k2
                End If
                'workgaps
                If Idy(jscolall) > 8100000 And Idy(jscolall) < 8599999 Then
                    ' Rows with ids from 8100001 to 8599998 are corrected by log10 of T. Without
                    ' icseh and with a coefficient above 1.5, Gk drops by (coefficient − 1)·log10
                    ' T: coefficient 2 and T 0.001 raise Gk by 3. With icseh 1, Gk drops by
                    ' a1·log10 T1 + a2·log10 T2 − log10(T1 + T2); with T1 = T2 = 0.001 and a1 = a2
                    ' = 1 it rises by about 3.30.
                    If adum(1) > 1.5 And icseh = 0 Then
                        iadxx(kxdum(1))
                        icol = Iadx
                        Gk(jscolall) = Gk(jscolall) - (adum(1) - 1) * Log10(T(icol))
                    ElseIf icseh = 1 Then
                        iadxx(kxdum(1))
                        icol = Iadx
                        iadxx(kxdum(2))
                        icol2 = Iadx

                        g1 = Log10(T(icol))
                        g2 = Log10(T(icol2))
                        g8 = T(icol) + T(icol2)
                        g3 = Log10(g8)
                        logkts = adum(1) * g1 + adum(2) * g2 - g3
                        Gk(jscolall) = Gk(jscolall) - logkts
                    End If
                End If

                'humic acids
                If Idy(jscolall) > 11000000 And Idy(jscolall) < 12999999 Then
                    'Only active for humic/fulvic acid complexation
                    If kxdum(1) > 1110 And kxdum(1) < 1299 And (kxdum(2) > 1110 And kxdum(2) < 1299) Then
                        ' Humic rows with two site components from 1111 to 1298 get the same
                        ' correction over two site columns, or three for tridentate.
                        iadxx(kxdum(1))
                        icol = Iadx
                        iadxx(kxdum(2))
                        icol2 = Iadx

                        If mcoltyp = 3 Then
                            iadxx(kxdum(3))
                            icol3 = Iadx
                            g1 = Log10(T(icol))
                            g2 = Log10(T(icol2))
                            g3 = Log10(T(icol3))
                            g8 = T(icol) + T(icol2) + T(icol3)
                            g9 = Log10(g8)
                            logkts = adum(1) * g1 + adum(2) * g2 + adum(3) * g3 - g9
                            Gk(jscolall) = Gk(jscolall) - logkts
                        ElseIf mcoltyp = 2 Or mcoltyp = 4 Then

                            g1 = Log10(T(icol))
                            g2 = Log10(T(icol2))
                            g8 = T(icol) + T(icol2)
                            g3 = Log10(g8)
                            logkts = adum(1) * g1 + adum(2) * g2 - g3
                            Gk(jscolall) = Gk(jscolall) - logkts
                        End If
                    End If
                End If

                ' Gk_Orig keeps log K after all corrections.
                Gk_Orig(jscolall) = Gk(jscolall)

                ' Every row made, one for each kk, is counted in block 6 and passed to switcher
                ' with the current ltype.
                k = 6
                Nn(6) = Nn(6) + 1

                'Update appropriate matrix and process possible adsorption sites
                switcher(jscolall, k, ltype)
99:         Next kk
100:    Next i
        ' Back to 120: the next slot, or the database pass after a numeric group.
        GoTo 120

600:
        'put NICA species in order of moles
        If Nn(3) >= 2 And AdsorptionSpeciesFound = True Then
            ' Block 3 rows are walked in order, and the row holding the dum-th id of idum is
            ' passed with the target row to exrow, unless it is already there or has no row.
            ' Example: idum 330 then 1, with block 3 starting at row 5, sends the row of 330 to
            ' row 5 first.
            istart = Nn(1) + Nn(2) + 1
            iend2 = Nn(1) + Nn(2) + Nn(3)
            dum = 0
            For j = istart To iend2
                dum = dum + 1
                iadyy2(idum(dum))
                irow = Iady
                k = j
                ' An id that got no row (a component missing) has nothing to move.
                If irow <> k And irow <> 0 Then
                    exrow(irow, k)
                End If
            Next j

        End If 'adsorption species found

        ' The row of id 2 is passed to switcher as block 1, ltype 3, after every other row is
        ' placed.
        iadyy(2)
        k = 1
        ltype = 3
        j1 = Iady
        switcher(j1, k, ltype)

        jscolall = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        ' ReDim without Preserve drops the earlier contents of Gc and sizes it to the final row
        ' count.
        ReDim Gc(jscolall)
        FileClose(4)

    End Sub

End Module

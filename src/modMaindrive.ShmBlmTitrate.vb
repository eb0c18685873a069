Partial Module modMaindrive
    '---------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------

    '--------------------------------------------------------------------------------------
    'SHM_gelspecies
    Public Sub SHM_Gelspecies(ByRef i As Integer, ByRef vmt21 As Boolean)
        'formal routine
        Dim xgk, s3, zact As Single
        Dim iio, iprt, nupts As Integer
        Dim n As Short
        Dim xhag, xhbg As Single
        Dim xa, dhg As Double
        Dim name, vmt1, vmt2 As String
        Dim xpk1, xlk1, xalfct As Single
        Dim coef(12) As Single
        Dim ido(12) As Integer

        ChDir(Rundirectory)
        FileOpen(19, Rundirectory & "\gelbase.txt", OpenMode.Input)
' The iio = 0 check comes only after a whole record is read, so the closing record must have the
' same field layout as the others.
Line1:
        Input(19, iio)
        Input(19, name)
        Input(19, dhg)
        Input(19, xa)
        Input(19, xpk1)
        Input(19, xlk1)
        Input(19, zact)
        Input(19, xhag)
        Input(19, xhbg)
        Input(19, xalfct)
        Input(19, nupts)

        ' nupts must not exceed 12, the bound of coef and ido.
        For iprt = 1 To nupts
            Input(19, coef(iprt))
            Input(19, ido(iprt))
        Next iprt
        Input(19, s3)
        Input(19, vmt1)
        Input(19, vmt2)

        'check if the end of the data file has been reached - real small hitch to get out
        If iio = 0 Then
            FileClose(19)
            Exit Sub
        End If
        'Look for amines for FA. If none, do not consider the gelspecies
        For iprt = 1 To nupts
            iadxx(ido(iprt))
            If Iadx = 0 Then
                GoTo Line1
            End If
        Next iprt
        i = i + 1
        ReDim Preserve Namn(i)
        ' More than 4000 species sets Ierr = 2.
        If i > 4000 Then
            Ierr = 2
            Erreur()
            Exit Sub
        End If
        Idy(i) = iio
        'modify array size

        'assign data to arraies
        Dha(i) = xhag
        Dhb(i) = xhbg
        Spcz(i) = zact
        Dh(i) = dhg
        ' In suspension mode, the name gets the FA label and a phase suffix taken from its first
        ' component.
        If SHM_Mode = "Suspension" Then 'ajoute protection si non amine melange ne gonfle pas
            name = Replace(name, "/HA", "/FA")
            If ido(1) = 1398 Then
                name = name & "(aq)"
            Else
                name = name & "(s)"
            End If
        End If
        Namn(i) = name

        ' The log value is stored as a constant, so xpk1 = 2 gives 100.
        Maxgk(i) = (10 ^ xpk1)
        Alkfct(i) = xalfct
        For n = 1 To nupts
            iadxx(ido(n))
            modTorledor.a(i, Iadx) = coef(n)
        Next
        ' The first component decides whether the HA or the FA constant is used.
        If ido(1) = 1399 Then xgk = mLogkch Else xgk = mLogkcf
        ' Gk = coef(1) * logK + xa - log10(coef(1)). For example, coef(1) = 2, logK = -3 and xa =
        ' 1 give -5.301.
        Gk(i) = (coef(1) * xgk + xa) - Log10(CDbl(coef(1)))
        GoTo Line1
    End Sub
    '--------------------------------------------------------------------------------------
    'BLM_readBLMdatabase
    Public Sub BLM_Readspecies(ByRef i As Integer, ByVal blmdatabase As String)
        'formal routine
        Dim zact As Single
        Dim iio, iprt, nupts As Integer
        Dim n As Short
        Dim xhag, xhbg As Single
        Dim xa, dhg As Double
        Dim name As String
        Dim xpk1, xlk1, xalfct As Single
        Dim coef(12) As Single
        Dim ido(12) As Integer

        'read file for title and first line
        ChDir(Rundirectory)
        FileOpen(20, blmdatabase, OpenMode.Input)
        ' The header is two text fields and one number; xpk1 is overwritten by each record.
        Input(20, name)
        Input(20, name)
        Input(20, xpk1)
Line1:  'read the data file
        Input(20, iio)
        Input(20, name)
        Input(20, dhg)
        Input(20, xa)
        Input(20, xpk1)
        Input(20, xlk1)
        Input(20, zact)
        Input(20, xhag)
        ' This format holds one extra field here, and only the second value is kept.
        Input(20, xhbg)
        Input(20, xhbg)
        Input(20, xalfct)
        Input(20, nupts)

        For iprt = 1 To nupts
            Input(20, coef(iprt))
            Input(20, ido(iprt))
        Next iprt

        'check if the end of the data file has been reached - real small hitch to get out
        If iio = 0 Then
            FileClose(20)
            Exit Sub
        End If
        'Look for amines for FA. If none, do not consider the gelspecies
        For iprt = 1 To nupts
            iadxx(ido(iprt))
            If Iadx = 0 Then
                GoTo Line1
            End If
        Next iprt
        i = i + 1
        ReDim Preserve Namn(i)
        If i > 4000 Then
            Ierr = 2
            Erreur()
            Exit Sub
        End If
        Idy(i) = iio
        Dha(i) = xhag
        Dhb(i) = xhbg
        ' Unlike gel species, xa is used unchanged as the constant.
        Gk(i) = xa
        Spcz(i) = zact
        Dh(i) = dhg
        If xlk1 = 1 Then Aqflag2(i) = 2 Else Aqflag2(i) = 0
        Namn(i) = name
        Maxgk(i) = (10 ^ xpk1)
        Alkfct(i) = xalfct
        For n = 1 To nupts
            iadxx(ido(n))
            modTorledor.a(i, Iadx) = coef(n)
        Next
        GoTo Line1
    End Sub
    '--------------------------------------------------------------------------------------
    'Titrate
    Public Sub Titrate(ByRef i As Integer, ByRef j As Integer, ByRef pdinitial As Integer)
        'formal element
        Dim ix1 As Double
        Dim ifr, m, n As Integer

        ' Each stored original total is restored once and then cleared. The flag drops to 1 at the
        ' first entry, so later entries in the same pass are marked "y".
        For n = 1 To 120
            If Tttorig(n) > 0 And Tttorigflag >= 1 Then
                T(n) = Tttorig(n)
                If Tttorigflag = 1 Then Tdissolved(n) = "y"
                If Tttorigflag = 2 Then Tdissolved(n) = "t"
                Tttorig(n) = 0
                Tttorigflag = 1
            End If
        Next n
        'check activity sweep
        If mSweep = "ACTIVITY" And mMulgen = "Sweep - increment" Then
            iadxx(mIdxtitr(1))
            j = Iadx
            Titrate_Findcomp(i)
            'calculate value of concentration
            If j <> 0 Then
                Gx(j) = -mUvalue(Iprob)
                X(j) = 10 ^ Gx(j)
            End If
            Gk(i) = mUvalue(Iprob)
            ' A swept gas is listed with the partial pressure of the point.
            For n = 1 To Gascount
                If Gasp_id(n) = Namn(i) Then Gaspress(n) = mUvalue2(Iprob)
            Next n
            'apply aqueous phase array
            If Aqflag(i) > 0 And Iprob > 1 Then
                Aqflag(i) = Aqflag(i) + mValinc
            End If

            'modify a secondary di-agram calculation within titration - primary is bsaedone using i = comp ID # (eg idx = 1301 )
            'corrected so that secondary di-agram is calculated in all cases of H/OH/Qase-L or HQase-L
            If DI_Diagram = True And pdinitial = 1 Then
                iadxx(mDI_Compid)
                j = Iadx
                iadyy(mDI_Compid)
                m = Iady
                'calculate value of concentration
                If j <> 0 Then
                    Gx(j) = mDvalue(mDprob)
                    X(j) = 10 ^ Gx(j)
                End If
                Gk(m) = -mDvalue(mDprob)
            End If

            'check total conc
        ElseIf mSweep = "TOTAL CONC" And mMulgen = "Sweep - increment" Or mMulgen = "Titration/mixing" Then
            ' This reads as (Iprob >= 2 And no second titration) Or (Iprob >= 3 And second
            ' titration). From then on, the starting volume is the total volume o of the previous
            ' point.
            If Iprob > 1.5 And mTitrsecond = 0 Or Iprob > 2.5 And mTitrsecond = 1 Then
                mVolorigsolution = o 'volume atr start of second titration initialized as vol of first titration + vol of initial solution
            End If
            'volume adjustments for titr/mix
            If mMulgen = "Titration/mixing" Then
                ' With a second titration, the first point returns before any dilution.
                If mTitrsecond = 1 And Iprob = 1 Then
                    Exit Sub
                Else
                    ' Each point dilutes the totals by mVolorigsolution / o. For example, 100 + 10
                    ' gives o = 110 and a factor of about 0.909.
                    o = mVolorigsolution + mVoltitrant
                    For j = 1 To Nnn
                        If Idx(j) = 1103 Or Idx(j) = 1105 Or Idx(j) = 1398 Or Idx(j) = 1203 Or Idx(j) = 1205 _
                        Or Idx(j) = 813 Or Idx(j) = 814 Or Idx(j) = 815 Or Idx(j) = 823 Or Idx(j) = 824 _
                        Or Idx(j) = 825 Then
                            'do not consider Cl- for titr/mix
                            T(j) = 0.0000000000000001
                        Else
                            T(j) = T(j) * mVolorigsolution / o
                        End If
                    Next j
                    Titrate_Volume(mVolorigsolution / o)
                End If
            End If

            'existing code for cs sweep sweep-increment only
            If mMulgen = "Sweep - increment" Then
                'check total conc
                iadxx(mIdxtitr(1))
                j = Iadx
                Titrate_Findcomp(i)
                'calculate concentration
                If j <> 0 Then
                    If Idom = 5 Or Idom = 6 Then
                        ' ix1 is the ratio of new to old total and is set only when Idom is 5 or
                        ' 6. T(j) must be nonzero here, and the carbonate scaling below reuses
                        ' ix1.
                        ix1 = mUvalue(Iprob) / T(j)
                    End If
                    T(j) = mUvalue(Iprob)
                End If
                'check if carbonate but if it is already included
                If mIdxtitr(1) = 1100 And Iprob >= 2 Then
                    'carbonate needs to be vol x conc for Cs before going to SHM
                    For ifr = 1111 To 1179
                        'match x and y
                        iadxx(ifr)
                        If Iadx > 0 Then
                            T(Iadx) = ix1 * T(Iadx)
                        End If
                    Next ifr
                    If SC_Solcon(7) > 0 Then
                        'also modify for complexes (mg2co3, Caco30 etc)
                        For ifr = 1211 To 1279
                            'match x and y
                            iadxx(ifr)
                            If Iadx > 0 Then
                                T(Iadx) = ix1 * T(Iadx)
                            End If
                        Next ifr
                    End If
                    'calculates FA and HA CO3 sites also
                    SHM_Sitconcfa = ix1 * SHM_Sitconcfa
                    SHM_Sitconcha = ix1 * SHM_Sitconcha
                    SC_Solcon(6) = ix1 * SC_Solcon(6)
                    SC_Solcon(7) = ix1 * SC_Solcon(7)
                ElseIf mIdxtitr(1) = 1340 And Iprob >= 2 Then
                    'add in Na2CO3 added amounts (from total rules of Cs
                    For ifr = 1341 To 1359
                        'match x and y
                        iadxx(ifr)
                        If Iadx > 0 Then
                            T(Iadx) = ix1 * T(Iadx)
                        End If
                    Next ifr
                    SC_Solcon(6) = ix1 * SC_Solcon(6)
                    SC_Solcon(7) = ix1 * SC_Solcon(7)
                End If


            Else 'total conc normal sweep - if not increment
                'sweeps comprised of two titrants - the loop catches the second titrant
                'associated with the titr/mix calculation
                ix1 = mUvalue(1)
                For n = 1 To mNctitr
                    iadxx(mIdxtitr(n))
                    j = Iadx
                    T(j) = T(j) + ix1 * mStotitr(n) * mVoltitrant / o
                Next n
            End If
        ElseIf mMulgen = "Evaporation" Then
            ' The point's concentration factor multiplies the original totals, which from the
            ' second point on already carry the factor of the point before.
            ix1 = mSweepva(Iprob)
            If Iprob > 1 Then ix1 = ix1 / mSweepva(Iprob - 1)
            For j = 1 To Nnn
                T(j) = T(j) * ix1
            Next j
            Titrate_Volume(ix1)
        ElseIf mMulgen = "Sweep - no increment" Then
            ' The swept component heads the sweep table as Coname(1), H+ as "pH" and e- as "pe".
            ' A list of totals sets its total; otherwise the value is its fixed -log activity, as
            ' in an activity sweep.
            For j = 1 To Nnn
                iadyy(Idx(j))
                If Namn(Iady) = Coname(1) Or Coname(1) = "pH" And Idx(j) = 330 Or Coname(1) = "pe" And Idx(j) = 1 Then mIdxtitr(1) = Idx(j)
            Next j
            iadxx(mIdxtitr(1))
            j = Iadx
            If mOnlymultioption = "TD" Then
                T(j) = mSweepva(Iprob)
            Else
                Titrate_Findcomp(i)
                Gx(j) = -mSweepva(Iprob)
                X(j) = 10 ^ Gx(j)
                Gk(i) = mSweepva(Iprob)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Changes the concentrations of the solids and of the diffuse-layer sites by the factor that
    ''' a change of volume gives the totals.
    ''' </summary>
    Sub Titrate_Volume(ByVal factor As Double)
        Dim j As Integer
        'allow volume adjustment for CO3 buffer also for titr/mix
        If Idom = 5 Then
            SC_Solcon(6) = SC_Solcon(6) * factor
            SC_Solcon(7) = SC_Solcon(7) * factor
        End If
        'allow total conc adjustments for surface sites for Titr/mix
        For j = 1 To SC_Numads
            SC_Solcon(j) = SC_Solcon(j) * factor
        Next j
        'allow total conc for DDLM sites for titr/mix
        For j = Nn(1) + Nn(2) + Nn(3) + 1 To Nn(1) + Nn(2) + Nn(3) + Nn(4)
            C(j) = C(j) * factor
        Next j
    End Sub
    '--------------------------------------------------------------------------------------
    Public Sub SHM_readshmsites(ByRef cdabase As String, ByRef sitedabase As String)
        Dim j, i As Integer
        ' name is sized 10, so at most 10 site sets are read.
        Dim name(10) As String


        'opens the sit file
        FileOpen(16, sitedabase, OpenMode.Input)
        Input(16, mNumsetsi)

        ' Each set has a name, three counts, and then its mono, bi and tri site lists.
        For j = 1 To mNumsetsi
            Input(16, name(j))
            Input(16, mMonos(j))
            Input(16, mBinos(j))
            Input(16, mTrinos(j))

            For i = 1 To mMonos(j)
                Input(16, mMonsite(j, i))
            Next i
            For i = 1 To mBinos(j)
                Input(16, mBidsite1(j, i))
                Input(16, mBidsite2(j, i))
            Next i
            For i = 1 To mTrinos(j)
                Input(16, mTrisite1(j, i))
                Input(16, mTrisite2(j, i))
                Input(16, mTrisite3(j, i))
            Next i
        Next j

        Input(16, SHM_Hetsitei)
        For i = 1 To SHM_Hetsitei
            Input(16, mSitefraction(i))
        Next i
        FileClose(16)

        'look for the adad site in the database
        SHM_searchcomp(cdabase, name)

    End Sub
    '--------------------------------------------------------------------------------------
    Public Sub SHM_searchcomp(ByRef cdabase As String, ByRef sitename() As String)
        Dim ii As Short
        Dim j, idg As Integer
        Dim dum1, xpka, xlka As Single
        Dim dum2 As String

        'saves time - same check in larger routine
        If mNumsetsi < 1.5 Then Exit Sub

        ' File 3 must already be open and is rewound for each set; at most 400 six-field records
        ' are scanned.
        Seek(3, 1)
        For ii = 2 To mNumsetsi
            For j = 1 To 400
                Input(3, idg)
                Input(3, dum2)
                Input(3, xpka)
                Input(3, xlka)
                Input(3, dum1)
                Input(3, dum1)
                If EOF(3) Then
                    mComno(ii) = idg
                    Exit For
                Else
                    ' If no name matches, mComno keeps the id of the last record read.
                    mComno(ii) = idg
                    'check sitename
                    If Trim(dum2) = sitename(ii) Then Exit For
                End If
            Next j
            Seek(3, 1)
        Next ii
        Exit Sub
    End Sub
    '--------------------------------------------------------------------------------------
    'SHM_Monosurf
    Public Sub SHM_Monosurf(ByRef hetsiteb As Integer, ByRef i As Integer, ByRef idyt As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef idt() As Integer)
        'monofunctional sites only
        'formal elements
        Dim inc As Integer

        'check if charged surface - if not then assume complexation constants are the same
        If idt(2) > 1200 Then
            inc = 100
        Else
            inc = 0
        End If
        'determine to which hetero site the locad surf complex belongs
        If r10 < 4.5 Then
            r100 = r10
            hetsiteb = 1
        ElseIf r10 < 8.5 Then
            r100 = r10 - 4
            hetsiteb = 2
        ElseIf r10 < 12.5 Then
            r100 = r10 - 8
            hetsiteb = 3
        Else
            r100 = r10 - 12
            hetsiteb = 4
        End If
        Gk(i) = Gk(i) + mLogkfa(r100)
        'figure out the ident number in the database
        If r10 = 1 Then
            idtu = 1110 + inc
        ElseIf r10 = 5 Then
            idtu = 1130 + inc
        ElseIf r10 = 9 Then
            idtu = 1150 + inc
        ElseIf r10 = 13 Then
            idtu = 1170 + inc
        End If
        idt(2) = idtu + r100
        Idy(i) = idyt + r10
    End Sub
    '--------------------------------------------------------------------------------------
    'SHM_Bisurf
    Public Sub SHM_Bisurf(ByRef hetsiteb As Integer, ByRef i As Integer, ByRef idyt As Integer, ByRef incmp As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef at() As Single, ByRef idt() As Integer)
        'bifunctional surface sites
        'local formal elements
        Dim inc, j, k As Short
        Dim int As Integer

        If idt(2) > 1200 Then  'charged surface
            int = 100
        Else
            int = 0
        End If
        ' At the first position, at and idt are shifted up one place to make room.
        If r10 = 1 Then
            incmp = incmp + 1
            'pour count noncharged species
            For n As Integer = incmp To 4 Step -1
                'idt and at are originally dimensioned as 6 but 4 all that is needed for H+ + 3 bidents model
                at(n) = at(n - 1)
                idt(n) = idt(n - 1)
            Next n
        End If
        at(2) = 1
        at(3) = 1
        ' With mBinos = 3, the bounds are 4, 7 and 10: r10 from 1 to 3 is site 1, 4 to 6 is site
        ' 2, and so on.
        j = mBinos(nosetsi) + 1
        k = 2 * mBinos(nosetsi) + 1
        inc = 3 * mBinos(nosetsi) + 1
        'determine to which hetero site the bidentate surf complex belongs to
        If r10 < j Then
            r100 = r10
            hetsiteb = 1
        ElseIf r10 < k Then
            r100 = r10 - mBinos(nosetsi)
            hetsiteb = 2
        ElseIf r10 < inc Then
            r100 = r10 - 2 * mBinos(nosetsi)
            hetsiteb = 3
        Else
            r100 = r10 - 3 * mBinos(nosetsi)
            hetsiteb = 4
        End If
        'figure out the ident number in the database
        If r10 = 1 Then
            idtu = 1110 + int
        ElseIf r10 = mBinos(nosetsi) + 1 Then
            idtu = 1130 + int
        ElseIf r10 = 2 * mBinos(nosetsi) + 1 Then
            idtu = 1150 + int
        ElseIf r10 = 3 * mBinos(nosetsi) + 1 Then
            idtu = 1170 + int
        End If
        ' A bidentate complex takes the log K of both of its sites.
        Gk(i) = Gk(i) + mLogkfa(mBidsite1(nosetsi, r100)) + mLogkfa(mBidsite2(nosetsi, r100))
        idt(2) = idtu + mBidsite1(nosetsi, r100) 'surface site number 1
        idt(3) = idtu + mBidsite2(nosetsi, r100) 'surface site number 2
        Idy(i) = idyt + r10
    End Sub
    '--------------------------------------------------------------------------------------
    Public Sub SHM_HSsiteident(ByRef bide As String, ByRef mono As String, ByRef r1 As Integer, ByRef at() As Single)
        'SHM_HSsiteident

        If at(2) = 1 Then 'monodentate
            'make sure the first set of loc surf species is found if mixture is the gel
            If mLk2ind(1) = 0 Then
                r1 = 4
            Else
                r1 = SHM_Hetsitei * 4
            End If
            mono = "ys"
        ElseIf at(2) = 2 Then 'bidentate
            If mLk2ind(1) = 0 Then
                r1 = mBinos(1)
            Else
                r1 = SHM_Hetsitei * mBinos(1)
            End If
            bide = "ys"
        End If
    End Sub
    '--------------------------------------------------------------------------------
    Public Sub SHM_SplitUpComponents(ByRef ii As Integer, ByRef j As Integer)
        Dim m, n, iud As Integer
        Dim xum, xam, zt, xbm As Double
        Dim psh(2) As Integer
        'formal routine

        If mLk2ind(1) > 0 Or Len(mAdabase(6)) <> 0 Then
            psh(1) = SHM_Hetsitei
        Else
            psh(1) = 1
            mSitefraction(1) = 1.0!
            SHM_Hetsitei = 1
        End If
        If mLk2ind(2) > 0 Or Len(mAdabase(7)) <> 0 Then
            psh(2) = SHM_Hetsitei
        Else
            psh(2) = 1
        End If

        For n = 1 To ii
            If Idx(n) = 1102 Then 'FAH
                SHM_FAxist = True
                m = n
                Exit For
            End If
        Next n
        If SHM_FAxist = True Then
            'total carbo conc from the database is assigned to the first surface species in the first surface site
            Idx(m) = 1111 + 20 * (1 - 1)
            SHM_TFa = T(m)
            'concentration correction for HA and FA
            zt = 10 + 0.1 * mConcbfa
            xum = 2.5 / zt
            xam = 0.025 * mConcbfa / zt
            For n = 1 To psh(1)
                iud = 1
                Do While iud <= 7
                    ii = ii + 1
                    ' Site n takes the ids 1111 + iud + 20(n - 1), so site 2 starts at 1132.
                    Idx(ii) = 1111 + iud + (n - 1) * 20
                    'adjust conc according to volume and FA concentration
                    If iud < 3.5 Then
                        T(ii) = mSitefraction(n) * T(m) * xum
                        X(ii) = mSitefraction(n) * X(m) * xum
                    Else
                        T(ii) = mSitefraction(n) * T(m) * xam
                        X(ii) = mSitefraction(n) * X(m) * xam
                    End If
                    Gx(ii) = Log10(X(ii))
                    iud = iud + 1
                Loop
            Next n
            'for more than one surface site numbers are assigned to surface species
            If psh(1) > 1 Then 'more than one surface sites is assumed
                For iud = 2 To psh(1)
                    ii = ii + 1
                    Idx(ii) = 1111 + 20 * (iud - 1)
                    'adjust conc according to volume and FA concentration
                    T(ii) = mSitefraction(iud) * T(m) * xum
                    X(ii) = mSitefraction(iud) * X(m) * xum
                    Gx(ii) = Log10(X(ii))
                Next iud
            End If
            'for the first site the initial concentration is distributed
            T(m) = mSitefraction(1) * T(m) * xum
            X(m) = mSitefraction(1) * X(m) * xum
            Gx(m) = Log10(X(m))
            'assign the value of ii to j
            j = ii
        End If
        'restore the value of ii
        ii = j
        'transform hahl into surface species
        For n = 1 To ii
            If Idx(n) = 1202 Then 'TstarHAH+
                SHM_HAxist = True
                m = n
                Exit For
            End If
        Next n
        If SHM_HAxist = True Then
            Idx(m) = 1211 + 20 * (1 - 1)
            xbm = T(m)
            zt = 10 + 0.1 * mConcbha
            xum = 2.5 / zt
            xam = 0.025 * mConcbha / zt
            For n = 1 To psh(2)
                iud = 1
                Do While iud <= 7
                    ii = ii + 1
                    Idx(ii) = 1211 + iud + (n - 1) * 20
                    'adjust conc according to volume and FA concentration
                    If iud < 3.5 Then
                        T(ii) = mSitefraction(n) * T(m) * xum
                        X(ii) = mSitefraction(n) * X(m) * xum
                    Else
                        T(ii) = mSitefraction(n) * T(m) * xam
                        X(ii) = mSitefraction(n) * X(m) * xam
                    End If
                    Gx(ii) = Log10(X(ii))
                    iud = iud + 1
                Loop
            Next n
            'for more than one surface site numbers are assigned to surface species
            If psh(2) > 1 Then 'more than one surface sites is assumed
                For iud = 2 To psh(2)
                    ii = ii + 1
                    Idx(ii) = 1211 + 20 * (iud - 1)
                    'adjust conc according to volume and FA concentration
                    T(ii) = mSitefraction(iud) * T(m) * xum
                    X(ii) = mSitefraction(iud) * X(m) * xum
                    Gx(ii) = Log10(X(ii))
                Next iud
            End If
            'for the first site the initial concentration is distributed
            T(m) = mSitefraction(1) * T(m) * xum
            X(m) = mSitefraction(1) * X(m) * xum
            Gx(m) = Log10(X(m))
            'assign the value of ii to j
            j = ii
            Exit Sub
        End If
    End Sub
    '--------------------------------------------------------------------------------------
End Module

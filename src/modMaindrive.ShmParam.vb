Option Strict Off
Option Explicit On

Partial Module modMaindrive

    '---------- Module Level ----------
    '-----------------------------------------------------------------
    'import part

    'name of Stockholm Humic Model database
    '       mcounterdabase------SHM Counterion database name
    '-----------------------------------------------------------------
    '       mLk2ind-------Switch for IO Model run heterogeneity options
    'end of importing

    '       mLogkcf----------SHM mean log equilibrium constant FAH + (1-n) H+ = FA(-n) + H2O
    '       mLogkch----------SHM mean log equilibrium constant HAH + (1-n) H+ = HA(-n) + H2O
    '       mLsratio-------SHM liquid/solid ratio in suspension
    '---SHM
    '       mLogkfa--------SHM  Discrete log equilibrium constant  FA
    '       mLogkha--------SHM  Discrete log equilibrium constant  HA


    '     Read in SHM (Stockholm Humic Model) parameters
    '       cdabase------Name of SHM database
    Public Sub SHM_ReadParam(ByRef cdabase As String, ByRef vmt2 As Boolean, ByRef vmt21 As Boolean, ByRef vmt30 As Boolean, ByRef vmt40 As Boolean)
        Dim i, ssa As Double
        Dim j, k As Integer
        Dim shm_faconc2 As Double
        Dim shm_haconc2 As Double
        Dim sCD1f, sCD1h As Single
        Dim fak1 As Double
        Dim sastring As String
        Dim sitedabase As String
        Dim sVcon(9), sVis(9), fraction(9) As Double
        Dim sConcfa As Double
        Dim sConcha As Double
        Dim sKD1f(9) As Double
        Dim shmb(9) As Single
        Dim dabase(9) As String

        Dim label As Object

        '***************************************************************
        '     newly added input variables                       version 1.7****
        '***************************************************************
        Input(1, label)
        ' The two header strings differ only in trailing spaces: one space selects two components
        ' (FA and HA) and two spaces select four (FA, HA and their undissociated parts). Any other
        ' text means one component.
        If label = "SHM parameters read from: " Then
            sastring = "y"
            Input(1, dabase(6))
            Input(1, dabase(7))
        ElseIf label = "SHM parameters read from:  " Then
            sastring = "y3"
            Input(1, dabase(6))
            Input(1, dabase(7))
            Input(1, dabase(8))
            Input(1, dabase(9))
        Else
            sastring = "n"
            Input(1, dabase(6))
        End If

        'modified 08-19-03 for V2.3
        'new SHM input order
        ' 1.Total fulvic and humic acid (g/L)
        Input(1, label)
        ' This newer layout stores only the summed FA and HA concentration and never scales by
        ' mLsratio.
        If label = "Total fulvic and humic acid (g/L)" Then
            Input(1, sConcfa) '    FA concentration
            Input(1, sConcha) '    HA concentration
            SC_Solcon(6) = sConcfa + sConcha
        Else
            If sastring = "n" Then
                'one component of SHM
                Input(1, sConcfa)
                ' With solid option 1, concentrations are divided by the liquid/solid ratio, so
                ' mLsratio must be nonzero.
                If mIsolidoption = 1 Then sConcfa = sConcfa / mLsratio
                SC_Solcon(6) = sConcfa
            ElseIf sastring = "y" Then
                'two components of SHM (FA and HA)
                Input(1, sConcfa) '    concentration of fulvic acid
                Input(1, sConcha) '    concentration of humic acid
                If mIsolidoption = 1 Then
                    sConcfa = sConcfa / mLsratio
                    sConcha = sConcha / mLsratio
                End If
                SC_Solcon(6) = sConcfa
                SC_Solcon(7) = sConcha
            ElseIf sastring = "y3" Then
                'two components of SHM (FA and HA) plus dissociated, undissociated fraction are read
                Input(1, SHM_Faconc)  '    concentration of fulvic acid
                Input(1, shm_faconc2) '    undissociated concentration of fulvic acid
                Input(1, SHM_Haconc)  '    concentration of humic acid
                Input(1, shm_haconc2) '    undissociated concentration of humic acid
                'check whether the dissociated conc. is greater than total conc.
                If shm_faconc2 > SHM_Faconc Then
                    fak1 = 0
                Else
                    ' Moves all but the undissociated part, plus 1e-5 of the total, from FA to HA.
                    ' For example, total 10 and undissociated 4 give fak1 = 5.9999, which leaves
                    ' SHM_Faconc = 4.0001.
                    fak1 = SHM_Faconc - shm_faconc2 - SHM_Faconc * 0.00001
                    'partitioning for surface complexation option
                    SHM_Faconc = SHM_Faconc - fak1
                    SHM_Haconc = fak1 + SHM_Haconc
                End If
                If mIsolidoption = 1 Then
                    SHM_Faconc = SHM_Faconc / mLsratio
                    shm_faconc2 = shm_faconc2 / mLsratio
                    SHM_Haconc = SHM_Haconc / mLsratio
                    shm_haconc2 = shm_haconc2 / mLsratio
                End If
                SC_Solcon(6) = shm_faconc2
                SC_Solcon(7) = shm_haconc2
            End If
        End If
        If vmt2 Then
            'modified 01-27-04 for V2.7
            If sastring = "n" Then
                '   SHM database for one component of SHM
                Input(1, label)
                Input(1, mAdabase(6))
            ElseIf sastring = "y" Then
                '   SHM database for FA and HA
                Input(1, label)
                Input(1, mAdabase(6)) '    name of the FA database
                Input(1, mAdabase(7)) '    name of the HA database
            ElseIf sastring = "y3" Then
                '   SHM database for FA, HA plus dissociated, undissociated fraction
                Input(1, label)
                Input(1, mAdabase(6)) '    name of the FA database
                Input(1, mAdabase(7)) '    name of the HA database
                Input(1, mAdabase(8)) '    name of the FA database (undissociated)
                Input(1, mAdabase(9)) '    name of the HA database (undissociated)
            End If
        End If

        If vmt21 Then
            Input(1, label)
            If sastring = "n" Then
                'first we should check how many counter-ion read in
                If label = "Counterion information" Then
                    Input(1, DL_Counterionvalue(6)) '    counterion intepretation
                    Input(1, mCounterdabase(6))
                Else
                    Input(1, DL_Counterionvalue(6))
                    ' Without the header line, a nonzero counter-ion value selects gthumic.cdb in
                    ' the run directory.
                    If DL_Counterionvalue(6) <> 0 Then mCounterdabase(6) = Rundirectory & "\gthumic.cdb"
                End If
            ElseIf sastring = "y" Then
                If label = "Counterion information" Then
                    Input(1, DL_Counterionvalue(6)) '    counterion intepretation
                    Input(1, DL_Counterionvalue(7)) '    counterion intepretationn
                    Input(1, mCounterdabase(6))
                    Input(1, mCounterdabase(7))
                Else
                    Input(1, DL_Counterionvalue(6))
                    Input(1, DL_Counterionvalue(7))
                    If DL_Counterionvalue(6) <> 0 Then mCounterdabase(6) = Rundirectory & "\gthumic.cdb"
                    If DL_Counterionvalue(7) <> 0 Then mCounterdabase(7) = Rundirectory & "\gthumic.cdb"
                End If
            ElseIf sastring = "y3" Then
                'more counterions are input
                If label = "Counterion information" Then
                    Input(1, DL_Counterionvalue(6)) '    counterion intepretation
                    Input(1, DL_Counterionvalue(7)) '    counterion intepretationn
                    Input(1, DL_Counterionvalue(8)) '    counterion intepretation
                    Input(1, DL_Counterionvalue(9)) '    counterion intepretationn
                    Input(1, mCounterdabase(6))
                    Input(1, mCounterdabase(7))
                    Input(1, mCounterdabase(8))
                    Input(1, mCounterdabase(9))
                End If
            End If
            ' The HA database defaults to the FA one, and the undissociated HA database defaults
            ' to the HA one. The undissociated FA database has no default.
            If dabase(7) = vbNullString Then dabase(7) = dabase(6)
            If dabase(9) = vbNullString Then dabase(9) = dabase(7)
            If dabase(6) <> vbNullString Then Call Dbnamecheck(dabase(6))
            If dabase(7) <> vbNullString Then Call Dbnamecheck(dabase(7))
            If dabase(8) <> vbNullString Then Call Dbnamecheck(dabase(8))
            If dabase(9) <> vbNullString Then Call Dbnamecheck(dabase(9))

            For j = 6 To 9
                ' With no undissociated FA database, only slots 6 and 7 are read, and shmb(8),
                ' shmb(9), sCD1f and sCD1h stay zero.
                If j = 8 And dabase(8) = vbNullString Then Exit For
                SC_Iads(j) = 5
                SC_Iabq(j) = 51
                SC_Ref1charge(j) = 0
                SC_Ref2charge(j) = 0
                'here can use sphere for all shm components
                SC_Shape(j) = "Sphere"
                If j = 6 Then
                    If dabase(6) = "no" Then
                        Ierr = 14
                        Exit Sub
                    End If
                    FileOpen(15, dabase(6), OpenMode.Input)
                ElseIf j = 7 Then
                    If dabase(7) = "no" Then
                        Ierr = 14
                        Exit Sub
                    End If
                    FileOpen(15, dabase(7), OpenMode.Input)
                ElseIf j = 8 Then
                    If dabase(8) = "no" Then
                        Ierr = 14
                        Exit Sub
                    End If
                    FileOpen(15, dabase(8), OpenMode.Input)
                ElseIf j = 9 Then
                    If dabase(9) = "no" Then
                        Ierr = 14
                        Exit Sub
                    End If
                    FileOpen(15, dabase(9), OpenMode.Input)
                End If
                ' The database is a fixed sequence of label and value fields, and the reads must
                ' follow that order exactly.
                Input(15, label)
                Input(15, label)
                Input(15, shmb(j))
                'newly added for surface complexation model
                Input(15, label)
                ' Indexes 7, 8 and 9 all write SHM_Sitconcha from SC_Solcon(7), so the value from
                ' the last file read remains.
                If j = 6 Then
                    SHM_Sitconcfa = SC_Solcon(6) * shmb(j)
                Else
                    SHM_Sitconcha = SC_Solcon(7) * shmb(j)
                End If
                Input(15, i)
                SC_Cap1(j) = i 'here SHM does not differentiate 1-pK and 2-pK Model
                Input(15, label)
                Input(15, SC_Radius(j))
                Input(15, label)
                Input(15, label)
                Input(15, label)
                Input(15, ssa)
                SC_Ssa(j) = ssa
                Input(15, label)
                Input(15, SHM_Gelfraction(j))
                If j = 6 Then
                    Input(15, label)
                    Input(15, mConcbfa)
                ElseIf j = 7 Then
                    Input(15, label)
                    Input(15, mConcbha)
                ElseIf j = 8 Then
                    Input(15, label)
                    Input(15, sCD1f)
                ElseIf j = 9 Then
                    Input(15, label)
                    Input(15, sCD1h)
                End If
                Input(15, label)
                Input(15, sVcon(j))
                Input(15, label)
                Input(15, sVis(j))
                Input(15, label)
                Input(15, fraction(j))
                Input(15, label)
                Input(15, sKD1f(j))
                Input(15, label)
                ' mLogkch is likewise kept only from the last file read after FA.
                If j = 6 Then
                    Input(15, mLogkcf)
                Else
                    Input(15, mLogkch)
                End If
                Input(15, label)
                ' The site database name is read only when its label is non-empty. The last name
                ' read is used for all components.
                If Len(label) <> 0 Then
                    Input(15, sitedabase)
                End If
                ' File 15 is closed each pass so the next component's database can reuse the
                ' number.
                FileClose(15)
            Next j
            '    Read in SHM database for SOM
            Call Dbnamecheck(sitedabase)
            If sitedabase = "no" Then
                Ierr = 14
                Exit Sub
            End If

            Call SHM_readshmsites(cdabase, sitedabase)
            ' The accumulation-mode line is optional. When present, the label following it is
            ' consumed before the mode.
            Input(1, label)
            If label = "Counter-ion accumulation mode" Then
                Input(1, DL_Counteracc)
                Input(1, label)
            End If
            Input(1, SHM_Mode)

        End If

        'modified 08-19-03 for version 2.3
        If label = "Model mode and heterogeneity indices" Then
            Input(1, mLk2ind(1))
        End If
        Input(1, mLk2ind(2))

        ' These three fields are read and discarded.
        If vmt30 Then
            Input(1, label)
            Input(1, label)
            Input(1, label)
        End If
        ' Reading these overwrites SHM_Faconc from the four-component input.
        If SHM_Mode = "Suspension" And vmt40 = False Then
            Input(1, SHM_FAmode)
            Input(1, SHM_Faconc)
            Input(1, SHM_GammaV)
            Input(1, SHM_Beta)
            Input(1, SHM_K0)
            Input(1, SHM_Csolid)
        End If

        'assume that the solute concentration didn't change upon mixing of
        'phases, then
        If SHM_Mode = "Suspension" Then
            ' Guarded so that a zero FA concentration leaves the ratio unchanged.
            If SC_Solcon(6) > 0 Then SHM_DissFArat = SHM_Faconc / SC_Solcon(6)
            ' The numerators of this line and the next sum to the shared denominator, so the two
            ' solid fractions always add to 1. Both must be computed before SHM_Sitconcfa is
            ' overwritten below.
            mfFAinSolidHS = (SHM_Sitconcfa - SHM_Faconc * shmb(8)) / (SHM_Sitconcfa + SHM_Sitconcha - SHM_Faconc * shmb(8) - SHM_Haconc * shmb(9))
            mfHAinSolidHS = (SHM_Sitconcha - SHM_Haconc * shmb(9)) / (SHM_Sitconcfa + SHM_Sitconcha - SHM_Faconc * shmb(8) - SHM_Haconc * shmb(9))

            ' From here on, slot 7 stands for all solid humic matter and slot 6 for all dissolved
            ' humic matter. This line reads SHM_Sitconcfa before it is replaced by the dissolved
            ' site total.
            SHM_Sitconcha = SHM_Sitconcha + SHM_Sitconcfa - (SHM_Faconc * shmb(8) + SHM_Haconc * shmb(9))
            SC_Solcon(7) = SC_Solcon(7) + SC_Solcon(6) - (SHM_Faconc + SHM_Haconc)

            SHM_Sitconcfa = SHM_Faconc * shmb(8) + SHM_Haconc * shmb(9)
            ' These two fractions also add to 1. When SHM_Sitconcfa is zero, this division has no
            ' finite result.
            mfFAinDissolvedHS = SHM_Faconc * shmb(8) / SHM_Sitconcfa
            mfHAinDissolvedHS = SHM_Haconc * shmb(9) / SHM_Sitconcfa
            SC_Solcon(6) = SHM_Faconc + SHM_Haconc

            ' Slot 7 becomes a site-weighted mix of the FA (6) and HA (7) properties. This must
            ' run before the lines below overwrite slot 6.
            SC_Radius(7) = mfFAinSolidHS * SC_Radius(6) + mfHAinSolidHS * SC_Radius(7)
            SC_Cap1(7) = mfFAinSolidHS * SC_Cap1(6) + mfHAinSolidHS * SC_Cap1(7)
            SC_Ssa(7) = mfFAinSolidHS * SC_Ssa(6) + mfHAinSolidHS * SC_Ssa(7)
            mConcbha = mfFAinSolidHS * mConcbfa + mfHAinSolidHS * mConcbha
            sVcon(7) = mfFAinSolidHS * sVcon(6) + mfHAinSolidHS * sVcon(7)
            sVis(7) = mfFAinSolidHS * sVis(6) + mfHAinSolidHS * sVis(7)
            fraction(7) = mfFAinSolidHS * fraction(6) + mfHAinSolidHS * fraction(7)
            sKD1f(7) = mfFAinSolidHS * sKD1f(6) + mfHAinSolidHS * sKD1f(7)

            ' Slot 6 is rebuilt from the undissociated FA (8) and HA (9) data, which were read
            ' only in the four-component case.
            SC_Radius(6) = mfFAinDissolvedHS * SC_Radius(8) + mfHAinDissolvedHS * SC_Radius(9)
            SC_Cap1(6) = mfFAinDissolvedHS * SC_Cap1(8) + mfHAinDissolvedHS * SC_Cap1(9)
            SC_Ssa(6) = mfFAinDissolvedHS * SC_Ssa(8) + mfHAinDissolvedHS * SC_Ssa(9)
            mConcbfa = mfFAinDissolvedHS * sCD1f + mfHAinDissolvedHS * sCD1h
            sVcon(6) = mfFAinDissolvedHS * sVcon(8) + mfHAinDissolvedHS * sVcon(9)
            sVis(6) = mfFAinDissolvedHS * sVis(8) + mfHAinDissolvedHS * sVis(9)
            fraction(6) = mfFAinDissolvedHS * fraction(8) + mfHAinDissolvedHS * fraction(9)
            sKD1f(6) = mfFAinDissolvedHS * sKD1f(8) + mfHAinDissolvedHS * sKD1f(9)
            SC_Shape(6) = "Sphere"
            ' Dissolved humic matter is treated as spheres and solid humic matter as a plane.
            SC_Shape(7) = "Plane"
            ' When no HA database was named, slot 7 borrows the FA settings. This has to happen
            ' before slot 6 takes over slot 8's settings below.
            If mAdabase(7) = vbNullString Then
                mAddHA = True
                mAdabase(7) = mAdabase(6)
                mCounterdabase(7) = mCounterdabase(6)
                DL_Counterionvalue(7) = DL_Counterionvalue(6)
            End If
            mCounterdabase(6) = mCounterdabase(8)
            DL_Counterionvalue(6) = DL_Counterionvalue(8)
            mAdabase(6) = mAdabase(8)
            ' Only slots 6 and 7 stay in use after the merge.
            mAdabase(8) = vbNullString
            mAdabase(9) = vbNullString
        End If

        '      recalculate the discrete values of equilibrium const.

        For k = 6 To 7
            ' mLogkfa and mLogkha are indexed 1 to 8.
            If k = 6 Then
                For j = 1 To 4
                    ' Spreads fraction(k) over four constants centred on sVcon(k). The factor
                    ' (2*j-5)/6 runs -1/2, -1/6, 1/6, 1/2. For example, sVcon = 4 and fraction = 3
                    ' give 5.5, 4.5, 3.5 and 2.5.
                    mLogkfa(j) = sVcon(k) - fraction(k) * (2 * j - 5) / 6
                Next j
                For j = 5 To 8
                    ' Same spread for j = 5 to 8, since (2*j-13)/6 runs -1/2 to 1/2. Here the
                    ' constants centre on sVis(k) with width sKD1f(k).
                    mLogkfa(j) = sVis(k) - sKD1f(k) * (2 * j - 13) / 6
                Next j
            ElseIf k = 7 Then
                For j = 1 To 4
                    mLogkha(j) = sVcon(k) - fraction(k) * (2 * j - 5) / 6
                Next j
                For j = 5 To 8
                    mLogkha(j) = sVis(k) - sKD1f(k) * (2 * j - 13) / 6
                Next j
            End If
        Next k

        ' Written only when Detout is zero.
        If Detout = 0 Then
            WriteLine(6, "Stockholm Humic Model is used in this run")
        End If

    End Sub

End Module

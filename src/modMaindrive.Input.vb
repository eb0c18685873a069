' Reads one problem from the input file already open on unit 1 and builds the model the solver
' uses: run options, the component list and the species list with its stoichiometry matrix.
' Control runs in a fixed order. It reads options, then the optional sweep and organic matter
' readers (GAU_, SHM_, NICA_), then surface adsorption and the component records. Components are
' named from the component database, and species are then read section by section from the
' thermodynamic database on unit 2, ending with a call to intype. Results go into arrays such as
' Idx, T, X, Gx, Namn, a and Nn, which are shared with the rest of modMaindrive. Any failed check
' sets Ierr, calls Erreur and leaves early.
Partial Module modMaindrive

#Region "inputting minteq.dat"

    ''' <summary>
    ''' Sets xstop to "y" when unit 1 is at end of file, so the caller can stop. Some values carry
    ''' over from an earlier problem: Kkdav stays if it is already above 0.5, and Itmax stays if
    ''' encore is outside 0 to 4.
    ''' </summary>
    Sub inputt(ByRef xstop As String)

        ' This subroutine reads the thermodynamic database (minteq.dat).

        Dim Alkfct1 As Single
        Dim nameite, filenamedef, namedum As String
        Dim ndat As Integer
        Dim tddsflag As String
        Dim Dum_grav As Double
        Dim c_par1, s_par3 As Single
        Dim nd As Integer
        Dim ITYPE As Short
        Dim Tx, lz As Integer
        Dim Isi As Short
        Dim NamDL1p, NamDL2p As Integer
        Dim maxgk1, sitflag As Single
        Dim Nx1, encore As Integer
        Dim skipcompflag As Short
        Dim reguessz As String
        Dim xstart1 As Object
        Dim c_par2, c_par4, c_par3, dhdumck As Single
        Dim Namz1 As String
        Dim spcz1 As Single
        Dim databasnamn As String
        Dim s_par4 As Double
        Dim essaiDL_complexadsorption, newdatbas As Boolean
        Dim redoxoption As Object
        Dim themechanism As String
        Dim aliter(12) As Single
        Dim xname(120) As String
        Dim Idxdat(260) As Integer
        Dim T_components(120) As String
        Dim ADADAT(260), BDADAT(260), Logkdat(260) As Single
        Dim Namdat(260) As String
        Dim Chardat(260) As Single
        Dim dlspecies As Boolean
        Dim i, intp, imin, imax As Integer
        Dim idxx(12) As Integer
        ' Clearing mSweep keeps a sweep type from an earlier problem from setting mStartval in the
        ' component loop.
        mSweep = Nothing
        Dim exc_flag As Boolean
        Dim tex As Integer
        Dim gev_aq_index As String = "n"
        Dim Namsha, Tcomponents, ii As Integer
        Dim j As Short
        Dim ict, duminstance As Integer
        Dim Prob As Short
        Dim tempy As Single
        Dim DL_Datbase, surfonly, dlfixed_surf_only_option As Boolean

        ' These are default listing criteria. They are kept unless the input holds a "Criteria for
        ' results listings:" block.
        Tttorigflag = 0
        Concval = 1.0E-300
        Minsatval = -500
        Maxsatval = 500

        ' The first 14 values of deftempar.dat are skipped; only the fifteenth, DaviesB, is kept.
        FileOpen(35, "deftempar.dat", OpenMode.Input)
        For i = 1 To 14
            Input(35, xstart1)
        Next
        Input(35, DaviesB)

        FileClose(31)
        FileClose(35)

        dlfixed_surf_only_option = False
        surfonly = False
        DL_Diffuse = False
        DL_Datbase = False
        mCalledfromintype = False
        DL_PermanentSurf = False
        DL_PermanentInt = False


        ' CLEARING MEMORY
        Array.Clear(Idydum, 0, Idydum.Length)
        Array.Clear(Aqflag, 0, Aqflag.Length)
        Array.Clear(mAdabase, 0, mAdabase.Length)
        Array.Clear(mCounterdabase, 0, mCounterdabase.Length)
        Array.Clear(DL_Counterionvalue, 0, DL_Counterionvalue.Length)
        ChDrive(Driv)
        ChDir(Rundirectory)
        ' Unit 1 must already be open; end of file means there is no further problem.
        If EOF(1) Then xstop = "y" : Exit Sub

        Input(1, xstart1)

        ' Every 2.x header is followed by one extra value, which is skipped at the read after
        ' these version checks.
        If xstart1 = "Visual MINTEQ 2.0 input file " Or _
           xstart1 = "Visual MINTEQ 2.1 input file" Or _
           xstart1 = "Visual MINTEQ 2.2 input file" Or _
           xstart1 = "Visual MINTEQ 2.3 input file" Or _
           xstart1 = "Visual MINTEQ 2.4 input file" Or _
           xstart1 = "Visual MINTEQ 2.5 input file" Then essaiDL_complexadsorption = True

        ' Features build up by version: 2.1 and later set DL_Datbase, 2.3 and later set newdatbas,
        ' 2.4 adds surfonly, and 2.5 adds the per-component tddsflag field.
        If xstart1 = "Visual MINTEQ 2.1 input file" Or _
           xstart1 = "Visual MINTEQ 2.2 input file" Or _
           xstart1 = "Visual MINTEQ 2.3 input file" Or _
           xstart1 = "Visual MINTEQ 2.4 input file" Or _
           xstart1 = "Visual MINTEQ 2.5 input file" Then DL_Datbase = True

        If xstart1 = "Visual MINTEQ 2.3 input file" Then newdatbas = True
        If xstart1 = "Visual MINTEQ 2.4 input file" Then newdatbas = True : surfonly = True
        If xstart1 = "Visual MINTEQ 2.5 input file" Then newdatbas = True : surfonly = True : dlfixed_surf_only_option = True


        ' Files with any other header have no extra value here.
        If xstart1 = "Visual MINTEQ input file " Or essaiDL_complexadsorption Then Input(1, xstart1)

        Input(1, skipcompflag)
        Input(1, xstart1)

        ' Four file names follow, each passed through Dbnamecheck. Units 2, 3 and 4 are closed
        ' before they are reopened with these names.
        Input(1, databasnamn)
        Dbnamecheck(databasnamn)
        Input(1, Sdabase)
        Dbnamecheck(Sdabase)
        Input(1, filenamedef)
        Dbnamecheck(filenamedef)
        Input(1, Odabase)
        Dbnamecheck(Odabase)
        Input(1, xstart1)
        FileClose(2)
        FileClose(3)
        FileClose(4)
        If filenamedef = "no" Or databasnamn = "no" Or Sdabase = "no" Then Ierr = 14 : Call Erreur() : Exit Sub


        FileOpen(3, filenamedef, OpenMode.Input)
        ' Loads the component database into the local *dat arrays (ndat entries), which the name
        ' lookup below searches.
        Call StoreComponentDatabase(ndat, Idxdat, Namdat, Chardat, ADADAT, BDADAT, Logkdat)
        FileOpen(2, databasnamn, OpenMode.Input)
        FileOpen(4, Sdabase, OpenMode.Input)

        If TypeOf xstart1 Is String Then
            If xstart1 = "Criteria for results listings:" Then
                Input(1, Concval)
                Input(1, Minsatval)
                Input(1, Maxsatval)
                Input(1, xstart1)
            End If
        End If
        ' After the optional criteria block, the value held is the temperature in °C.
        tempy = xstart1
        Input(1, xstart1)

        Input(1, Fions)
        Input(1, redoxoption)
        Tempk = tempy + 273.16
        ' Vh = (1/Tempk − 1/298.16)/(ln 10 · R) with R = 0.008314 kJ/(mol·K). At 25 °C, Tempk is
        ' 298.16 and Vh is 0; at 35 °C, Tempk is 308.16 and Vh is about −0.00569.
        Vh = (298.16 - Tempk) / (298.16 * Tempk * 2.302585F * 8.314F * 0.001)

        Input(1, Icoralk)
        Input(1, Idom)
        Input(1, mIcharg)
        Input(1, Iprint)
        Input(1, encore)
        Input(1, mIsolidoption)
        Input(1, Isopt)
        Input(1, Isi)
        ' When Kkdav already exceeds 0.5, the file value goes into nd and is dropped, so the
        ' earlier activity model is kept.
        If Kkdav > 0.5 Then Input(1, nd) Else Input(1, Kkdav)
        Input(1, Kkthr)
        Input(1, mIsweep)
        Input(1, Detout)
        ' Unit 6 must already be open; a Detout of 0 means detailed output.
        If Detout = 0 Then WriteLine(6, "Detailed output file") Else WriteLine(6, "No detailed output")
        Input(1, xstart1)
        ' Solid option 1 adds a label and a liquid/solid ratio, which rescales totals in the
        ' component loop.
        If mIsolidoption = 1 Then
            Input(1, xstart1)
            Input(1, mLsratio)
        End If
        ' Sets the iteration limit; encore values other than 0 to 4 leave Itmax unchanged.
        If encore = 0 Then Itmax = 200
        If encore = 1 Then Itmax = 100
        If encore = 2 Then Itmax = 500
        If encore = 3 Then Itmax = 2000
        If encore = 4 Then Itmax = 5000
        If Isi = 1 Then Chargeoption = True Else Chargeoption = False
        If Kkdav = 2 Then
            themechanism = "Debye-Hückel equation"
        ElseIf Kkdav = 1 Then
            themechanism = "Davies equation"
        ElseIf Kkdav = 3 Then
            themechanism = "Specific ion interaction theory (SIT)"
        End If
        Input(1, xstart1)
        ' The three values of an electron activity block are skipped.
        If xstart1 = "Electron activity" Then
            Input(1, xstart1)
            Input(1, xstart1)
            Input(1, xstart1)
        End If

        Input(1, mMulgen)
        Input(1, mNprob)

        Prob = mNprob
        ReDim mUvalue(mNprob)
        ReDim mUvalue2(mNprob)

        ' A non-empty mMulgen means sweep details follow in the file.
        If Len(mMulgen) <> 0 Then Call ReadSweepInformation(xstart1, Prob)
        ' Idom selects the organic matter model: above 0 and below 4.5 is GAU, 5 is SHM and 6 is
        ' NICA. Their readers can set Ierr 14, which is checked just below.
        If Idom > 0 And Idom < 4.5 Then GAU_ReadParam()

        If Idom = 5 Then
            SHM_ReadParam(filenamedef, essaiDL_complexadsorption, DL_Datbase, newdatbas, surfonly)
        End If

        If Idom = 6 Then NICA_ReadParam()

        If Ierr = 14 Then Call Erreur() : Exit Sub


        '*************************************   M A I N    A D S O R P T I O N   *********************************

        Input(1, SC_Iads(1))
        Input(1, SC_Numads)
        Input(1, SC_Iabq(1))

        ' Adsorption parameters are read only when there is at least one surface and SC_Iabq(1) is
        ' positive.
        If SC_Numads > 0.5 And SC_Iabq(1) > 0 Then
            Call SC_ReadAdsorptionParam(essaiDL_complexadsorption, DL_Datbase)
            ' A surface that fails its checks has been reported, and its remaining records are unread.
            If Ierr = 4 Then Exit Sub
        End If


        'read the isotherm part of adsorption from the database

        Namsha = 0

        ' The optional blocks must come in this order, isotherm then BLM. Each ends by reading the
        ' next value, which is Nx1 when neither block is present.
        Input(1, xstart1)
        If TypeOf xstart1 Is String Then
            If xstart1 = "Isotherm reactions" Then
                Input(1, Isomodeltype)
                Input(1, Isodatabase)
                Input(1, xstart1)
                Dbnamecheck(Isodatabase)
                If Isodatabase = "no" Then Ierr = 14 : Call Erreur() : Exit Sub
            End If
        End If
        'read BLM option
        If TypeOf xstart1 Is String Then
            If xstart1 = "BLM included in this problem" Then
                BLMoption = True
                Input(1, nameite)
                Input(1, Dum_grav)
                Input(1, xstart1)
            End If
        End If

        Input(1, Nx1)


        Do

            ' Once all Nx1 records are read, humic acid components may be appended. The test below
            ' uses >= so the loop still ends if Namsha passes Nx1.
            If Namsha = Nx1 And mAddHA Then
                If Idom = 5 Then SHM_AddHA(Namsha, xname)
                If Idom = 6 Then NICA_AddHA(Namsha, xname)
            End If

            If Namsha >= Nx1 Then
                Input(1, xstart1)
                Exit Do
            End If

            Input(1, ITYPE)
            Input(1, s_par4)
            Input(1, s_par3)
            Input(1, reguessz)
            ' Only 2.5 files carry tddsflag. In other files it stays unset, and every component
            ' gets "n" below.
            If dlfixed_surf_only_option Then Input(1, tddsflag)

            Input(1, namedum)
            If mIsweep > 0 Then
                ' A sweep over the total of the first titrated component starts from that
                ' component's total in the file, except in titration/mixing runs.
                If ITYPE = mIdxtitr(1) AndAlso (mSweep = "TOTAL CONC" And mMulgen <> "Titration/mixing") Then
                    mStartval = s_par4
                End If
            End If

            ' Example: with a ratio of 10, a total of 1e-3 and a log guess of −3 become 1e-4 and
            ' −4. Totals at or below 1e-16 are left alone.
            If mIsolidoption = 1 And s_par4 > 1.0E-16 Then
                s_par4 = s_par4 / mLsratio
                s_par3 = s_par3 - Log10(mLsratio)
            End If

            Namsha = Namsha + 1
            Idx(Namsha) = ITYPE
            xname(Namsha) = namedum
            If Idx(Namsha) = 817 Or Idx(Namsha) = 827 Or Idx(Namsha) = 837 Or Idx(Namsha) = 847 Or Idx(Namsha) = 857 Then DL_PermanentSurf = True
            If Idx(Namsha) = 818 Or Idx(Namsha) = 828 Or Idx(Namsha) = 838 Or Idx(Namsha) = 848 Or Idx(Namsha) = 858 Then DL_PermanentInt = True

            ' Components 127 to 129 are forced to a total of 1e-16.
            If Idx(Namsha) >= 127 And Idx(Namsha) <= 129 Then s_par4 = 1.0E-16
            ' SHM site components take their totals from SHM_Sitconcfa and SHM_Sitconcha, with a
            ' guess three log units lower; for example, 1e-3 gives a guess of −6.
            If Idx(Namsha) = 1102 Then
                s_par4 = SHM_Sitconcfa
                s_par3 = Log10(SHM_Sitconcfa) - 3
            ElseIf Idx(Namsha) = 1202 Then
                s_par4 = SHM_Sitconcha
                s_par3 = Log10(SHM_Sitconcha) - 3
            ElseIf Idx(Namsha) = 1101 And SHM_Mode = "Suspension" Then
                s_par3 = Log10(s_par4) - 2
            ElseIf Idx(Namsha) = 1201 And SHM_Mode = "Suspension" Then
                s_par3 = Log10(s_par4) - 2
            ElseIf Idx(Namsha) = 998 Then
                DL_Diffuse = True
                If Idom = 6 Then s_par3 = -5
                NamDL1p = Namsha
            ElseIf Idx(Namsha) = 999 Then
                NamDL2p = Namsha
            ElseIf Idx(Namsha) = 1341 Or Idx(Namsha) = 1343 Then
                NICA_FAxist = True
            ElseIf Idx(Namsha) = 1351 Or Idx(Namsha) = 1353 Then
                NICA_HAxist = True
            End If


            'Modify the sites to bulk concentration
            If Idx(Namsha) >= 1341 And Idx(Namsha) <= 1354 Then
                s_par4 = mND_concsites(Idx(Namsha) - 1340)
                s_par3 = Log10(s_par4)
            End If
            If (Idx(Namsha) = 812 Or Idx(Namsha) = 811 Or Idx(Namsha) = 821 Or Idx(Namsha) = 822 Or Idx(Namsha) = 816 Or Idx(Namsha) = 826) And SHM_Mode = "Suspension" Then
                s_par3 = Log10(s_par4) - 2
            ElseIf (Idx(Namsha) = 813 Or Idx(Namsha) = 814 Or Idx(Namsha) = 815 Or Idx(Namsha) = 823 Or Idx(Namsha) = 824 Or Idx(Namsha) = 825) And SHM_Mode = "Suspension" AndAlso s_par3 = 0 Then
                s_par3 = -16
            End If


            Gx(Namsha) = s_par3

            X(Namsha) = 10 ^ s_par3

            T(Namsha) = s_par4


            ' Only "n" or "N" turns reguessing off; any other value, empty included, gives "y".
            If reguessz = "N" Then reguessz = "n"
            If reguessz = "n" Then
                Reguess(Namsha) = "n"
            Else
                Reguess(Namsha) = "y"
            End If

            If tddsflag = "y" Or tddsflag = "Y" Then

                Tdissolved(Namsha) = "y"

            ElseIf tddsflag = "t" Or tddsflag = "T" Then

                Tdissolved(Namsha) = "t"
                T(Namsha) = Dum_grav * 1.0E-16

            Else
                Tdissolved(Namsha) = "n"
            End If

            ' A guess of essentially zero gives an activity of exactly 1.
            If Math.Abs(s_par3) <= 1.0E-310 Then
                X(Namsha) = 1
            Else
                X(Namsha) = Math.Pow(10, s_par3)
            End If

        Loop

        ' T_components, passed here, supplies the name prefixes used for diffuse layer copies
        ' below.
        If DL_Diffuse Then DL_DifDuplicateComponents(Namsha, NamDL1p, NamDL2p, DL_Datbase, T_components)

        tex = Namsha
        If Idom = 5 Then
            Call SHM_SplitUpComponents(tex, Namsha)
        End If

        tex = Namsha
        exc_flag = False

        ' If no component has Idx 2, the electron is appended with total 0 and guess 0 (activity
        ' 1).
        For i = 1 To tex
            If Idx(i) = 2 Then exc_flag = True
        Next

        If Not exc_flag Then

            tex = tex + 1
            gev_aq_index = "y"
            Idx(tex) = 2  'MAKING SURE THAT THE ELECTRON IS IN FOR REDOX PROBLEMS
            Gx(tex) = 0.0
            T(tex) = 0.0
            X(tex) = 1

        End If

        Namsha = tex

        ' The limit of 120 matches the size of xname and T_components.
        If Namsha > 120 Then Ierr = 1 : Call Erreur() : Exit Sub
        Nnn = Namsha

        For ii = 1 To 6
            Nn(ii) = 0
        Next


        Array.Clear(B, 0, B.Length)
        Array.Clear(a, 0, a.Length)

        ' This Idx range is handed to intype at the end.
        imin = 1440000
        imax = 1499999

        Tcomponents = Nnn
        ict = 0
        ReDim Namn(Tcomponents)

        For i = 1 To Tcomponents
            ' Components 1000 to 1015 copy their properties from the 998 position (even numbers)
            ' or the 999 position (odd numbers). Those positions must already have been filled
            ' earlier in this loop.
            If DL_Diffuse And Idx(i) > 999 And Idx(i) < 1016 Then

                ict = ict + 1
                If Idx(i) = 1000 Or Idx(i) = 1002 Or Idx(i) = 1004 Or Idx(i) = 1006 Or _
                       Idx(i) = 1008 Or Idx(i) = 1010 Or Idx(i) = 1012 Or Idx(i) = 1014 Then

                    Namn(i) = T_components(i) & Namn(NamDL1p)
                    If Idx(i) >= 1012 Then Namn(i) = Namn(i) & "(s)"
                    Spcz(i) = Spcz(NamDL1p)
                    Dha(i) = Dha(NamDL1p)
                    Dhb(i) = Dhb(NamDL1p)
                    Idy(i) = Idx(i)
                    a(i, i) = a(NamDL1p, NamDL1p)
                    Gk(i) = Gk(NamDL1p)
                    Dh(i) = Dh(NamDL1p)
                    Maxgk(i) = Maxgk(NamDL1p)
                Else

                    Namn(i) = T_components(i) & Namn(NamDL2p)
                    If Idx(i) >= 1013 Then Namn(i) = Namn(i) & "(s)"
                    Spcz(i) = Spcz(NamDL2p)
                    Dha(i) = Dha(NamDL2p)
                    Dhb(i) = Dhb(NamDL2p)
                    Idy(i) = Idx(i)
                    a(i, i) = a(NamDL2p, NamDL2p)
                    Gk(i) = Gk(NamDL2p)
                    Dh(i) = Dh(NamDL2p)
                    Maxgk(i) = Maxgk(NamDL2p)

                End If

            Else

                ' Every other component takes the first database row with the same index. Surface
                ' components 811 to 859 keep the name given in the input. A component with no
                ' match leaves ict short, which raises Ierr 6.
                For ii = 1 To ndat
                    If Idxdat(ii) = Idx(i) Then

                        ict = ict + 1
                        Namn(i) = Namdat(ii)
                        If Idxdat(ii) >= 811 And Idxdat(ii) <= 859 Then Namn(i) = xname(i)

                        Spcz(i) = Chardat(ii)
                        Dha(i) = ADADAT(ii)
                        Dhb(i) = BDADAT(ii)
                        Idy(i) = Idx(i)
                        a(i, i) = 1.0

                        Exit For

                    ElseIf Idxdat(ii) = 1102 And Idx(i) > 1110 And Idx(i) < 1199 Or Idxdat(ii) = 1202 And Idx(i) > 1210 And Idx(i) < 1299 Then
                        Namn(i) = Namdat(ii)
                        ict = ict + 1
                        Spcz(i) = 0.0
                        Idy(i) = Idx(i)
                        a(i, i) = 1.0
                        Exit For
                    End If

                Next

            End If
        Next

        If ict <> Tcomponents Then Ierr = 6 : Call Erreur() : Exit Sub

        ' With a DL database, 998 and 999 are renumbered by the first counterion slot from 2 to 7
        ' that equals 1, if slot 1 is 0. Example: slot 3 turns 998 into 1002, giving the prefix
        ' (1002−998)/2+1 = "(3)". When no slot is found, the prefix is "(1)".
        If DL_Diffuse Then
            For i = 1 To Tcomponents

                If Idx(i) = 998 Or Idx(i) = 999 Then
                    If DL_Datbase Then
                        duminstance = Idx(i)
                        If DL_Counterionvalue(1) = 0 Then
                            If DL_Counterionvalue(2) = 1 Then
                                If Idx(i) = 998 Then Idx(i) = 1000
                                If Idx(i) = 999 Then Idx(i) = 1001
                            ElseIf DL_Counterionvalue(3) = 1 Then
                                If Idx(i) = 998 Then Idx(i) = 1002
                                If Idx(i) = 999 Then Idx(i) = 1003
                            ElseIf DL_Counterionvalue(4) = 1 Then
                                If Idx(i) = 998 Then Idx(i) = 1004
                                If Idx(i) = 999 Then Idx(i) = 1005
                            ElseIf DL_Counterionvalue(5) = 1 Then
                                If Idx(i) = 998 Then Idx(i) = 1006
                                If Idx(i) = 999 Then Idx(i) = 1007
                            ElseIf DL_Counterionvalue(6) = 1 Then
                                If Idx(i) = 998 Then Idx(i) = 1008
                                If Idx(i) = 999 Then Idx(i) = 1009
                            ElseIf DL_Counterionvalue(7) = 1 Then
                                If Idx(i) = 998 Then Idx(i) = 1010
                                If Idx(i) = 999 Then Idx(i) = 1011
                            End If

                            duminstance = CInt(((Idx(i) - duminstance) / 2) + 1)


                            Namn(i) = "(" & Trim(Str(duminstance)) & ")" & Namn(i)

                            Idy(i) = Idx(i)

                        Else
                            Namn(i) = "(1)" & Namn(i)
                        End If
                    Else
                        Namn(i) = "(1)" & Namn(i)
                    End If

                End If

            Next
        End If


        ' Nn(1) counts the components; Nn(2) to Nn(6) count species per database section.
        Nn(1) = Nnn

        i = Nn(1)

        Nn(2) = 0

        If Idom > 0.5 And Idom < 4.5 Then
            If Odabase = "no" Then Ierr = 14 : Call Erreur() : Exit Sub
            GAU_Input(i)
        End If


        ' Unit 2 is rewound once and then read straight through. Sections 2 to 6 come in order,
        ' and each ends with a record whose Tx is 0.
        Seek(2, 1)

        For ii = 2 To 6

            intp = i
23000:      Input(2, Tx)
            Input(2, Namz1)
            Input(2, c_par2)
            Input(2, c_par1)
            Input(2, maxgk1)
            Input(2, sitflag)
            Input(2, spcz1)
            Input(2, c_par4)
            Input(2, c_par3)
            Input(2, Alkfct1)
            Input(2, lz)
            dlspecies = False
            For Namsha = 1 To lz
                Input(2, aliter(Namsha))
                Input(2, idxx(Namsha))
                If idxx(Namsha) = 998 Or idxx(Namsha) = 999 Then dlspecies = True
            Next
            Input(2, dhdumck)
            Input(2, xstart1)
            Input(2, xstart1)

            ' Records are skipped for diffuse layer species in a DL database, SIT-flagged aqueous
            ' species under SIT, and section 5 when Iprint is 0.
            If DL_Datbase And dlspecies Then GoTo 23000
            If ii = 2 And Kkdav = 3 And sitflag = 1 Then GoTo 23000
            If Tx = 0 Then GoTo 24000
            If Iprint = 0 And ii = 5 Then GoTo 23000

            ' iadxx sets Iadx to the component's position, or 0 if absent; any missing reactant
            ' drops the species.
            For Namsha = 1 To lz
                Call iadxx(idxx(Namsha))
                If Iadx = 0 Then GoTo 23000
            Next

            ' Species rows follow the component rows, up to row 4000 (Ierr 2).
            i = i + 1
            If i > 4000 Then Ierr = 2 : Call Erreur() : Exit Sub

            Idy(i) = Tx
            Gk(i) = c_par1
            ' Only aqueous rows are marked with −1. The others keep the 0 set when Aqflag was
            ' cleared.
            If ii = 2 Then Aqflag(i) = -1.0
            Gk_Orig(i) = c_par1
            Dha(i) = c_par4
            Dhb(i) = c_par3
            Spcz(i) = spcz1
            Dh(i) = c_par2
            ReDim Preserve Namn(i)
            Namn(i) = Namz1
            Maxgk(i) = maxgk1
            Alkfct(i) = Alkfct1

            ' The coefficients fill row i of the stoichiometry matrix, one column per reactant
            ' component.
            For j = 1 To lz
                Call iadxx(idxx(j))
                a(i, Iadx) = aliter(j)
            Next j

            GoTo 23000

24000:      If ii = 2 And Idom = 5 Then
                Call SHM_Gelspecies(i, DL_Datbase)
            End If

            If ii = 2 And BLMoption Then Call BLM_Readspecies(i, nameite)


            If ii = 2 And DL_Diffuse Then
                Call DL_DifReadSpecies(i)

                If Ierr = 14 Then Call Erreur() : Exit Sub

            End If

            Nn(ii) = Nn(ii) + i - intp

        Next

        Fxdph = "n"

        ' Fxdph is reset before intype runs over the imin to imax range.
        Call intype(imin, imax)

    End Sub

#End Region


End Module

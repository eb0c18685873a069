' Keeps a set of per-species row arrays in step and prepares them for an equilibrium run. The rows
' form six consecutive groups whose sizes are Nn(1) to Nn(6). exrow swaps two rows across every
' parallel array. switcher and dupcmp use it to move a row between groups or to add a copied row
' while keeping each group contiguous. prep applies temperature corrections to Gk from file 7,
' derives the activity constants Aa and Bb, and checks the charge balance. nxtprb advances to the
' next sweep problem, and activh2o sets the water row's Gk from the solution's total
' concentration.
Option Strict Off
Option Explicit On
Partial Module modMaindrive
    ''' <summary>
    ''' Moves row iss from group l to group ltype using one swap per group boundary crossed, rather
    ''' than shifting every row in between. Each swap trades the moving row with the edge row of the
    ''' next group. On return, iss holds the row's new index.
    ''' </summary>
    Public Sub switcher(ByRef iss As Integer, ByRef l As Integer, ByRef ltype As Short)
        Dim j As Integer
        Dim K As Integer
        Dim ii As Integer
        ' The "dissolv2" caller always moves row Imin from group 4 to group 5, whatever arguments
        ' are passed.
        If Sentfromprocedure = "dissolv2" Then
            l = 4
            ltype = 5
            iss = Imin
        End If
        If l = ltype Then
            Exit Sub
        End If
        ii = 1
        K = 0
        ' K becomes the last index of group l; for example, with Nn = 2,3,2 and l = 1, K is 2.
        For j = 1 To l
            K = K + Nn(j)
        Next j
        ' When moving toward a lower group, the walk steps backward, and K is reset to the first
        ' index of group l instead.
        If ltype <= l Then ii = -1 : K = K - Nn(l) + 1
        ' The counts are updated before the loop so that each K step spans the group's new size.
        Nn(l) = Nn(l) - 1
        Nn(ltype) = Nn(ltype) + 1
        j = l
        ' Trace forward with Nn = 2,3,2, moving row 2 to group 3. The loop swaps (2,2) and then
        ' (2,5), and K stops at 8. The row ends at index 5, the first row of group 3, and the old
        ' row 5 becomes the first row of group 2.
        Do
            exrow(iss, K)
            j = j + ii
            iss = K
            K = K + Nn(j) * ii
        Loop Until j = ltype
    End Sub
    ''' <summary>
    ''' Swaps every per-row array entry between rows ex0 and ex1, including columns 1 to Nnn of a
    ''' and B. Every row reorder in this module relies on it to keep all the arrays aligned.
    ''' </summary>
    Public Sub exrow(ByRef ex0 As Integer, ByRef ex1 As Integer)
        Dim j As Integer
        Dim ex As Double
        Dim exs As String
        j = Idy(ex0)
        Idy(ex0) = Idy(ex1)
        Idy(ex1) = j
        For j = 1 To Nnn
            ex = a(ex0, j)
            a(ex0, j) = a(ex1, j)
            a(ex1, j) = ex
            ex = B(ex0, j)
            B(ex0, j) = B(ex1, j)
            B(ex1, j) = ex
        Next j
        ex = Gk(ex0)
        Gk(ex0) = Gk(ex1)
        Gk(ex1) = ex
        ex = Aqflag(ex0)
        Aqflag(ex0) = Aqflag(ex1)
        Aqflag(ex1) = ex
        ex = Aqflag2(ex0)
        Aqflag2(ex0) = Aqflag2(ex1)
        Aqflag2(ex1) = ex
        ex = Gk_Orig(ex0)
        Gk_Orig(ex0) = Gk_Orig(ex1)
        Gk_Orig(ex1) = ex
        ex = Dha(ex0)
        Dha(ex0) = Dha(ex1)
        Dha(ex1) = ex
        ex = Dhb(ex0)
        Dhb(ex0) = Dhb(ex1)
        Dhb(ex1) = ex
        ex = Spcz(ex0)
        Spcz(ex0) = Spcz(ex1)
        Spcz(ex1) = ex
        ex = Dh(ex0)
        Dh(ex0) = Dh(ex1)
        Dh(ex1) = ex
        exs = Namn(ex0)
        Namn(ex0) = Namn(ex1)
        Namn(ex1) = exs
        ex = Maxgk(ex0)
        Maxgk(ex0) = Maxgk(ex1)
        Maxgk(ex1) = ex
        ex = Gamma(ex0)
        Gamma(ex0) = Gamma(ex1)
        Gamma(ex1) = ex
        ex = C(ex0)
        C(ex0) = C(ex1)
        C(ex1) = ex
        ex = Alkfct(ex0)
        Alkfct(ex0) = Alkfct(ex1)
        Alkfct(ex1) = ex
        ' The isotherm arrays are swapped only when mCalledfromintype is True and the isotherm
        ' model is one of the named ones, or Idom is 6. Otherwise they stay in place.
        If mCalledfromintype = False Then Exit Sub
        If Isomodeltype = "Langmuir-Freundlich" Or Isomodeltype = "NICA" Or Isomodeltype = "Temkin" Or Idom = 6 Then
            ex = Iso_ncomp(ex0)
            Iso_ncomp(ex0) = Iso_ncomp(ex1)
            Iso_ncomp(ex1) = ex
            ex = Iso_logk(ex0)
            Iso_logk(ex0) = Iso_logk(ex1)
            Iso_logk(ex1) = ex
            ex = Iso_id1(ex0)
            Iso_id1(ex0) = Iso_id1(ex1)
            Iso_id1(ex1) = ex
            ex = Iso_id2(ex0)
            Iso_id2(ex0) = Iso_id2(ex1)
            Iso_id2(ex1) = ex
            ex = Iso_Expm(ex0)
            Iso_Expm(ex0) = Iso_Expm(ex1)
            Iso_Expm(ex1) = ex
        End If
    End Sub
    ''' <summary>
    ''' Appends a copy of row i with identifier idnew and log K 0, then moves it to the end of group
    ''' 1.
    ''' </summary>
    Public Sub dupcmp(ByRef i As Integer, ByRef idnew As Integer)
        Dim ii As Integer
        Dim j As Integer
        Dim l As Integer
        Dim n As Integer
        Dim p As Integer
        ' The new row goes just past the current last row of all six groups.
        ii = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6) + 1
        ' Only Namn is grown here. The other row arrays are written at index ii directly, so they
        ' must already reach it.
        ReDim Preserve Namn(ii)
        Idy(ii) = idnew
        For j = 1 To Nnn
            a(ii, j) = a(i, j)
            B(ii, j) = B(i, j)
        Next j
        Gk(ii) = 0
        Gk_Orig(ii) = Gk(ii)
        Dha(ii) = Dha(i)
        Dhb(ii) = Dhb(i)
        Spcz(ii) = Spcz(i)
        Dh(ii) = Dh(i)

        Namn(ii) = Namn(i)
        Maxgk(ii) = Maxgk(i)
        Gamma(ii) = Gamma(i)
        C(ii) = C(i)

        l = Nn(1) + 1
        ' This reduces to ii - 1, so the loop covers every row from the start of group 2 to the
        ' old end.
        p = l + ii - Nn(1) - 2

        ' Each swap with ii rotates the rows. With Nn(1) = 2 and ii = 6, rows 3,4,5,new become
        ' new,3,4,5, so the order is kept and the copy sits at index 3.
        For n = l To p
            exrow(n, ii)
        Next n

        Nn(1) = Nn(1) + 1
    End Sub
    ''' <summary>
    ''' Applies corrections to Gk, sets Aqflag2, computes the activity constants, seeds component
    ''' guesses, and rejects input whose charge imbalance is too large.
    ''' </summary>
    Public Sub prep()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim s31dd As Single

        Dim rh1dd As Single
        Dim tt0dd As Single
        Dim delclphdd As Single
        Dim delclpdd As Single
        Dim sphidd As Single
        Dim t0d As Double
        Dim foutd As Single
        Dim Goz As Double
        Dim t1d As Double
        Dim tsd As Double
        Dim phid As Single
        Dim saltd As Double
        Dim diffdd As Single


        Dim kt As Integer
        Dim spel(6) As Double
        Dim l As Integer

        Dim lz As Integer
        Dim sumsraw As Double
        Dim sumcharge As Double
        Dim uvalue As Double
        Dim sumtotal As Double

        ' mGkold holds each row's log K before any correction, so the temperature terms below are
        ' added to the unshifted value.
        ReDim mGkold(Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6))
        For i = Nn(1) + 1 To Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
            mGkold(i) = Gk(i)
            ' Every row outside group 1 is shifted by Dh times Vh.
            Gk(i) = Gk(i) - Dh(i) * Vh
            If Idom = 6 Then Gk_Orig(i) = Gk_Orig(i) - Dh(i) * Vh
        Next i

        tt0dd = Tempk - 273.16

        For i = 1 To Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
            ' Rows with Idy from 1270000 to 1299999 keep their current Aqflag2. For all other
            ' rows, the first matching branch below sets the flag to 1, and rows matching no
            ' branch get 0.
            If Not (Idy(i) >= 1270000 And Idy(i) <= 1299999) Then
                If (((Idy(i) >= 8110000) And (Idy(i) <= 8599999)) Or ((Idy(i) >= 13010000) And (Idy(i) <= 13399999))) Then
                    Aqflag2(i) = 1
                    ' for dissociated species:
                ElseIf Idom = 5 And SHM_Mode = "Suspension" And ((Idy(i) >= 12000000 And Idy(i) <= 12999999) Or (Idy(i) >= 1210 And Idy(i) <= 1299) Or Idy(i) = 1201) Then
                    Aqflag2(i) = 1
                ElseIf Right(Namn(i), 1) = "D" And (Idom <> 6 Or (Idy(i) >= 13410000 And Idy(i) <= 13429999)) Then
                    Aqflag2(i) = 1
                ElseIf Right(Namn(i), 4) = "D(s)" Then
                    Aqflag2(i) = 1
                ElseIf Idy(i) >= 13430000 And Idy(i) <= 13449999 Or Idy(i) >= 13530000 And Idy(i) <= 13549999 Or Idy(i) = 1343 Or Idy(i) = 1344 Or Idy(i) = 1353 Or Idy(i) = 1354 Then
                    Aqflag2(i) = 1
                ElseIf (Idom = 5 And SHM_Mode = "Suspension" Or SHM_Humoxcomplex > 0.5) And (Idy(i) > 13990000 And Idy(i) < 13999999) Then
                    Aqflag2(i) = 1
                ElseIf Idy(i) >= 9990000 And Idy(i) <= 9999999 Then
                    Aqflag2(i) = 1
                Else
                    Aqflag2(i) = 0
                End If
            End If
        Next i

        Dim llz As Integer
        lz = 0
        llz = 0

        Dim header As Object
        Dim spname As String
        Dim Equations_versionforVMINTEQ As Boolean = False
        ' The first item is either a format header or, in the older layout, already the first kt.
        Input(7, header)
        If header = "Power functions to equilibrium constants for Visual MINTEQ" Then
            Input(7, kt)
            Equations_versionforVMINTEQ = True
        Else
            kt = header
        End If

OPENLOOP:
        ' The read layout depends on two things: whether kt for the first record was already read
        ' with the header, and whether records carry a species name.
        If lz = 0 And Equations_versionforVMINTEQ = False Then
            Input(7, spel(0))
            Input(7, spel(1))
            Input(7, spel(2))
            Input(7, spel(3))
            Input(7, spel(4))
            Input(7, spel(5))
            Input(7, spel(6))
        ElseIf lz = 0 And Equations_versionforVMINTEQ = True Then
            Input(7, spname)
            Input(7, spel(0))
            Input(7, spel(1))
            Input(7, spel(2))
            Input(7, spel(3))
            Input(7, spel(4))
            Input(7, spel(5))
            Input(7, spel(6))
        ElseIf lz = 1 And Equations_versionforVMINTEQ = False Then
            Input(7, kt)
            Input(7, spel(0))
            Input(7, spel(1))
            Input(7, spel(2))
            Input(7, spel(3))
            Input(7, spel(4))
            Input(7, spel(5))
            Input(7, spel(6))
        Else
            Input(7, kt)
            Input(7, spname)
            Input(7, spel(0))
            Input(7, spel(1))
            Input(7, spel(2))
            Input(7, spel(3))
            Input(7, spel(4))
            Input(7, spel(5))
            Input(7, spel(6))
        End If

        lz = 1
        ' Reading ends at the second record whose kt is 0, after which the file is rewound so
        ' later reads start at its beginning.
        If kt = 0 Then llz = llz + 1
        If llz = 2 Then
            Seek(7, 1)
            GoTo CLOSEDLOOP
        End If

        iadyy(kt)
        l = Iady
        ' Records for species absent from the current tables (Iady 0) are skipped.
        If l = 0 Then GoTo OPENLOOP
        sphidd = 298.16
        foutd = sphidd

        t0d = spel(0) + (spel(1) * foutd) + (spel(2) / foutd)
        ' Evaluates the power function a + bT + c/T + d·log10 T + eT² + f/T² + g/√T at 298.16 K.
        Goz = t0d + spel(3) * Log10(foutd) + spel(4) * foutd * foutd + (spel(5) / (foutd * foutd)) + (spel(6) / Math.Sqrt(foutd))

        t1d = spel(0) + spel(1) * Tempk + (spel(2) / Tempk)
        tsd = t1d + spel(3) * Log10(Tempk) + spel(4) * Tempk * Tempk + (spel(5) / (Tempk * Tempk)) + (spel(6) / Math.Sqrt(Tempk))

        saltd = tsd - Goz

        ' The correction is the function's value at Tempk minus its value at 298.16 K. At Tempk =
        ' 298.16 the difference is 0, so Gk returns to mGkold, which also drops the Dh·Vh shift
        ' for that row.
        Gk(l) = mGkold(l) + saltd

        GoTo OPENLOOP

CLOSEDLOOP:

        ' Values here depend only on temperature, with s31dd measured downward from 374.11
        ' degrees.
        s31dd = 374.11 - tt0dd
        rh1dd = s31dd ^ 0.3333333333333333
        delclphdd = 1 + 0.1342489 * rh1dd - 0.003946263 * s31dd
        delclpdd = 3.1975 - 0.3151548 * rh1dd - 0.001203374 * s31dd
        sphidd = 7.48908E-13 * (s31dd ^ 4)
        diffdd = (delclphdd / (delclpdd + sphidd))

        phid = Math.Sqrt(diffdd)
        ' Below 373.16 K a polynomial in degrees is used. At 25 degrees it gives 87.74 − 9.45 =
        ' 78.29, which matches the note further down.
        If Tempk < 373.16 Then
            goz = 87.74 - tt0dd * (tt0dd * (1.41E-06 * tt0dd - 0.0009398) + 0.4008)
        Else
            goz = 5.321E+03F / Tempk + 233.76 - Tempk * (Tempk * (8.29E-07 * Tempk - 0.001417) + 0.9297)
        End If

        ' note: the dielectric constant of water at 25 °C is about 78 (Stumm and Morgan, p. 113 and Sposito, Chemistry of soils, p. 31).
        SC_Ee = Math.Sqrt(8 * goz * 8.876E-09F * 8.314F * Tempk)
        SC_Eep = Math.Sqrt(0.004 * goz * 8.876E-09F * 8.314F * Tempk)
        SC_Ere0 = goz * 8.876E-09F

        ' After this step, Aa varies as phid/(goz·Tempk)^1.5 and Bb as phid/(goz·Tempk)^0.5.
        goz = Math.Sqrt(goz * Tempk)
        Aa = 1.8246E+06 * phid / goz ^ (3)
        Bb = 50.29 * phid / (goz)

        i = Nnn
        goz = 0
        ' unspeciated:
        For j = 1 To Nnn
            If (Idx(j) >= 811 And Idx(j) <= 859) Or (Idx(j) >= 1101 And Idx(j) <= 1299) Or (Idx(j) >= 144 And Idx(j) <= 149) Then GoTo 50107
            goz = goz + T(j)
50107:
        Next j

        ' For each row in group 3, the matching component's log activity guess is set to −Gk. This
        ' happens only where Gx is effectively zero, so existing guesses are kept.
        l = Nn(1) + Nn(2) + 1
        k = Nn(1) + Nn(2) + Nn(3)
        If k >= l Then
            For i = l To k
                For j = 1 To Nnn
                    If Idy(i) = Idx(j) Then
                        If Math.Abs(Gx(j)) < 1.0E-310 Then Gx(j) = -Gk(i) : X(j) = 10 ^ Gx(j)
                    End If
                Next j
            Next i
        End If
        ' ============  CHARGE BALANCE CHECK FOR DEFAULT ASSIGNMENTS Aqflag2 AND Aqflag
        '    AND FOR UNSPECIATED CONCENTRATIONS OF COMPONENTS

        If Idom > 0 And Idom < 4.5 Then GAU_domprep()

        uvalue = 0
        sumsraw = 0
        sumcharge = 0

        ' Each component's total is weighted by the charge of its own species row. Positive
        ' charges add to the cation sum, and negative charges add their magnitude to the anion
        ' sum.
        For j = 1 To Nnn
            iadyy(Idx(j))
            i = Iady

            If Spcz(i) > 0 Then
                uvalue = uvalue + Spcz(i) * T(j)
            Else
                sumsraw = sumsraw - Spcz(i) * T(j)
            End If

            sumcharge = sumcharge + T(j) * Spcz(i) * Spcz(i)
        Next j

        sumcharge = sumcharge * 0.5
        diffdd = 0
        sumtotal = uvalue + sumsraw
        ' The percent difference is |anions − cations|/(anions + cations) × 100; for example,
        ' 0.010 and 0.008 give 11.1. When both sums are zero, the difference stays 0.
        If Math.Abs(sumtotal) > 1.0E-310 Then diffdd = CSng(Math.Abs((sumsraw - uvalue) / (sumsraw + uvalue)))
        diffdd = diffdd * 100

        If Detout = 0 Then

            WriteLine(6, "Charge balance - Unspeciated:")
            WriteLine(6, "Sum of cations= ", uvalue, "Sum of anions= ", sumsraw)
            WriteLine(6, "Percent difference= ", diffdd)

        End If

        ' Imbalances above 30 percent stop preparation with error 8, unless mIcharg is nonzero.
        If diffdd > 30 And mIcharg = 0 Then
            Ierr = 8
            Erreur()
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' Starts the next sweep problem or sets xstop to "y" when none remain. The point-count check
    ''' comes before Titrate, so a finished series never calls it.
    ''' </summary>
    Public Sub nxtprb(ByRef xstop As String)

        Fix_mthd = 1

        Dim k As Integer
        Dim ibr As Integer
        Dim ksave As Integer
        Dim x As Object
        Dim i2 As Short

        ksave = 0

        ' After the last problem of a sweep, a diagram run starts its next point at problem 1.
        ' ksave is set to 1 so that Iprob is not incremented again.
        If Iprob = mNprob Then
            If DI_Diagram = True Then
                If mDprob = mDI_Nopoints Then
                    xstop = "y"
                    FileClose(11)
                    Exit Sub
                Else
                    mDprob = mDprob + 1
                    Iprob = 1
                    ksave = 1
                End If
            Else
                xstop = "y"
                Exit Sub
            End If
        End If

        Iter = 0
        Cnv_fact = 10
        If ksave = 0 Then Iprob = Iprob + 1
        frmMain.DefInstance.lblProbno.Text = Str(Iprob)
        frmMain.DefInstance.lblProbno.Refresh()
        frmMain.DefInstance.lblWork.Text = "Visual MINTEQ is now running..."
        frmMain.DefInstance.lblWork.Refresh()

        ' ibr and k returned here are used below to name the swept component and to index its
        ' total.
        Titrate(ibr, k, ksave)

        If Chargeoption And (Nn(4) + Nn(5) > 0) Then
            Chargeoptimized = False
        Else
            SkipChargeopt = False
        End If

        ' From the second diagram point onward, vmint.out is reopened empty. At most 100 items are
        ' copied into it from vmint2.out, and only when Detout is 0.
        If DI_Diagram = True And mDprob >= 2 And Iprob = 1 Then
            FileClose(6)
            FileOpen(6, "vmint.out", OpenMode.Output)
            FileOpen(20, "vmint2.out", OpenMode.Input)
            i2 = 1

            Do
                If EOF(20) Then Exit Do
                Input(20, x)
                If Detout = 0 Then WriteLine(6, x)
                i2 = i2 + 1
            Loop Until i2 > 100
            FileClose(20)
        End If

        ' For a gas component, the stored log value is converted to a pressure. For example, −3.5
        ' gives 10^−3.5 ≈ 3.16E-4.
        If mUvalue2(Iprob - 1) <> 0 And Right(Namn(ibr), 3) = "(g)" Then
            Sweepvalue(1) = 10 ^ mUvalue2(Iprob - 1)
            If Iprob = mNprob Then LastCO2pressure = 10 ^ mUvalue2(Iprob)
        End If

        ' Setting Detout to 1 suppresses the sweep header, while the charge report in prep is
        ' written only when Detout is 0.
        If Detout <> 1 Then


            WriteLine(6, "This is the beginning of Sweep no. " & Iprob & " in the series of " & mNprob)

            If mSweep = "ACTIVITY" Then
                If mIdxtitr(1) = 330 Then
                    WriteLine(6, "The fixed pH is ", mUvalue(Iprob))
                ElseIf mIdxtitr(1) = 1 Then
                    WriteLine(6, "The fixed Eh is ", mUvalue(Iprob))
                ElseIf mUvalue2(Iprob) <> 0 And Right(Namn(ibr), 3) = "(g)" Then
                    WriteLine(6, "The fixed log activity of component " & Namn(ibr) & " is ", mUvalue2(Iprob))
                Else

                    WriteLine(6, "The fixed -log activity of component " & Namn(ibr) & " is ", mUvalue(Iprob))
                End If
            ElseIf mSweep = "TOTAL CONC" And mMulgen <> "Titration/mixing" Then
                WriteLine(6, "The total concentration of the component " & Namn(ibr) & " is ", T(k))
            End If

            WriteLine(6, "The log activity guesses for all components are as computed at")
            WriteLine(6, "the point of FIRST convergence in the previous problem")
        End If
    End Sub

    ''' <summary>
    ''' Uses the change-of-base rule. Math.Log gives −Infinity for 0 and NaN for negative input, and
    ''' the result passes on unchanged.
    ''' </summary>
    Public Function Log10(ByRef U5 As Double) As Double

        ' *************    CALCULATES COMMON LOGARITHMS

        Log10 = Math.Log(U5) / Math.Log(10)

    End Function

    ''' <summary>
    ''' Computes the water activity from the total dissolved concentration ws and stores it as
    ''' −log10 in Gk of the row for component 2.
    ''' </summary>
    Public Sub activh2o()
        Dim xgj As Double
        Dim ws As Double

        Dim wsh As Integer
        Dim p As Integer
        Dim x As Integer
        Dim r As Integer
        Dim psit As Integer
        Dim Z As Integer

        Dim funnum As Double
        Dim pz As Double
        Dim y As Double
        Dim activity As Double
        Dim sitsum As Double

        Dim funcwc As Double

        ' When Xmu is 0, the routine returns before any change, so the water row's Gk keeps its
        ' previous value.
        ws = 0
        'tot moles of salt in kg solution
        If Xmu = 0 Then Exit Sub
        xgj = Math.Sqrt(Xmu)
        ' With Kkdav 3, ws sums concentrations in groups 1 and 2. Sitparam terms are added for
        ' each cation–anion pair, and both feed an exponential activity formula.
        If Kkdav = 3 Then
            ws = 0
            For x = 1 To Nn(1) + Nn(2)
                ws = ws + C(x)
                If Spcz(x) > 0 Then
                    For r = 1 To Nn(1) + Nn(2)
                        If Spcz(r) < 0 Then sitsum = sitsum + Sitparam(x, r) * C(x) * C(r)
                    Next r
                End If
            Next x

            funnum = 2 * Math.Log(10) * Aa / (3.375)
            ' pz uses the square root of Xmu at 1.5 times its value. This explains the 3.375 (1.5
            ' cubed) in funnum.
            pz = (1 + 1.5 * xgj - 1 / (1 + 1.5 * xgj) - 2 * Math.Log(1 + 1.5 * xgj)) / ws
            y = Math.Log(10) * sitsum / (2 * ws)
            activity = 1 - funnum * pz + y
        Else
            'if species is a water then don't count its conc
            For p = 1 To Nnn
                ' Components with Idx 2 or lower, or in the listed ranges, are left out of the
                ' total.
                If Idx(p) <= 2 Then GoTo 50135
                If Idx(p) >= 811 And Idx(p) <= 859 Then GoTo 50135
                If Idx(p) >= 1101 And Idx(p) <= 1299 Then GoTo 50135
                If (Idx(p) >= 144 And Idx(p) <= 149) Then GoTo 50135
                ws = ws + T(p)
50135:
            Next p
        End If

        ' In every mode, each group-3 row matching a counted component adds 10^−Gk to ws.
        wsh = Nn(1) + Nn(2) + 1
        ' find hgo
        x = Nn(1) + Nn(2) + Nn(3)
        If x >= wsh Then
            For Z = wsh To x
                For p = 1 To Nnn
                    If Idy(Z) <> Idx(p) Then GoTo 50150
                    If Idx(p) <= 2 Then GoTo 50150
                    If Idx(p) >= 811 And Idx(p) <= 859 Then GoTo 50150
                    If Idx(p) >= 1101 And Idx(p) <= 1299 Then GoTo 50150
                    If (Idx(p) >= 144 And Idx(p) <= 149) Then GoTo 50150
                    ws = ws + 10 ^ ((-Gk(Z)))
50150:
                Next p
            Next Z
        End If

        r = 2
        iadyy(r)
        psit = Iady


        ' The linear form stays positive only while ws is below about 58.8. For example, ws = 0.1
        ' gives 0.9983 and Gk ≈ 7.4E-4.
        If Kkdav < 3 Then
            funcwc = 1 - 0.017 * ws
            Gk(psit) = -Log10(funcwc)
        Else
            ' Gk equals activity × ws / (55.5084 × ln 10), because −log10(exp(x)) is −x/ln 10.
            Gk(psit) = -Log10(Math.Exp((-activity * ws) / 55.5084))
        End If
    End Sub


End Module

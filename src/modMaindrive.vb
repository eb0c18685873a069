' Drives a series of chemical-equilibrium problems through a main loop. For each new problem,
' `init` resets the shared global state and `inputt` reads the problem. Sweep continuations come
' instead from `nxtprb`. After `prep` and `guess`, an inner loop runs `activh2o`, `solid`,
' `kcorr2`, `solve` and `solidx` until the result has converged and `Action` reads "finished". The
' output routines then run. All routines communicate through module-level and global state such as
' `Ierr`, `Gk`, `Nn`, `Action` and `Converged`, and the value of `Ierr` decides whether the run
' stops, rereads or continues a sweep.
Option Strict Off
Option Explicit On
Partial Module modMaindrive
    Private siteno As Integer
    Private idtu As Integer

    Dim mBidsite1(10, 12) As Integer
    Dim mBidsite2(10, 12) As Integer
    Dim mTrisite1(10, 16) As Integer
    Dim mTrisite2(10, 16) As Integer
    Dim mTrisite3(10, 16) As Integer

    Private mAdabase(9) As String

    Private mAddHA As Boolean
    Private mCalledfromintype As Boolean
    Dim mBinos(10) As Short
    Dim mTrinos(10) As Short
    Private mConcbfa As Single
    Private mConcbha As Single
    Private mCounterdabase(9) As String
    Dim mComno(10) As Short
    Private mDI_Compid As Integer
    Private mDI_Nopoints As Integer
    Private mDI_Start As Double
    Private mDI_Inc As Double
    Dim mDvalue() As Double
    ''' <summary>
    ''' Prep and the capture of starting `Gk` values in `maind` only happen while this is below 2;
    ''' `init` resets it to 0.
    ''' </summary>
    Private mDprob As Integer

    Private mfFAinSolidHS As Double
    Private mfHAinSolidHS As Double
    Private mfHAinDissolvedHS As Double
    Private mfFAinDissolvedHS As Double

    Dim mGkold() As Double
    Dim mUvalue() As Double
    Dim mUvalue2() As Double
    Private o As Double
    Private mIcharg As Short
    ''' <summary>
    ''' Set to 1 in `maind`'s inner loop after `dummycmp` runs, so that `actvty` is called before
    ''' `solve` on that pass.
    ''' </summary>
    Private mIdumcmp As Integer
    Dim mIconflct(20) As Integer
    Dim mIdxtitr(11) As Integer
    Private mIsolidoption As Short
    ''' <summary>
    ''' When greater than zero after a problem's output, the next outer pass continues the sweep
    ''' through `nxtprb` instead of reading a new problem.
    ''' </summary>
    Private mIsweep As Short
    Dim mLk2ind(2) As Integer
    Dim mLogkfa(8) As Single
    Dim mLogkha(8) As Single
    Private mLogkcf As Single
    Private mLogkch As Single
    Private mLk2 As Single
    Private mLsratio As Single
    Dim mMonos(10) As Short
    Dim mMonsite(10, 8) As Integer
    ''' <summary>
    ''' Count of problems started by `maind`, shown in the form's problem-number label.
    ''' </summary>
    Dim mMprob As Integer
    Private mMulgen As String
    Dim mND_concsites(14) As Double
    Private mNctitr As Short
    Private mNprob As Short
    Private mNumsetsi As Integer
    Private mOnlymultioption As String
    Dim mSitefraction(4) As Single
    Private mStartval As Double
    Private mStartval2 As Double
    Private mStotitr(11) As Double
    Private mSweep As String

    Dim mSweepva(40) As Double
    Private mTitrsecond As Short

    Private mVoltitrant As Double
    Private mVolorigsolution As Double
    Private mValinc As Double

    ''' <summary>
    ''' Runs every problem until input is exhausted or an error stops the run; there is no other
    ''' exit from the outer `Do` loop.
    ''' </summary>
    Public Sub maind()
        Dim gkSave() As Double
        Dim probCount As Short
        Dim idx, nComp, nFixed As Integer
        Dim newProblem As String = "y"
        Dim doneFlag As String = "n"
        mMprob = 0
        Ierr = 0
        Ermsg = "no"
        mStartval2 = 0
        DL_PermanentSurf = False
        DL_PermanentInt = False
        DL_Diffuse = False
        ' In transport mode the problem count is read from tranprob.dat in the run directory;
        ' `Transprob` is that count plus one.
        If Transportoption Then
            FileOpen(27, Rundirectory & "\tranprob.dat", OpenMode.Input)
            Input(27, probCount)
            Transprob = probCount + 1
            FileClose(27)
        End If
        Do
            ' `And` binds tighter than `Or`, so the run ends for codes 1 to 7 and for 14.
            If Ierr > 0 And Ierr <= 7 Or Ierr = 14 Then
                Exit Sub
            End If
            ' Any other code above 7 except 13 abandons the current problem and reads a new one;
            ' `init` then clears `Ierr` to 0.
            If Ierr > 7 And Not (Ierr = 13) Then
                newProblem = "y"
            End If
            Lastime = "n"
            If newProblem = "y" Then
                Iprob = 1
                mMprob = mMprob + 1
                K1 = 0
                WriteSweepRow()
                init()
                inputt(doneFlag)
                ' This is a comparison, not an assignment, so `PH_sweep` becomes True when
                ' `inputt` did not report end of input.
                PH_sweep = doneFlag = "n"
                ' With the charge option on and any components counted in `Nn(4)` or `Nn(5)`,
                ' charge optimization is marked as pending for this problem.
                If Chargeoption And Nn(4) + Nn(5) > 0 Then
                    Chargeoptimized = False
                    SkipChargeopt = True
                Else
                    SkipChargeopt = False
                End If
                If Ierr <> 0 Then
                    Exit Sub
                End If
                If doneFlag = "y" Then
                    Exit Sub
                End If
                frmMain.DefInstance.lblProbno.Text = Trim(Str(mMprob))
                frmMain.DefInstance.lblProbno.Refresh()
                frmMain.DefInstance.lblWork.Text = "Visual MINTEQ is now running..."
                frmMain.DefInstance.lblWork.Refresh()
            Else
                ' Code 13 is cleared here so that the sweep continues with the next step instead
                ' of rereading input.
                If Ierr = 13 Then
                    Ierr = 0
                End If
                ' When `nxtprb` reports the sweep is done, the flag is reset and the loop restarts
                ' with a fresh problem read.
                nxtprb(doneFlag)
                Chargeoptimized = False
                If doneFlag = "y" Then
                    newProblem = "y"
                    doneFlag = "n"
                    Continue Do
                End If
                WriteSweepRow()
            End If
            ' `Iprob` is set to 1 only in the new-problem branch, so `prep` and `guess` run once
            ' per read problem, not per sweep step.
            If Iprob = 1 Then
                If mDprob < 2 Then
                    prep()
                End If
                guess()
            End If
            If Ierr = 0 Then
                While True
                    mIdumcmp = 0
                    nFixed = Nxf + Netgain
                    ' When the count of fixed entries, `Nxf` plus `Netgain`, equals `Nnn` after
                    ' precipitation, `dummycmp` adjusts the component set and sets `mIdumcmp`.
                    If Action = "precipitated" And nFixed = Nnn Then
                        dummycmp(gkSave)
                        mIdumcmp = 1
                    End If
                    nComp = Nn(1) + Nn(2)
                    ' The saved array is resized to the current component count, keeping earlier
                    ' values. On the first pass of a problem with `mDprob` below 2, the starting
                    ' `Gk` values are stored; every later pass restores them. For example, with
                    ' `Nn(1)`=3 and `Nn(2)`=2, slots 1 to 5 are used and slot 0 is left unused.
                    ReDim Preserve gkSave(nComp)
                    For idx = 1 To nComp
                        If Iter = 0 And Iprob = 1 And mDprob < 2 Then
                            gkSave(idx) = Gk(idx)
                        Else
                            Gk(idx) = gkSave(idx)
                        End If
                    Next idx
                    If Iter = 0 And Iprob = 1 Then
                        prep2()
                    End If
                    activh2o()
                    solid()
                    ' A failure returns to the top of the outer loop, where the `Ierr` checks
                    ' choose between stopping, rereading or continuing.
                    If Ierr <> 0 Then
                        Continue Do
                    End If
                    kcorr2()
                    If mIdumcmp = 1 Then
                        actvty()
                    End If
                    solve()
                    solidx()
                    If Ierr <> 0 Then
                        Continue Do
                    End If
                    K1 = K1 + 1
                    ' Each non-converged pass escalates `Fix_mthd` from 1 to 2 to 3; it stays at 3
                    ' after that.
                    If Converged = "n" Then
                        If Fix_mthd = 1 Then
                            Fix_mthd = 2
                        ElseIf Fix_mthd = 2 Then
                            Fix_mthd = 3
                        End If
                    ElseIf Not (Trim(Action) = "finished") Then
                        Chargeoptimized = False
                    Else
                        ' Leaves only when no charge optimization is pending; otherwise one more
                        ' pass runs with `SkipChargeopt` cleared.
                        If Not (Chargeoption And Nn(4) + Nn(5) > 0 And Not Chargeoptimized) Then
                            Exit While
                        End If
                        SkipChargeopt = False
                    End If
                End While
                ' The output routines below run with `Lastime` set to "y", marking the final pass
                ' for this problem.
                Lastime = "y"
                outcmp()
                outspc()
                outpc()
                State = "both"
                iap()
                If Detout = 0 Then
                    WriteLine(6, "")
                    WriteLine(6, "END OF THIS PROBLEM")
                    WriteLine(6, "----------------------------")
                End If
                If mIsweep > 0 Then
                    newProblem = "n"
                End If
                ' File units 2 and 3 are closed at the end of every solved problem or sweep step.
                FileClose(2)
                FileClose(3)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Restores the global solver state to its defaults before each new problem is read. Examples
    ''' are `Fix_mthd` 1, `Tis` 4, `Systemph` 7 and `Cnv_fact` 10, with the counters and index
    ''' arrays zeroed.
    ''' </summary>
    Public Sub init()
        Fix_mthd = 1
        System.Array.Clear(mLk2ind, 0, mLk2ind.Length)
        System.Array.Clear(Nn, 0, Nn.Length)
        Nnn = 0
        Xmu = 0
        Tis = 4
        Nopen = 0
        Imin = 0
        SC_Numads = 0
        Systemph = 7
        Sentfromprocedure = Nothing
        SHM_FAxist = False
        SHM_HAxist = False
        System.Array.Clear(SC_Iads, 0, SC_Iads.Length)
        System.Array.Clear(SC_Iabq, 0, SC_Iabq.Length)
        System.Array.Clear(SC_Shape, 0, SC_Shape.Length)
        State = Nothing
        Lastime = Nothing
        Iter = 0
        Cnv_fact = 10
        System.Array.Clear(C, 0, C.Length)
        Gc = Nothing
        System.Array.Clear(Gk, 0, Gk.Length)
        Gk1 = Nothing
        System.Array.Clear(Idy, 0, Idy.Length)
        System.Array.Clear(Spcz, 0, Spcz.Length)
        System.Array.Clear(Dha, 0, Dha.Length)
        System.Array.Clear(Dhb, 0, Dhb.Length)
        System.Array.Clear(Dh, 0, Dh.Length)
        System.Array.Clear(Maxgk, 0, Maxgk.Length)
        Namn = Nothing
        System.Array.Clear(Alkfct, 0, Alkfct.Length)
        System.Array.Clear(Gamma, 0, Gamma.Length)
        System.Array.Clear(SHM_Actfraction, 0, SHM_Actfraction.Length)
        Iso_ncomp = Nothing
        Iso_id1 = Nothing
        Iso_id2 = Nothing
        System.Array.Clear(Gx, 0, Gx.Length)
        System.Array.Clear(X, 0, X.Length)
        System.Array.Clear(Idx, 0, Idx.Length)
        System.Array.Clear(T, 0, T.Length)
        System.Array.Clear(a, 0, a.Length)
        System.Array.Clear(B, 0, B.Length)
        System.Array.Clear(SC_Iads, 0, SC_Iads.Length)
        System.Array.Clear(SC_Iabq, 0, SC_Iabq.Length)
        DL_Diffuse = False
        System.Array.Clear(Idfixed, 0, Idfixed.Length)
        System.Array.Clear(Idepend, 0, Idepend.Length)
        System.Array.Clear(Idxopen, 0, Idxopen.Length)
        System.Array.Clear(Idydum, 0, Idydum.Length)
        System.Array.Clear(Iexcode, 0, Iexcode.Length)
        System.Array.Clear(mIconflct, 0, mIconflct.Length)
        Ipta = Nothing
        Jpta = Nothing
        Imax = Nothing
        Jmax = Nothing
        System.Array.Clear(Stoica, 0, Stoica.Length)
        System.Array.Clear(Maxgk, 0, Maxgk.Length)
        System.Array.Clear(Newexcl, 0, Newexcl.Length)
        System.Array.Clear(Reguess, 0, Reguess.Length)
        System.Array.Clear(DL_M998, 0, DL_M998.Length)
        System.Array.Clear(DL_M999, 0, DL_M999.Length)
        ' Clearing the error code here lets a problem abandoned with a code above 7 be followed by
        ' a clean read in `maind`.
        Ierr = 0
        Iflag = 0
        K1 = 0
        SHM_M1398 = 0
        SHM_M1399 = 0
        System.Array.Clear(SHM_Gelfraction, 0, SHM_Gelfraction.Length)
        BLMoption = False
        Chargeoption = False
        Chargeoptimized = False
        SkipChargeopt = False
        Cationsum = 0
        Anionsum = 0
        Aa = 0
        Bb = 0
        Netgain = 0
        Nexclude = 0
        Nxf = 0
        Action = Nothing
        Converged = Nothing
        inite()
        ' The module's problem, titration and sweep counters are reset so that no titration or
        ' sweep state carries into the next problem.
        mNprob = 0
        mNctitr = 0
        mStartval2 = 0
        mDprob = 0
        DI_Diagram = False
        mOnlymultioption = Nothing
        Isodatabase = Nothing
        Isomodeltype = Nothing
        NICA_Susp = False
        System.Array.Clear(mIdxtitr, 0, mIdxtitr.Length)
        System.Array.Clear(mStotitr, 0, mStotitr.Length)
        System.Array.Clear(Stoica, 0, Stoica.Length)
    End Sub
End Module

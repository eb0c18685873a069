Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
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
    Private mIdumcmp As Integer
    Dim mIconflct(20) As Integer
    Dim mIdxtitr(11) As Integer
    Private mIsolidoption As Short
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

    Public Sub maind()
        Dim chargeLoop As Short
        Dim gkSave() As Double
        Dim probCount As Short
        Dim actionText As String = CStr(0)
        Dim idx, nComp, nFixed As Integer
        Dim newProblem As String = "y"
        Dim doneFlag As String = "n"
        mMprob = 0
        modTorledor.Ierr = 0
        modTorledor.Ermsg = "no"
        mStartval2 = 0
        modTorledor.DL_PermanentSurf = False
        modTorledor.DL_PermanentInt = False
        modTorledor.DL_Diffuse = False
        If modTorledor.Transportoption Then
            FileOpen(27, modTorledor.Rundirectory & "\tranprob.dat", OpenMode.Input)
            Input(27, probCount)
            ' Transprob is one more than the count read from tranprob.dat. The file is opened,
            ' read once and closed before any problem runs.
            modTorledor.Transprob = probCount + 1
            FileClose(27)
        End If
        Do
            ' VB binds And tighter than Or, so this reads (1..7) Or 14. Those codes end the whole
            ' run. Any other nonzero code drops to the checks below.
            If modTorledor.Ierr > 0 And modTorledor.Ierr <= 7 Or modTorledor.Ierr = 14 Then
                Exit Sub
            End If
            ' Codes above 7 other than 13 drop the current sweep and read the next problem. Code
            ' 13 keeps the sweep going and is cleared before nxtprb.
            If modTorledor.Ierr > 7 And Not (modTorledor.Ierr = 13) Then
                newProblem = "y"
            End If
            modTorledor.Lastime = "n"
            If newProblem = "y" Then
                modTorledor.Iprob = 1
                mMprob = mMprob + 1
                modTorledor.K1 = 0
                modSolve.WriteSweepRow()
                init()
                inputt(doneFlag)
                modSolve.PH_sweep = doneFlag = "n"
                ' With charge balancing and components in the Nn(4) or Nn(5) groups, the first
                ' solve runs without charge optimisation. The loop below turns it on once the
                ' plain solution has finished.
                If modTorledor.Chargeoption And modTorledor.Nn(4) + modTorledor.Nn(5) > 0 Then
                    modTorledor.Chargeoptimized = False
                    modTorledor.SkipChargeopt = True
                Else
                    modTorledor.SkipChargeopt = False
                End If
                ' Input errors and the end-of-input flag both stop the run before anything is
                ' shown on the form.
                If modTorledor.Ierr <> 0 Then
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
                If modTorledor.Ierr = 13 Then
                    modTorledor.Ierr = 0
                End If
                ' A "y" from nxtprb means the sweep is over, so the next pass reads a fresh
                ' problem.
                nxtprb(doneFlag)
                modTorledor.Chargeoptimized = False
                If doneFlag = "y" Then
                    newProblem = "y"
                    doneFlag = "n"
                    Continue Do
                End If
                modSolve.WriteSweepRow()
            End If
            If modTorledor.Iprob = 1 Then
                ' When mDprob is 2 or more, prep is skipped for this problem.
                If mDprob < 2 Then
                    prep()
                End If
                modGuess.guess()
            End If
            If modTorledor.Ierr = 0 Then
                While True
                    actionText = Trim(modTorledor.Action)
                    mIdumcmp = 0
                    nFixed = modTorledor.Nxf + modTorledor.Netgain
                    ' Every component is fixed or gained and a solid has just precipitated.
                    ' dummycmp then reworks the saved estimates, and the activities are refreshed
                    ' after kcorr2.
                    If modTorledor.Action = "precipitated" And nFixed = modTorledor.Nnn Then
                        nComp = UBound(gkSave, 1)
                        dummycmp(gkSave)
                        mIdumcmp = 1
                    End If
                    nComp = modTorledor.Nn(1) + modTorledor.Nn(2)
                    ' Preserve keeps the estimates already saved. Any slots added by a larger
                    ' component count start at zero.
                    ReDim Preserve gkSave(nComp)
                    For idx = 1 To nComp
                        ' Gk is captured once, on the first pass of the first sub-problem. Every
                        ' later pass restarts from those values instead of the last iterate.
                        If modTorledor.Iter = 0 And modTorledor.Iprob = 1 And mDprob < 2 Then
                            gkSave(idx) = modTorledor.Gk(idx)
                        Else
                            modTorledor.Gk(idx) = gkSave(idx)
                        End If
                    Next idx
                    If modTorledor.Iter = 0 And modTorledor.Iprob = 1 Then
                        prep2()
                    End If
                    activh2o()
                    modGuess.solid()
                    ' Continue Do goes back to the outer error test. That test ends the run or
                    ' reads a new problem, depending on the code.
                    If modTorledor.Ierr <> 0 Then
                        Continue Do
                    End If
                    modGuess.kcorr2()
                    If mIdumcmp = 1 Then
                        modGuess.actvty()
                    End If
                    modSolve.solve()
                    modSolidx.solidx()
                    If modTorledor.Ierr <> 0 Then
                        Continue Do
                    End If
                    modTorledor.K1 = modTorledor.K1 + 1
                    ' Without convergence the fixing method steps 1 to 2 to 3 and then stays at 3
                    ' for further passes.
                    If modTorledor.Converged = "n" Then
                        If modTorledor.Fix_mthd = 1 Then
                            modTorledor.Fix_mthd = 2
                        ElseIf modTorledor.Fix_mthd = 2 Then
                            modTorledor.Fix_mthd = 3
                        End If
                    ElseIf Not (Trim(modTorledor.Action) = "finished") And chargeLoop = 0 Then
                        modTorledor.Chargeoptimized = False
                    Else
                        ' A finished run ends here unless a charge-balanced problem still needs
                        ' its optimised pass. In that case SkipChargeopt is cleared and the loop
                        ' solves once more.
                        If Not (modTorledor.Chargeoption And modTorledor.Nn(4) + modTorledor.Nn(5) > 0 And Not modTorledor.Chargeoptimized) Then
                            Exit While
                        End If
                        modTorledor.SkipChargeopt = False
                    End If
                End While
                ' Lastime is set before the output routines and stays "y" until the next pass
                ' resets it.
                modTorledor.Lastime = "y"
                modOutput.outcmp()
                modOutput.outspc()
                modOutput.outpc()
                ' iap runs with State "both" after the component, species and phase output.
                modTorledor.State = "both"
                modSolidx.iap()
                If modTorledor.Detout = 0 Then
                    WriteLine(6, "")
                    WriteLine(6, "END OF THIS PROBLEM")
                    WriteLine(6, "----------------------------")
                End If
                ' During a sweep the next pass calls nxtprb instead of reading input.
                If mIsweep > 0 Then
                    newProblem = "n"
                End If
                ' Units 2 and 3 are closed only after a problem that reached the solver. On error
                ' paths the loop returns before this point.
                FileClose(2)
                FileClose(3)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Resets the shared solver state before each new problem is read, so nothing carries over from
    ''' the previous problem.
    ''' </summary>
    Public Sub init()
        modTorledor.Fix_mthd = 1
        System.Array.Clear(mLk2ind, 0, mLk2ind.Length)
        System.Array.Clear(modTorledor.Nn, 0, modTorledor.Nn.Length)
        modTorledor.Nnn = 0
        modTorledor.Xmu = 0
        ' Tis, Systemph and Cnv_fact get fixed starting values here. Input may change them.
        modTorledor.Tis = 4
        modTorledor.Nopen = 0
        modTorledor.Imin = 0
        modTorledor.SC_Numads = 0
        modTorledor.Systemph = 7
        modTorledor.Sentfromprocedure = Nothing
        modTorledor.SHM_FAxist = False
        modTorledor.SHM_HAxist = False
        System.Array.Clear(modTorledor.SC_Iads, 0, modTorledor.SC_Iads.Length)
        System.Array.Clear(modTorledor.SC_Iabq, 0, modTorledor.SC_Iabq.Length)
        System.Array.Clear(modTorledor.SC_Shape, 0, modTorledor.SC_Shape.Length)
        modTorledor.State = Nothing
        modTorledor.Lastime = Nothing
        modTorledor.Iter = 0
        modTorledor.Cnv_fact = 10
        System.Array.Clear(modTorledor.C, 0, modTorledor.C.Length)
        modTorledor.Gc = Nothing
        System.Array.Clear(modTorledor.Gk, 0, modTorledor.Gk.Length)
        modTorledor.Gk1 = Nothing
        System.Array.Clear(modTorledor.Idy, 0, modTorledor.Idy.Length)
        System.Array.Clear(modTorledor.Spcz, 0, modTorledor.Spcz.Length)
        System.Array.Clear(modTorledor.Dha, 0, modTorledor.Dha.Length)
        System.Array.Clear(modTorledor.Dhb, 0, modTorledor.Dhb.Length)
        System.Array.Clear(modTorledor.Dh, 0, modTorledor.Dh.Length)
        System.Array.Clear(modTorledor.Maxgk, 0, modTorledor.Maxgk.Length)
        modTorledor.Namn = Nothing
        System.Array.Clear(modTorledor.Alkfct, 0, modTorledor.Alkfct.Length)
        System.Array.Clear(modTorledor.Gamma, 0, modTorledor.Gamma.Length)
        System.Array.Clear(modTorledor.SHM_Actfraction, 0, modTorledor.SHM_Actfraction.Length)
        modTorledor.Iso_ncomp = Nothing
        modTorledor.Iso_id1 = Nothing
        modTorledor.Iso_id2 = Nothing
        System.Array.Clear(modTorledor.Gx, 0, modTorledor.Gx.Length)
        System.Array.Clear(modTorledor.X, 0, modTorledor.X.Length)
        System.Array.Clear(modTorledor.Idx, 0, modTorledor.Idx.Length)
        System.Array.Clear(modTorledor.T, 0, modTorledor.T.Length)
        System.Array.Clear(modTorledor.a, 0, modTorledor.a.Length)
        System.Array.Clear(modTorledor.B, 0, modTorledor.B.Length)
        System.Array.Clear(modTorledor.SC_Iads, 0, modTorledor.SC_Iads.Length)
        System.Array.Clear(modTorledor.SC_Iabq, 0, modTorledor.SC_Iabq.Length)
        modTorledor.DL_Diffuse = False
        System.Array.Clear(modTorledor.Idfixed, 0, modTorledor.Idfixed.Length)
        System.Array.Clear(modTorledor.Idepend, 0, modTorledor.Idepend.Length)
        System.Array.Clear(modTorledor.Idxopen, 0, modTorledor.Idxopen.Length)
        System.Array.Clear(modTorledor.Idydum, 0, modTorledor.Idydum.Length)
        System.Array.Clear(modTorledor.Iexcode, 0, modTorledor.Iexcode.Length)
        System.Array.Clear(mIconflct, 0, mIconflct.Length)
        modTorledor.Ipta = Nothing
        modTorledor.Jpta = Nothing
        modTorledor.Imax = Nothing
        modTorledor.Jmax = Nothing
        System.Array.Clear(modTorledor.Stoica, 0, modTorledor.Stoica.Length)
        System.Array.Clear(modTorledor.Maxgk, 0, modTorledor.Maxgk.Length)
        System.Array.Clear(modTorledor.Newexcl, 0, modTorledor.Newexcl.Length)
        System.Array.Clear(modTorledor.Reguess, 0, modTorledor.Reguess.Length)
        System.Array.Clear(modTorledor.DL_M998, 0, modTorledor.DL_M998.Length)
        System.Array.Clear(modTorledor.DL_M999, 0, modTorledor.DL_M999.Length)
        ' Clearing Ierr lets a problem that follows a recoverable error start clean.
        modTorledor.Ierr = 0
        modTorledor.Iflag = 0
        modTorledor.K1 = 0
        modTorledor.SHM_M1398 = 0
        modTorledor.SHM_M1399 = 0
        System.Array.Clear(modTorledor.SHM_Gelfraction, 0, modTorledor.SHM_Gelfraction.Length)
        modTorledor.BLMoption = False
        modTorledor.Chargeoption = False
        modTorledor.Chargeoptimized = False
        modTorledor.SkipChargeopt = False
        modTorledor.Cationsum = 0
        modTorledor.Anionsum = 0
        modTorledor.Aa = 0
        modTorledor.Bb = 0
        modTorledor.Netgain = 0
        modTorledor.Nexclude = 0
        modTorledor.Nxf = 0
        modTorledor.Action = Nothing
        modTorledor.Converged = Nothing
        ' The solver's own state is reset together with the shared arrays.
        modSolve.inite()
        mNprob = 0
        mNctitr = 0
        mStartval2 = 0
        mDprob = 0
        modTorledor.DI_Diagram = False
        mOnlymultioption = Nothing
        modTorledor.Isodatabase = Nothing
        modTorledor.Isomodeltype = Nothing
        modTorledor.NICA_Susp = False
        System.Array.Clear(mIdxtitr, 0, mIdxtitr.Length)
        System.Array.Clear(mStotitr, 0, mStotitr.Length)
        System.Array.Clear(modTorledor.Stoica, 0, modTorledor.Stoica.Length)
    End Sub
End Module

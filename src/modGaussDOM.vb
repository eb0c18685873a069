Option Strict Off
Option Explicit On
Module modGaussDOM
Private mCs As Single, mDocmg As Single
Private mPocmg As Single, mPrcntc As Single, mMolwt As Single
Private mIdxPOC As Integer
Private mBligand(14, 6) As Single, mGkcl(14, 6) As Single
Private mIdrxcl(14, 6) As Integer, mIdxcl(14, 6) As Integer
Private mJmaxcl(14, 6) As Integer, mJptacl(14, 4, 6) As Integer
Private mNrxcl(6) As Integer, mSigma(6) As Single
Private mSpczcl(14, 6) As Single, mTotacid(6) As Single

'####################################################################################
'   GAU component variables     Component   # of
'                                  No.     reactions
'                                  ---     ---------
'       component #1                144        mNrxcl(1)
'       component #2                145        mNrxcl(2)
'       component #3                146        mNrxcl(3)
'       component #4                147        mNrxcl(4)
'       component #5                148        mNrxcl(5)
'       component #6                149        mNrxcl(6)

'       Stoichiometric reactions for component i:
'           mIdrxcl(j,i) = Index of the dependent species of reaction j, component i.
'           mGkcl(j,i) = Log10K of reaction j, component i.
'           mBligand(j,i) = Number of ligand binding sites on component i involved in
'               reaction j.
'           mSpczcl(j,i) = Sites per charge of reaction j, component i.
'           mTotacid(i) = Total acidity of component i (umol/mgC).
'           mIdxcl(j,i) = Master species j (other than the component and water) taking part
'               in the reactions of component i.
'####################################################################################
Public Sub GAU_ReadParam()

'   Reset all relevant arrays:
Call System.Array.Clear(mNrxcl, 0, mNrxcl.Length)
' mNrxcl counts are incremented in GAU_Input, so they must start at zero each run; mGkcl, mBligand
' and mSpczcl are overwritten per reaction instead.
Call System.Array.Clear(mIdrxcl, 0, mIdrxcl.Length)
Call System.Array.Clear(mIdxcl, 0, mIdxcl.Length)

'   Reads DOC & POC (mg/l), index of the POC component, percent organic carbon and molecular weight.
Input(1, mDocmg)
Input(1, mPocmg)
Input(1, mIdxPOC)
Input(1, mPrcntc)
Input(1, mMolwt)
GAU_Domchrg = "FIXED"
' Charge varies with binding only for Idom = 2 with no particulate carbon; otherwise site charges
' stay as read.
If Idom = 2 And mPocmg = 0 Then GAU_Domchrg = "VARIABLE"
End Sub

''' <summary>
''' Appends each usable library reaction to the species arrays after index i and files it under one
''' of the six components. i is ByRef and ends as Nn(1) + Nn(2).
''' </summary>
Public Sub GAU_Input(ByRef i As Integer)

Dim Ipm As Integer, N As Integer, K As Short
Dim Log10k As Double, Gigml As Single, Xxmu As Single, Noval As Single, Totacidity As Single
Dim Isitespervalue As Single, Hap As Single, Hbp As Single
Dim Xkey As String, Xcomp As String, SiteType As String, XmcC As String
'	Local arrays for temporary values
Dim X(12) As Single, Cl(12) As Single, Ix(12) As Integer
Dim Jx(6) As Integer   '    master species count for component 1,... n
Dim Iy As Integer, Mv As Short, Ib As Integer, L As Integer, ISpec As Integer

'Description of critical parameters:
'   Ib = component index of the reaction.

Call System.Array.Clear(mTotacid, 0, mTotacid.Length)
FileOpen(14, Odabase, OpenMode.Input) ' CL = Component Library file
Ipm = i  ' save i.

Do    ' primary do loop for input
    Input(14, N) ' Read the index of this reaction
    Input(14, Xcomp)  '  Read Component & reaction type name
    Input(14, Noval)
    Input(14, Log10k) '  Read log K of this reaction
    Input(14, Gigml)
    Input(14, Xxmu)
    Input(14, Isitespervalue)  '  site/charge value
    Input(14, Hap)    '   Read Hap and Hbp
    Input(14, Hbp)
    Input(14, K)  '   Read the number of species in this reaction
    ' A record with index 0 ends reading, but all ten header fields must still precede it.
    If EOF(14) Or N = 0 Then
       Exit Do
    End If

    For Mv = 1 To K
       ' Read stoichiometry, ligand count and master species index of each species
        Input(14, X(Mv))
        Input(14, Cl(Mv))
        Input(14, Ix(Mv))
    Next Mv

    Input(14, Totacidity)  '   Read in total acidity
    Input(14, Xkey)
    Input(14, SiteType)

    '   convert Index(X(Mv)) to a pointer from 1 to 120
    For Mv = 1 To K
        Call iadxx(Ix(Mv))
        ' One master species outside the basis set drops the whole reaction; its species fields
        ' are already read, so the file stays aligned on the next record.
        If Iadx = 0 Then GoTo LookForNextRxn
    Next Mv

    i = i + 1
    Idy(i) = N
    Gk(i) = Log10k
    Dha(i) = Hap
    Dhb(i) = Hbp
    '   obtain total acid sites from cl files:
    If N = 1443300 Then mTotacid(1) = Totacidity
    If N = 1453300 Then mTotacid(2) = Totacidity
    If N = 1463300 Then mTotacid(3) = Totacidity
    If N = 1473300 Then mTotacid(4) = Totacidity
    If N = 1483300 Then mTotacid(5) = Totacidity
    If N = 1493300 Then mTotacid(6) = Totacidity
    Spcz(i) = Isitespervalue     ' sites/charge values input from reaction data file
    ' Dh(i) holds Noval only until the loop below reads it for mSigma; it is set to 0 afterwards.
    Dh(i) = Noval
    ReDim Preserve Namn(i)
    Namn(i) = Xkey
    Maxgk(i) = Gigml
    Alkfct(i) = 0

    For Mv = 1 To K
        Call iadxx(Ix(Mv))
        a(i, Iadx) = X(Mv) : B(i, Iadx) = Cl(Mv)
    Next Mv

    '   Establish the component of this reaction
    For Mv = 1 To K
        ' Ib is not reset between reactions, so every reaction must include one of the species 144
        ' to 149 to be filed under the right component.
        If Ix(Mv) = 144 Then Ib = 1 : Exit For
        If Ix(Mv) = 145 Then Ib = 2 : Exit For
        If Ix(Mv) = 146 Then Ib = 3 : Exit For
        If Ix(Mv) = 147 Then Ib = 4 : Exit For
        If Ix(Mv) = 148 Then Ib = 5 : Exit For
        If Ix(Mv) = 149 Then Ib = 6 : Exit For
    Next Mv
    ' Once Ib is established, store information about this reaction in the component arrays

    mNrxcl(Ib) = mNrxcl(Ib) + 1     ' The number of reactions for component Ib
    ' At most 14 reactions per component fit the (14, 6) arrays.
    mIdrxcl(mNrxcl(Ib), Ib) = N
    mGkcl(mNrxcl(Ib), Ib) = Log10k
    mSpczcl(mNrxcl(Ib), Ib) = Isitespervalue
    For Mv = 1 To K
    ' Water (index 2) is excluded from the master species of the component.
        If Ix(Mv) >= 144 And Ix(Mv) <= 149 Then     ' component species
            mBligand(mNrxcl(Ib), Ib) = Cl(Mv)
        ElseIf Ix(Mv) = 2 Then
        Else
            ' Builds the distinct master species of component Ib in first-seen order; at most 14
            ' fit.
            If Jx(Ib) = 0 Then
                Jx(Ib) = 1
                mIdxcl(Jx(Ib), Ib) = Ix(Mv)
            Else
                XmcC = "N"
                For ISpec = 1 To Jx(Ib)
                    ' check if the master species is already in the list of component Ib
                    If Ix(Mv) = mIdxcl(ISpec, Ib) Then XmcC = "Y"
                Next ISpec
                If XmcC = "N" Then Jx(Ib) = Jx(Ib) + 1 : mIdxcl(Jx(Ib), Ib) = Ix(Mv)
            End If
            For ISpec = 1 To Jx(Ib)
                If Ix(Mv) = mIdxcl(ISpec, Ib) Then Stoica(mNrxcl(Ib), ISpec, Ib) = X(Mv)
            Next ISpec
            ' The log K spread of the component comes from the two-species reaction with species
            ' 330; if several match, the last one read wins.
            If Ix(Mv) = 330 And K = 2 Then mSigma(Ib) = Dh(i)
        End If
    Next Mv
    Dh(i) = 0
LookForNextRxn:  '   skip reactions involving master species not on the basis set.
Loop
'  Primary DO loop ends
FileClose(14)
'  mJmaxcl(j,i) = the number of master species in reaction j of component i,
'  mJptacl(j,r,i) = their positions in mIdxcl.
For Ib = 1 To 6
    ' Lists only master species with nonzero stoichiometry; at most 4 per reaction fit mJptacl.
    For Iy = 1 To mNrxcl(Ib)
        mJmaxcl(Iy, Ib) = 0
    For L = 1 To Jx(Ib)
        If Math.Abs(Stoica(Iy, L, Ib)) > 0 Then
            mJmaxcl(Iy, Ib) = mJmaxcl(Iy, Ib) + 1 : mJptacl(Iy, mJmaxcl(Iy, Ib), Ib) = L
        End If
    Next L
    Next Iy
Next Ib
' Counts only the reactions that were kept.
Nn(2) = i - Ipm ' total # of reactions added
i = Nn(1) + Nn(2)
End Sub
''' <summary>
''' Sets the total site concentration T of each component present; in VARIABLE mode it also sums the
''' sites per molecule into GAU_Domr.
''' </summary>
Public Sub GAU_domprep()
Dim Ib As Integer, S As Double
If Detout = 0 Then
    If GAU_Domchrg = "FIXED" Then
        If mPocmg = 0 Then
            WriteLine(6, "DOC (mg/l)= ", mDocmg)
        Else
            WriteLine(6, "DOC (mg/l)= ", mDocmg, "POC(mg/l)= ", mPocmg)
        End If
    ElseIf GAU_Domchrg = "VARIABLE" Then
        WriteLine(6, "Percent organic carbon= ", mPrcntc, "DOC (mg/l)= ", mDocmg, "Molecular weight (g)= ", mMolwt)
    End If
End If
GAU_Domr = 0
'   Convert mg/l to site concentrations for components GAU_Idclf to GAU_Idcll
For Ib = 1 To 6
    ' Components outside the basis set (Iadx = 0) get no total and no output.
    Call iadxx(144 + Ib - 1)
    If Iadx <> 0 Then
        ' mg C/l times umol/mgC gives umol/l, and dividing by 1E6 gives mol/l; e.g. 5 mg/l and 10
        ' umol/mgC give 5E-5 mol/l.
        If 144 + Ib - 1 <> mIdxPOC Then mCs = mDocmg * mTotacid(Ib) / 1000000.0# Else mCs = mPocmg * mTotacid(Ib) / 1000000.0#
        ' S is the molar concentration of organic molecules: DOC / (percent C / 100) / 1000 /
        ' molecular weight. E.g. 5 mg/l, 50 % and 1000 g give S = 1E-5 mol/l, so 5E-5 mol/l of
        ' sites adds 5 to GAU_Domr. mPrcntc and mMolwt must be nonzero.
        If GAU_Domchrg = "VARIABLE" Then S = mDocmg / (10 * mPrcntc * mMolwt) : GAU_Domr = GAU_Domr + mCs / S
        T(Iadx) = mCs
        If Detout = 0 Then
            If 144 + Ib - 1 <> mIdxPOC Then
                WriteLine(6, "DOC component no.", 144 + Ib - 1, "Total acidity (umol/mgC)= ", mTotacid(Ib), "Total site concentration (mol/l)= ", mCs)
            Else
                WriteLine(6, "POC component no.", 144 + Ib - 1, "Total acidity (umol/mgC)= ", mTotacid(Ib), "Total site concentration (mol/l)= ", mCs)
            End If
        End If
    End If
Next Ib
End Sub
''' <summary>
''' Sets the charge of each component species and its complexes; must run before GAU_clmact, which
''' squares these charges.
''' </summary>
Public Sub GAU_cligz()
Dim cions As Single, Ct As Double
Dim Ic As Integer, Ir As Integer, Ixc As Integer, Iyr As Integer, Iyc As Integer
If GAU_Domchrg = "VARIABLE" Then
    cions = 0
    For Ic = 1 To 6
        Call iadxx(144 + Ic - 1)
        Ixc = Iadx
        If Ixc <> 0 Then
        For Ir = 1 To mNrxcl(Ic)
            Call iadyy(mIdrxcl(Ir, Ic))
            Iyr = Iady
            ' cions sums sites per charge times concentration over every complex of every
            ' component present.
            cions = cions + mSpczcl(Ir, Ic) * C(Iyr)
        Next Ir
        End If
    Next Ic
    '  Total site concentration of all components
    mCs = 0
    For Ic = 1 To 6
        Call iadxx(144 + Ic - 1)
        Ixc = Iadx
        If Ixc <> 0 Then mCs = mCs + T(Ixc)
    Next Ic
    ' Ct is the charge per site; with no binding (cions = 0) it is -GAU_Domr. E.g. GAU_Domr = 5
    ' and cions/mCs = 0.4 give -5 + 4 x 0.4 = -3.4. mCs must be nonzero when any component is
    ' present.
    Ct = GAU_Domr * (-1) + (GAU_Domr - 1) * cions / mCs
    For Ic = 1 To 6
        Call iadxx(144 + Ic - 1)
        Ixc = Iadx
        Call iadyy(144 + Ic - 1)
        Iyc = Iady
        If Ixc <> 0 Then Spcz(Iyc) = Ct
    Next Ic
End If
' Runs in both modes and after the component charges, because each complex adds its ligand count
' times the component charge; e.g. 1 site per charge, two ligands and -3.4 give -5.8.
For Ic = 1 To 6
    Call iadxx(144 + Ic - 1)
    Ixc = Iadx
    If Ixc <> 0 Then
    For Ir = 1 To mNrxcl(Ic)
        Call iadyy(mIdrxcl(Ir, Ic))
        Iyr = Iady
        Call iadyy(144 + Ic - 1)
        Iyc = Iady
        Spcz(Iyr) = mSpczcl(Ir, Ic) + mBligand(Ir, Ic) * Spcz(Iyc)
    Next Ir
    End If
Next Ic
End Sub
''' <summary>
''' Davies-type log10 activity coefficients for the component species and their reaction products
''' (1440000 to 1499999); all other Gamma entries are left unchanged.
''' </summary>
Public Sub GAU_clmact()
Dim ll As Double, G1 As Double, jbeg As Integer, jlast As Integer
Dim I As Integer
Dim Ipm As Integer = Nn(1) + Nn(2)
jbeg = 1440000
jlast = 1499999
'  Activity coefficients of the component species and their complexes.
ll = Math.Sqrt(Xmu)
' E.g. Xmu = 0.01 gives 0.1 / 1.1 - 0.003 = 0.0879; with Aa = 0.5 and charge -2, Gamma = -0.176.
G1 = ll / (1 + ll) - 0.3 * (Xmu)
For I = 1 To Ipm
    If (Idy(I) >= GAU_Idclf And Idy(I) <= (GAU_Idcll)) Or (Idy(I) >= jbeg And Idy(I) <= jlast) Then
        Gamma(I) = -Aa * Spcz(I) * Spcz(I) * G1
    End If
Next I
End Sub
''' <summary>
''' Returns in vlig the Log10 of the concentration of complex iy, averaged over a normal
''' distribution of log K with standard deviation mSigma, and adds its terms to Z. iy must be a
''' complex of one of the components 144 to 149.
''' </summary>
Public Sub GAU_composit(ByRef iy As Integer, ByRef vlig As Double)

Dim alk As Double, Denom As Double, Sumw As Double, rowact As Double, coef As Double
Dim Sqrt2 As Double, Sqrtpi As Double
Dim Gkj(14) As Double, Act(14) As Double
Dim Wt(32) As Double, Denq(32) As Double, Numq(32) As Double, Xnode(32) As Double
Dim m As Integer, n As Integer, k As Integer, Lrx As Integer, J As Integer, Mcomp As Integer, Npts As Integer
Dim l1 As Integer, l5 As Integer, l7 As Integer, l8 As Integer, ll As Integer, ll4 As Integer, Iyd As Integer
'  32 point Gauss-Hermite quadrature nodes and weights
Xnode(1) = 7.12581390983073
Xnode(2) = 6.40949814926966
Xnode(3) = 5.81222594951591
Xnode(4) = 5.27555098651588
Xnode(5) = 4.7771645035026
Xnode(6) = 4.3055479533512
Xnode(7) = 3.85375548547144
Xnode(8) = 3.41716749281857
Xnode(9) = 2.99249082500237
Xnode(10) = 2.57724953773232
Xnode(11) = 2.16949918360611
Xnode(12) = 1.7676541094632
Xnode(13) = 1.37037641095287
Xnode(14) = 0.976500463589683
Xnode(15) = 0.584978765435932
Xnode(16) = 0.194840741569399
Xnode(17) = -0.194840741569399
Xnode(18) = -0.584978765435932
Xnode(19) = -0.976500463589683
Xnode(20) = -1.37037641095287
Xnode(21) = -1.7676541094632
Xnode(22) = -2.16949918360611
Xnode(23) = -2.57724953773232
Xnode(24) = -2.99249082500237
Xnode(25) = -3.41716749281857
Xnode(26) = -3.85375548547144
Xnode(27) = -4.3055479533512
Xnode(28) = -4.7771645035026
Xnode(29) = -5.27555098651588
Xnode(30) = -5.81222594951591
Xnode(31) = -6.40949814926966
Xnode(32) = -7.12581390983073
Wt(1) = 7.31067642738406E-23
Wt(2) = 9.2317365365182E-19
Wt(3) = 1.19734401709285E-15
Wt(4) = 4.21501021132641E-13
Wt(5) = 5.93329146339668E-11
Wt(6) = 0.00000000409883216477088
Wt(7) = 0.000000157416779254559
Wt(8) = 0.00000365058512956237
Wt(9) = 0.0000541658406181999
Wt(10) = 0.000536268365527972
Wt(11) = 0.00365489032665443
Wt(12) = 0.0175534288315734
Wt(13) = 0.0604581309559126
Wt(14) = 0.151269734076642
Wt(15) = 0.27745814230253
Wt(16) = 0.375238352592802
Wt(17) = 0.375238352592802
Wt(18) = 0.27745814230253
Wt(19) = 0.151269734076642
Wt(20) = 0.0604581309559126
Wt(21) = 0.0175534288315734
Wt(22) = 0.00365489032665443
Wt(23) = 0.000536268365527972
Wt(24) = 0.0000541658406181999
Wt(25) = 0.00000365058512956237
Wt(26) = 0.000000157416779254559
Wt(27) = 0.00000000409883216477088
Wt(28) = 5.93329146339668E-11
Wt(29) = 4.21501021132641E-13
Wt(30) = 1.19734401709285E-15
Wt(31) = 9.2317365365182E-19
Wt(32) = 7.31067642738406E-23
Npts = 32
Sqrtpi = Math.Sqrt(4 * Math.Atan(1))
Sqrt2 = Math.Sqrt(2)
'  Find the component of the species to be composed.
For n = 1 To Nnn
    If B(iy, n) > 0 And Idx(n) >= GAU_Idclf And Idx(n) <= GAU_Idcll Then
        J = n
        If Idx(n) = 144 Then Mcomp = 1
        If Idx(n) = 145 Then Mcomp = 2
        If Idx(n) = 146 Then Mcomp = 3
        If Idx(n) = 147 Then Mcomp = 4
        If Idx(n) = 148 Then Mcomp = 5
        If Idx(n) = 149 Then Mcomp = 6
    End If
Next n

For m = 1 To mNrxcl(Mcomp)
    If Idy(iy) = mIdrxcl(m, Mcomp) Then Lrx = m ' reaction of the species
Next m
For k = 1 To mNrxcl(Mcomp)
    Call iadyy(mIdrxcl(k, Mcomp))
    l7 = Iady
    Call iadyy(Idx(J))
    ll = Iady
    ' Subtracting the complex's log activity coefficient and adding the component's turns log K
    ' into a concentration-based constant.
    Gkj(k) = mGkcl(k, Mcomp) - Gamma(l7) + Gamma(ll)
Next k
For k = 1 To mNrxcl(Mcomp)
    rowact = Gkj(k)
    For n = 1 To mJmaxcl(k, Mcomp)
        l1 = mJptacl(k, n, Mcomp)
        Call iadyy(mIdxcl(l1, Mcomp))
        Iyd = Iady
        ' Gc and Gamma enter as log10 terms, so rowact is the log10 of the activity product of the
        ' reaction.
        rowact = rowact + Stoica(k, l1, Mcomp) * (Gc(Iyd) + Gamma(Iyd))
    Next n
    '  Convert from a logarithmic scale
    Act(k) = 10 ^ rowact
Next k
'  Integrate over the Gaussian distribution of affinities
alk = 0
For m = 1 To Npts
    ' Dividing by sqrt(pi) makes the weights sum to 1. Node x stands for a log K shift of mSigma x
    ' sqrt(2) x x, which turns exp(-x^2) into a normal density with standard deviation mSigma.
    Numq(m) = Act(Lrx) * T(J) / Sqrtpi
    ' A free-site term of 10^(-shift) against unshifted activities is the same as raising every
    ' log K of the component by the shift.
    Denq(m) = 1 / 10 ^ (mSigma(Mcomp) * Sqrt2 * Xnode(m))
    For k = 1 To mNrxcl(Mcomp)
        Denq(m) = Denq(m) + mBligand(k, Mcomp) * Act(k)
    Next k
    Numq(m) = Numq(m) * Wt(m)
    alk = alk + Numq(m) / Denq(m)
Next m
' Product of all 32 denominators, scaled by 1E-80 to put off overflow; Sumw / Denom then equals
' alk.
Denom = Denq(1) / 1.0E+80
For m = 2 To Npts
    Denom = Denom * Denq(m)
Next m
Sumw = 0
For m = 1 To Npts
    Sumw = Sumw + Numq(m) * Denom / Denq(m)
Next m
For n = 1 To mJmaxcl(Lrx, Mcomp)
    l5 = mJptacl(Lrx, n, Mcomp)
    Call iadxx(mIdxcl(l5, Mcomp))
    ll4 = Iadx
    For k = 1 To mJmaxcl(Lrx, Mcomp)
        l7 = mJptacl(Lrx, k, Mcomp)
        Call iadxx(mIdxcl(l7, Mcomp))
        l8 = Iadx
        Call iadyy(mIdxcl(l7, Mcomp))
        Iyd = Iady
        ' The term is zero when the master concentration or the scaled product is too small to
        ' divide by.
        If C(Iyd) > R0min And Denom > D0min Then
            ' Since Sumw / Denom = alk, coef = stoichiometry x alk / activity of the master
            ' species.
            coef = Stoica(Lrx, l7, Mcomp) * Sumw / (C(Iyd) * 10 ^ Gamma(Iyd)) / Denom
        Else
            coef = 0
        End If
        ' Z(row, column) collects the products of the two master stoichiometries of this reaction.
        Z(ll4, l8) = Z(ll4, l8) + coef * Stoica(Lrx, l5, Mcomp)
    Next k
Next n
vlig = modGuess.Log10(alk)
End Sub
End Module

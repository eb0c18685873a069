' Holds the program-wide constants and shared arrays that every module reads and writes directly,
' with no accessor layer. Species-indexed arrays are sized by Nydim and component-indexed ones by
' Nxdim; a and B connect the two as species-by-component matrices. The Gaussian DOM routines fill
' Gk, Spcz, Idy, a and B while reading reactions, then put site totals into T, and later add
' derivative terms into Z. Because all of this is shared global state, the order of calls decides
' which values are current.
Option Strict Off
Option Explicit On
Module modTorledor

    ''' <summary>
    ''' Vhc is ln 10 (2.302585), the factor for converting between natural and base-10 logarithms.
    ''' </summary>
    Public Const Eps As Single = 0.0001!
    Public Const Vhc As Single = 2.302585!
    Public Const R As Single = 0.00198719!
    Public Const Rj As Single = 8.314!
    ''' <summary>
    ''' R0min and D0min are guards in GAU_composit: a derivative term is formed only when the master
    ''' species concentration exceeds R0min and the quadrature denominator product exceeds D0min,
    ''' otherwise it is set to 0.
    ''' </summary>
    Public Const R0min As Single = 1E-39!
    ''' <summary>
    ''' 1E-310 is below the smallest normal Double (about 2.2E-308), so it is a subnormal value, and
    ''' it could not be held in a Single.
    ''' </summary>
    Public Const D0min As Double = 1E-310
    ''' <summary>
    ''' VB array bounds are inclusive, so every array declared with Nydim or Nxdim has indexes 0
    ''' through the bound, while the code fills them from 1.
    ''' </summary>
    Public Const Nydim As Short = 4000
    Public Const Nxdim As Short = 120

    ''' <summary>
    ''' GAU_composit and GAU_clmact test species and component identifiers against 144 to 149;
    ''' GAU_clmact also accepts reaction identifiers from 1440000 to 1499999.
    ''' </summary>
    Public Const GAU_Idclf As Integer = 144 '   primary range 144 thru 149
    Public Const GAU_Idcll As Integer = 149

    Public Const SC_E0 As Single = 0.000000008876!
    Public Const SC_Fcc As Single = 96487!

    ''' <summary>
    ''' a(i, j) holds the stoichiometry and B(i, j) the ligand count of species i on component slot
    ''' j; GAU_Input writes both through the Iadx pointer.
    ''' </summary>
    Public a(Nydim, Nxdim) As Single, B(Nydim, Nxdim) As Single, C(Nydim) As Double
    Public Cationsum As Double, Anionsum As Double, Fions As Single, Xmu As Double
    Public Vh As Single, LastCO2pressure As Double, Diff As Double
    Public Tis As Single, Aa As Double, Bb As Double
    Public Noncrb As Single, DaviesB As Single
    Public Concval As Double, Iflag As Integer, Iprob As Integer, Converged As String
    Public Kount As Integer, Ermsg As String, Ierr As Integer, Kkdav As Short
    Public Chargeoption As Boolean, Chargeoptimized As Boolean, Transportoption As Boolean
    Public BLMoption As Boolean, Dontprintspecies As Boolean
    Public SkipChargeopt As Boolean

    Public Coname(14) As String, Cotype(14) As String, Gascount As Integer, Gx(Nxdim) As Double
    Public Odabase As String
    ''' <summary>
    ''' Iadx, and Iady below, are set by iadxx and iadyy and read right after each call, so any
    ''' later call overwrites them; an Iadx of 0 makes GAU_Input skip the reaction.
    ''' </summary>
    Public Gk(Nydim) As Double, Gk_Orig(Nydim) As Double, Fxdph As String, Fxdpe As String, Iadx As Integer
    Public Sweepvalue() As Double, Gamma(Nydim) As Double, Maxsatval As Single
    Public Minsatval As Single
    ''' <summary>
    ''' T receives the site concentrations from GAU_domprep; GAU_composit adds to Z rather than
    ''' setting it, so Z must be cleared before each assembly.
    ''' </summary>
    Public T(Nxdim) As Double, X(Nxdim) As Double, Z(Nxdim, Nxdim) As Double
    Public Idx(Nxdim) As Integer, Icoralk As Short
    Public Namn() As String, Kkthr As Short, Maxgk(Nydim) As Single
    ''' <summary>
    ''' Nydim / 2 is a floating division giving 2000, which is converted to the bound because Option
    ''' Strict is Off.
    ''' </summary>
    Public Idydum(Nydim / 2) As Integer
    Public Idy(Nydim) As Integer, Iady As Integer
    Public Imax() As Integer, Gk1() As Double, Jmax() As Integer, Ipta(,) As Integer
    Public Jpta(,) As Integer, Alkfct(Nydim) As Single, Countess As Integer
    '  Imaxdiss(i), Iptadiss(i,r): as Imax and Ipta, including dissolved species for piecewise output.
    Public Imaxdiss() As Integer, Jmaxdiss() As Integer, Iptadiss(,) As Integer, Jptadiss(,) As Integer
    Public Gc() As Double
    Public Dh(Nydim) As Single, Dha(Nydim) As Single, Dhb(Nydim) As Single, Spcz(Nydim) As Single
    ''' <summary>
    ''' Stoica is indexed by (reaction, master species slot, component), matching the (14, 6)
    ''' per-component arrays in modGaussDOM.
    ''' </summary>
    Public Stoica(14, 14, 6) As Single
    Public Reguess(Nxdim) As String, Tdissolved(Nxdim) As String
    Public Cnv_fact As Single
    Public Gaspress(10) As Double, Gasp_id(10) As String
    Public Idepend(50, 3) As Integer
    Public Nnn As Integer

    Public SC_Numads As Short
    Public SC_Ee As Double, SC_Ere0 As Single, SC_Eep As Double
    Public SC_Iabq(9) As Short, SC_Iads(9) As Short, SC_Radius(9) As Double
    Public SC_Ref1charge(9) As Single, SC_Ref2charge(9) As Single, SC_Shape(9) As String
    Public SC_Ak0(15) As Double, SC_Ak1(15) As Double, SC_Bk0(111) As Double, SC_Bk1(119) As Double
    Public SC_Cap1(9) As Double, SC_Cap2(9) As Double, SC_Ck0(134) As Double, SC_Ck1(119) As Double
    Public SC_Dk0(39) As Double, SC_Dk1(39) As Double, SC_Solcon(9) As Double, SC_Solcon2(9) As Double
    Public SC_Ssa(9) As Double
    Public Sitparam(,) As Single

    Public Isopt As Short, K1 As Integer
    Public Tttorig(Nxdim) As Double, Tttorigflag As Integer
    Public Isodatabase As String, Idom As Short, Sdabase As String, Netgain As Integer
    Public Lastime As String, Iparm As Short
    Public Rundirectory As String
    Public Imin As Integer, Iter As Integer, Itmax As Integer
    Public Driv As String, State As String, Detout As Short
    Public Iprint As Short   '   Full printout vs condensed.
    Public Isomodeltype As String
    Public Sentfromprocedure As String
    Public Transprob As Integer
    Public Iso_p(2) As Single, Iso_Expm() As Single, Iso_logk() As Single
    Public Iso_id1() As Integer, Iso_id2() As Integer, Iso_ncomp() As Integer
    Public Iso_adsconc() As Double
    Public DL_Counteracc As Short
    Public DL_Diffuse As Boolean, DL_PermanentSurf As Boolean
    Public DL_PermanentInt As Boolean, DL_IntWaterRatio(7) As Single
    Public DL_Counterionvalue(9) As Short
    Public DL_M40(9) As Integer, DL_M998(9) As Integer, DL_M999(9) As Integer
    Public DL_Origplace() As Integer, DL_Diffuseplace() As Integer
    Public DL_Diffuseplace2() As Integer
    Public Iexcode(100) As Integer
    Public Aqflag(Nydim) As Double
    Public Aqflag2(Nydim) As Short
    Public Newexcl(100) As String
    ''' <summary>
    ''' Nn(1) counts the reactions present before GAU_Input and Nn(2) the ones it adds; their sum is
    ''' the loop limit used in GAU_clmact.
    ''' </summary>
    Public Nn(6) As Integer, Nexclude As Integer ' these arrays begin from 1, not 0
    Public Nopen As Integer, Idfixed(100) As Integer, Idxopen(100) As Integer
    Public Action As String
    Public Fix_mthd As Integer
    Public Systemph As Single, Systempe As Single, Tempk As Single
    Public Nxf As Integer

    '   Gaussian DOM model:
    Public GAU_Gclig As Double, GAU_Domr As Single, GAU_Domchrg As String

    Public SHM_Beta As Single, SHM_Csolid As Single, SHM_DissFArat As Double
    Public SHM_Faconc As Single, SHM_FAmode As String, SHM_GammaV As Single
    Public SHM_Haconc As Single, SHM_K0 As Single, SHM_Mode As String
    Public SHM_Sitconcfa As Single, SHM_Sitconcha As Single, SHM_TFa As Single
    Public SHM_EHA As Boolean, SHM_FAxist As Boolean, SHM_HAxist As Boolean
    Public SHM_Fractdiss As Double, SHM_Humoxcomplex As Short, SHM_Hetsitei As Integer
    Public SHM_M1398 As Integer, SHM_M1399 As Integer
    Public SHM_Fractnsb() As Double
    Public SHM_Component1(10) As Integer, SHM_Gelfraction(9) As Single, SHM_Actfraction(9) As Double
    Public SHM_Comp2(6, 12, 4) As Integer, SHM_Idyh(6, 12, 4) As Integer

    '    NICA model:
    Public NICA_FAxist As Boolean, NICA_HAxist As Boolean, NICA_Susp As Boolean
    Public NICA_b(9) As Single, NICA_fvd(9) As Double, NICA_p1(9) As Single
    Public NICA_p2(9) As Single, NICA_mref1(9) As Single, NICA_mref2(9) As Single

    Public DI_Diagram As Boolean, DI_Mode As String, DI_Nocomp As Short, DI_Yaxis As String
    Public DI_Compname(10) As String

End Module

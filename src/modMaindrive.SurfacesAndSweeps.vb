Option Strict Off
Option Explicit On
Partial Module modMaindrive
	
	'------------------------------------------------------------------------
	
	Public Sub SC_ReadAdsorptionParam(ByRef vmt2 As Boolean, ByRef vmt21 As Boolean)

        REM ************************************************************************
        REM **                  SC_ReadadsorptionParam                           ***
        REM **  Reads the surface complexation, sorption and exchange information from
        REM **  chemin.DAT                                                       ***
        REM ************************************************************************

        Dim i As Integer
        ' Indexed by surface number, so SC_Numads above 7 does not fit.
        Dim ModelNam(7) As String
        Dim siadsite As Double
        Dim sissa As Double
        Dim cap1 As Double
        Dim cap2 As Double
        Dim iplane As Short

        ' Surface 1's Iads and Iabq are not read here; each further surface supplies an Iads then
        ' an Iabq value.
        For i = 2 To SC_Numads
            Input(1, SC_Iads(i))
            Input(1, SC_Iabq(i))
        Next i
        For i = 1 To SC_Numads
            If SC_Iads(i) > 0 Then
                ' Variant codes collapse onto base models before the name lookup: 71 and 72 become
                ' 7, and 73 to 75 become 9.
                If SC_Iabq(i) = 71 Or SC_Iabq(i) = 72 Then
                    SC_Iabq(i) = 7
                End If
                If SC_Iabq(i) = 73 Or SC_Iabq(i) = 74 Or SC_Iabq(i) = 75 Then
                    SC_Iabq(i) = 9
                End If
                ' Codes 50 and 60 also rewrite Iads to 5 and 6, which the capacitance checks below
                ' rely on.
                If SC_Iabq(i) = 50 Then
                    ModelNam(i) = "Two-pK Basic Stern"
                    SC_Iads(i) = 5
                ElseIf SC_Iabq(i) = 6 Then 'Add 4/29/98
                    ModelNam(i) = "Triple layer"
                ElseIf SC_Iabq(i) = 5 Then
                    ModelNam(i) = "Constant capacitance"
                ElseIf SC_Iabq(i) = 60 Then
                    ModelNam(i) = "Two-pK Three-Plane"
                    SC_Iads(i) = 6
                ElseIf SC_Iabq(i) = 7 Then
                    ModelNam(i) = "Diffuse layer"
                ElseIf SC_Iabq(i) = 8 Then 'Add 4/29/98
                    ModelNam(i) = "One-pK Basic Stern"
                ElseIf SC_Iabq(i) = 9 Then 'Add 4/29/98
                    ModelNam(i) = "One-pK Three-Plane"
                ElseIf SC_Iabq(i) = 99 Then 'Add 4/23/07
                    ModelNam(i) = "Fixed charge only"
                End If
            End If
        Next i
        If Detout = 0 Then
            WriteLine(6, "SURFACE COMPLEXATION / ION EXCHANGE INCLUDED IN THIS PROBLEM")
            WriteLine(6, "Number of adsorbing surfaces: ", SC_Numads)
        End If
        For i = 1 To SC_Numads
            If Detout = 0 Then
                WriteLine(6, "Adsorption model, surface no.: " & Trim(Str(i)), ModelNam(i))
            End If
            ' All three record layouts start with the same nine fields. vmt2 adds the database
            ' name and interlayer water ratio, and vmt21 further adds the counterion value and
            ' counterion database. When vmt2 is false the first layout is used whatever vmt21 is.
            If Not vmt2 Then
                Input(1, siadsite)
                Input(1, sissa)
                Input(1, cap1)
                Input(1, cap2)
                Input(1, iplane)
                Input(1, SC_Shape(i))
                Input(1, SC_Radius(i))
                Input(1, SC_Ref1charge(i))
                Input(1, SC_Ref2charge(i))
            ElseIf vmt2 And Not vmt21 Then 'For VMT2_1, adsorption in juncs
                Input(1, siadsite)
                Input(1, sissa)
                Input(1, cap1)
                Input(1, cap2)
                Input(1, iplane)
                Input(1, SC_Shape(i))
                Input(1, SC_Radius(i))
                Input(1, SC_Ref1charge(i))
                Input(1, SC_Ref2charge(i))
                Input(1, mAdabase(i))
                Input(1, DL_IntWaterRatio(i))
            ElseIf vmt21 Then
                Input(1, siadsite)
                Input(1, sissa)
                Input(1, cap1)
                Input(1, cap2)
                Input(1, iplane)
                Input(1, SC_Shape(i))
                Input(1, SC_Radius(i))
                Input(1, SC_Ref1charge(i))
                Input(1, SC_Ref2charge(i))
                Input(1, mAdabase(i))
                Input(1, DL_IntWaterRatio(i))
                Input(1, DL_Counterionvalue(i))
                Input(1, mCounterdabase(i))
            End If
            If SC_Shape(i) = "Cylinder" Then
                SC_Besselk0()
                SC_Besselk1()
            End If
            SC_Solcon(i) = siadsite
            ' With solid option 1 the site concentration is divided by the liquid/solid ratio, so
            ' 0.02 with a ratio of 10 becomes 0.002.
            If mIsolidoption = 1 Then SC_Solcon(i) = SC_Solcon(i) / mLsratio
            SC_Ssa(i) = sissa
            SC_Cap1(i) = cap1
            SC_Cap2(i) = cap2
            ' Iads 0, 1 and 99 skip these checks. The 1e-310 threshold is below the smallest
            ' normal Double, so in effect only zero or negative values fail.
            If SC_Iads(i) > 1 And SC_Iads(i) <> 99 Then 'no sfc can have
                'zero capacitance!!
                If SC_Solcon(i) <= 1.0E-310 Or SC_Ssa(i) <= 1.0E-310 Then
                    ' Leaving here stops reading midway, so the remaining surface records stay
                    ' unread.
                    Ierr = 4
                    Erreur()
                    Exit Sub
                ElseIf SC_Iads(i) = 2 Or SC_Iads(i) = 3 Or SC_Iads(i) = 5 Or SC_Iads(i) = 6 Then
                    ' Capacitances are compared by absolute value, so a negative Cap1 or Cap2
                    ' passes, while site concentration and surface area must be positive.
                    If System.Math.Abs(SC_Cap1(i)) <= 1.0E-310 Then
                        Ierr = 4
                        Erreur()
                        Exit Sub
                    End If
                End If
                If SC_Iads(i) = 3 Or SC_Iads(i) = 6 Then
                    If System.Math.Abs(SC_Cap2(i)) <= 1.0E-310 Then
                        Ierr = 4
                        Erreur()
                        Exit Sub
                    End If
                End If
            End If
        Next i
        Exit Sub
	End Sub
	Public Sub DL_DifDuplicateComponents(ByRef j As Integer, ByRef j20 As Integer, ByRef j21 As Integer, ByRef vmt21 As Boolean, ByRef comprefix() As String)
		''****************************************************************************
		''**               DL_DifduplicateComponents                                ***
		''** This sub executes before VMTEST is used and writes components twice or 3-**
		''**  times in idx in lines to keep the lines between flush along all planes***
		''****************************************************************************
		
		Dim i As Short
		Dim kount As Short
		Dim icti2 As Boolean
		
		kount = 0
		For i = 1 To 7
			Dim neydi As Integer
			neydi = i
			icti2 = False
			Do 
				If DL_Counterionvalue(i) = 1 Then kount = kount + 1
				' The first surface with a counterion uses the original components j20 and j21, so
				' copies are made only from the second such surface on. Under Idom 6, surfaces 6
				' and 7 skip this first pass when SC_Solcon is below 5e-15.
				If Not (i >= 6 And Idom = 6 And SC_Solcon(i) < 5.0E-15 And icti2 = False) AndAlso (DL_Counterionvalue(i) = 1 And kount > 1.5) Then
					j = j + 1
					' The offset of two per surface must match the 998/999 shift in
					' DL_DifReadSpecies; surface 3 gets Idx(j20)+4.
					Idx(j) = Idx(j20) + 2 * (neydi - 1)
					comprefix(j) = "(" & Trim(Str(i)) & ")"
					Gx(j) = Gx(j20)
					T(j) = T(j20)
					Reguess(j) = Reguess(j20)
					X(j) = X(j20)
					If Idom <> 6 And j21 > 0 Then
						j = j + 1
						Idx(j) = Idx(j21) + 2 * (neydi - 1)
						comprefix(j) = "(" & Trim(Str(i)) & ")"
						Gx(j) = Gx(j21)
						T(j) = T(j21)
						Reguess(j) = Reguess(j21)
						X(j) = X(j21)
					End If
				End If
				' Under Idom 6, surfaces 6 and 7 may get a second pass, numbered 8 and 9, when
				' SC_Solcon2 exceeds 5e-15. icti2 limits this to one extra pass, and kount also
				' counts it.
				If i >= 6 And Idom = 6 And SC_Solcon2(i) > 5.0E-15 And icti2 = False Then
					icti2 = True
					neydi = i + 2
				Else
					Exit Do
				End If
			Loop 
		Next i
	End Sub
	
	Public Sub ReadSweepInformation(ByRef sdol As Object, ByRef sweno As Short)
		
		'----------------------------------------------
		' Read information in multi-problem file
		'----------------------------------------------
		Dim i As Integer
		Dim j As Integer
		Dim Sweepname(40) As String
		Dim k As Integer
		
		If TypeOf sdol Is String Then
			If ((Len(mMulgen) <> 0 And mMulgen <> "Only multi") And (sdol = "MULTI / SWEEP")) Then
				If (mMulgen = "Titration/mixing" Or mMulgen = "Sweep - increment") Then
					Input(1, mNctitr)
					Input(1, mNprob)
					Input(1, mSweep)
					Input(1, mVolorigsolution)
					Input(1, mVoltitrant)
					Input(1, mTitrsecond)
					' An incremental sweep has one swept component, so only one index/total pair
					' is read.
					If mMulgen = "Sweep - increment" Then mNctitr = 1
					For i = 1 To mNctitr
						Input(1, mIdxtitr(i))
						Input(1, mStotitr(i))
					Next i
					Input(1, mStartval)
					Input(1, mValinc)
					' For activity sweeps the increment changes sign unless the swept component id
					' is 1, 330 or 3301403.
					If mSweep = "ACTIVITY" And mIdxtitr(1) <> 1 And mIdxtitr(1) <> 330 And mIdxtitr(1) <> 3301403 Then mValinc = -mValinc
				End If
				If (mMulgen = "Sweep - no increment" Or mMulgen = "Evaporation") Then
					' sdol is overwritten by the sweep-values label; "Sweepvalues: (Total
					' dissolved)" marks the values as totals.
					Input(1, sdol)
					If (sdol = "Sweepvalues: (Total dissolved)") Then mOnlymultioption = "TD"
					' Sweepname holds indices 0 to 40, so mNprob must not exceed 40. Val gives 0
					' for text that does not start with a number.
					For k = 1 To mNprob
						Input(1, Sweepname(k))
						mSweepva(k) = Val(Sweepname(k))
					Next k
				End If
			End If
		End If
		
		'* Special case: Diagram or not
		If ((Not (Len(mMulgen) = 0)) And mMprob = 1) Then
			Input(1, sdol)
			If sdol = "Diagram" Then
				DI_Diagram = True
				Input(1, DI_Mode)
				Input(1, DI_Yaxis)
				Input(1, mDI_Nopoints)
				Input(1, mDI_Start)
				Input(1, mDI_Inc)
				Input(1, DI_Nocomp)
				For i = 1 To DI_Nocomp
					Input(1, DI_Compname(i))
				Next i
				' sdol now holds the line after the diagram component names, and that is the value
				' the headers below write.
				Input(1, sdol)
				mDprob = 1
				DI_Readvalues()
				FileOpen(11, "didata.out", OpenMode.Output)
			End If
			
			Input(1, Countess)
			Input(1, Coname(1))
			If Detout = 0 Then
				WriteLine(6, "This is a multi-problem / sweep file. Below is information on selected sweep results")
				WriteLine(6, "This file contains " & sweno & " problems")
				WriteLine(6, mMulgen, sdol, Countess, Coname(1))
			End If
			WriteLine(25, sweno, Countess)
			' Order decides: a name ending in "(g)" is a partial pressure even under a total or
			' activity sweep, and pH never gets the total or log activity type.
			If (Right(Coname(1), 3) = "(g)") Then
				Cotype(1) = "Partial pressure"
			ElseIf (((mSweep = "TOTAL CONC") And (Coname(1) <> "pH")) Or (mOnlymultioption = "TD")) Then 
				Cotype(1) = "Total dissolved"
			ElseIf Coname(1) = "Eh" Then 
				Cotype(1) = "mV"
			ElseIf (mSweep = "ACTIVITY") And (Coname(1) <> "pH") Then 
				Cotype(1) = "Log Activity"
			End If
			
			' An empty type becomes a single space so the types row in unit 25 keeps a column for
			' the first component.
			If Cotype(1) = vbNullString Then Cotype(1) = " "
			Ermsg = "no"
			
			For j = 2 To Countess
				Input(1, Coname(j))
				Input(1, Cotype(j))
				If Detout = 0 Then
					WriteLine(6, Coname(j), Cotype(j))
				End If
			Next j
			
			' Unit 25 gets two header rows: names with a trailing "Error message?" column, then
			' types with a blank under that column.
			For j = 1 To Countess
				Write(25, Coname(j))
			Next j
			
			Write(25, "Error message?")
			Print(25, vbCrLf)
			
			For j = 1 To Countess
				Write(25, Cotype(j))
			Next j
			
			Write(25, " ")
			Print(25, vbCrLf)
			' ReDim without Preserve, so any earlier sweep values are cleared.
			ReDim Sweepvalue(Countess)
			If DI_Diagram Then
				FileOpen(20, "vmint2.out", OpenMode.Output)
				WriteLine(20, "This is a multi-problem / sweep file. Below is information on selected sweep results")
				WriteLine(20, "This file contains " & sweno & " problems")
				WriteLine(20, mMulgen, sdol, Countess, Coname(1))
				For j = 2 To Countess
					WriteLine(20, Coname(j), Cotype(j))
				Next j
				FileClose(20)
			End If
		End If
		System.Array.Clear(Sweepname, 0, Sweepname.Length)
		
	End Sub
	
	
	Public Sub StoreComponentDatabase(ByRef componentnumber As Integer, ByRef compidyt() As Integer, ByRef compspcnam() As String, ByRef compspz() As Single, ByRef compspcdha() As Single, ByRef compspcdhb() As Single, ByRef compspcgfw() As Single)
		'*****************************************************************************
		'**               StoreComponentDatabase()                                 ***
		'** Reads the basic chemdat data for each component and stores in Mintrun ***
		'*****************************************************************************
		
		Dim idty As Integer
		Dim nameo As String
		Dim szero As Single
		Dim dhac As Single
		Dim dhbc As Single
		Dim gfwc As Single
		
		' Rewinds unit 3 so each call reads the component data from the start.
		Seek(3, 1)
		Dim count As Integer
		
		' At most 260 components are read, so the output arrays must hold index 260. If the file
		' is empty, componentnumber keeps its incoming value.
		For count = 1 To 260
			If EOF(3) Then Exit For
			Input(3, idty)
			Input(3, nameo)
			Input(3, szero)
			Input(3, dhac)
			Input(3, dhbc)
			Input(3, gfwc)
			compidyt(count) = idty
			compspcnam(count) = nameo
			compspz(count) = szero
			compspcdha(count) = dhac
			compspcdhb(count) = dhbc
			compspcgfw(count) = gfwc
			componentnumber = count
		Next count
	End Sub
	
	Public Sub SC_Correctnumbers(ByRef idyt As Integer, ByRef incmp As Integer, ByRef surfacecounter As Short, ByRef idt() As Integer)
		'**********************************************************************
		'**           SC_CorrectNumbers                                      ***
		'** Renumbers surface comp. species to avoid duplicates (idy numers) ***
		'**********************************************************************
		
		Dim i As Short
		
		' Surfaces 2 to 5 add 100000 per surface after the first to idyt, and move ids 810 to 819
		' by 10 per surface; 812 on surface 3 becomes 832. Counters outside 2 to 8 change nothing.
		If surfacecounter = 2 Then ' for the second surface
			idyt = idyt + 100000
			For i = 1 To incmp
				If (idt(i) >= 810 And idt(i) <= 819) Then idt(i) = idt(i) + 10
			Next i
		ElseIf surfacecounter = 3 Then 
			idyt = idyt + 200000 ' for the third surface
			For i = 1 To incmp
				If (idt(i) >= 810 And idt(i) <= 819) Then idt(i) = idt(i) + 20
			Next i
		ElseIf surfacecounter = 4 Then 
			idyt = idyt + 300000 ' for the fourth surface/scdl
			For i = 1 To incmp
				If (idt(i) >= 810 And idt(i) <= 819) Then idt(i) = idt(i) + 30
			Next i
		ElseIf surfacecounter = 5 Then 
			idyt = idyt + 400000 ' for the five surface/scdl
			For i = 1 To incmp
				If (idt(i) >= 810 And idt(i) <= 819) Then idt(i) = idt(i) + 40
			Next i
		ElseIf surfacecounter = 6 Or surfacecounter = 8 Then 
			' Ids 1351 to 1359 move down to 1341 to 1349, and idyt strictly between 13510000 and
			' 13590000 drops by 100000.
			For i = 1 To incmp ' for "dlm" for the first two surfaces
				If (idt(i) >= 1351 And idt(i) <= 1359) Then idt(i) = idt(i) - 10
			Next i
			If (idyt > 13510000 And idyt < 13590000) Then idyt = idyt - 100000
		ElseIf surfacecounter = 7 Then 
			' Surface 7 goes the other way: ids 1341 to 1349 rise to 1351 to 1359 and 1100 to 1109
			' become 1200 to 1209. An idyt below 12000000 gains 1000000.
			If idyt < 12000000 Then idyt = idyt + 1000000
			For i = 1 To incmp ' for the third surface triple layer or dlm
				If (idt(i) >= 1100 And idt(i) <= 1109) Then idt(i) = idt(i) + 100
				If (idt(i) >= 1341 And idt(i) <= 1349) Then idt(i) = idt(i) + 10
			Next i
		End If
	End Sub
	
	Public Sub Titrate_Findcomp(ByRef i As Integer)
		'*****************************************************
		'**  This sub is called to get idyt for the species***
		'*****************************************************
		
		Dim Min As Integer
		Dim mkk As Integer
		
		' i is both loop variable and result. It returns the last position whose Idy equals the
		' first titrated component, or 0 when none matches.
		Min = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		If Min >= 1 Then
			For i = 1 To Min
				If Idy(i) = mIdxtitr(1) Then mkk = i
			Next i
			i = mkk
		Else
			i = 0
		End If
	End Sub
	
	Public Sub iadyy2(ByRef idtt As Integer)
		Dim looper As Boolean
		Dim i As Integer
		
		'*****************************************************************
		'**     iadyy2()            ***
		'*****************************************************************
		' Attempts to match Species idy number with that which we are looking for
		' (Particularly useful for log K and analytic calcs)
		' and obtains the correct iady for the idy
		'
		' Old Species idy numbers should be in order to use this
		' Looks for the new Species idy (idyt) in the species mass law set
		' 2 possible cases, it is the primary species, or it is a secondary
		' (Note the names are confusing, but should reflect RESEARCH)
		'
		
		Dim min As Integer
        Min = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		If Min < 1 Then
			'  No secondary species, not ion-exchange or sorption
			Iady = 0
			Exit Sub
		End If
		
		'  Work backwards for some odd reason
		looper = False
		' Scanning from the end means the highest matching index wins when an idy occurs more than
		' once.
		For i = Min To 1 Step -1
            If Idy(i) = idtt Then
                looper = True
                Exit For
            End If
        Next i

        If looper = False Then
            '  Return a iady = 0
            Iady = 0
        Else
            ' It is the one we seek, move onto the next thing
            Iady = i
        End If
        Exit Sub
    End Sub

	
	Public Sub DL_DifReadSpecies(ByRef i As Integer)
		'******************************************************************
		'**                DL_DIfReadspecies                                ***
		'** Reads the species from chemdat (adsxxx files)                  ***
		'******************************************************************
		
		'Called to add Species (Counterions) in Diffuse layer/triple layer
		'to the Minteq Database
		'Synchronized with Mineq code
		
		
		'Local variables
		Dim j As Integer '---- general species count
		Dim isx As Integer 'Counterim idy (charge relationships)
		Dim zsx As Single, gsx As Double 'Charge and log K
		Dim dh1 As Single, dhb As Single, dhc As Single 'Charge and b and c terms
		Dim mxgsx As Double 'Max g(Ksp)
		Dim spare As Double 'Not used
		Dim asx As Single  '
		Dim stnamex As String 'Species name
		Dim elemsx As Single 'Element count
		Dim instd As Boolean 'Variable for "tlm" counterions
        Dim j1 As Integer
        Dim jx As Integer

        Dim amx(12) As Single
		Dim indx(12) As Integer
		
		'This is a complex scheme to read the species properly from the
		'adsxxx.##x files-- if you want to change this and add different licensed
		'chemdat-noncomment only files you are welcome, but this method works well
		'and our files are NOT 100% complete as far as diffuse layer/triple layer counterions go!!
		
		'*******************************
		'** Counter-ion data such as ***
		'** H+  & Na+ for the M/DLM  ***
		'*******************************
		'*** Check if the counterion file is in the set chemdat dependant on model used
		'*** This only checks in case there is more than one problem
		
		For j = 1 To 9 'Counterions (diffuse/triple layer) to be added to the idx
			If mCounterdabase(j) <> vbNullString Then
				Call Dbnamecheck(mCounterdabase(j)) 'Check to see if counterion file
				' Dbnamecheck leaves "no" when the file is not found. The sub then returns with
				' Ierr 14 without calling Erreur, so the caller must test Ierr.
				If mCounterdabase(j) = "no" Then 'is found in chemdat for each
					Ierr = 14 'component
					Exit Sub
				End If
			End If
		Next j
		
		'*** Start subroutine
		Dim anfang As Integer
		For j = 1 To 7
			instd = False
			anfang = j
			'*********************************************
			' Check if no counterion is included in system
			'*********************************************

            If DL_Counterionvalue(j) <> 1 Then GoTo L1
            ' An empty database name turns the counterion off for this surface, so later reads of
            ' DL_Counterionvalue treat it as absent.
            If Len(mCounterdabase(j)) = 0 Then
                DL_Counterionvalue(j) = 0
                GoTo L1
            End If

            '************************************************
            ' if there is a counterion, read in the data
            '************************************************
            If NICA_Susp And Idom = 6 And j >= 6 Then
                FileOpen(22, mCounterdabase(j + 2), OpenMode.Input)
            Else
                FileOpen(22, mCounterdabase(j), OpenMode.Input)
            End If
20:         Input(22, isx)
            Input(22, stnamex)
            Input(22, dh1)
            Input(22, gsx)
            Input(22, mxgsx)
            Input(22, spare)
            Input(22, zsx)
            Input(22, dhc)
            Input(22, dhb)
            Input(22, elemsx)
            Input(22, asx)
            Input(22, jx)
            If isx = 0 Then
                FileClose(22)
            Else
                For j1 = 1 To jx 'Load in elements and indices
                    Input(22, amx(j1))
                    Input(22, indx(j1))
                    ' Charge (998) and pe (999) indices move by two per surface. This is the same
                    ' 2*(neydi-1) offset DL_DifDuplicateComponents gives the copied components, so
                    ' with anfang 3 they become 1002 and 1003.
                    If indx(j1) = 998 Or indx(j1) = 999 Then ' Check for charge (e-) or pe
                        indx(j1) = indx(j1) + (anfang - 1) * 2 'to shift the balance for DLM/TLM
                    End If
                Next j1
                For j1 = 1 To jx
                    Call iadxx(Int(indx(j1))) 'See if elements here
                    ' A species naming an element absent from the current component set is
                    ' skipped. Its record is already consumed, so reading continues with the next
                    ' one.
                    If Iadx = 0 Then GoTo 20 'elements not here, get new species
                Next j1
                i = i + 1 'increment database
                '********************************
                ' Redimension the Namn part
                '********************************
                ReDim Preserve Namn(i)
                ' Namn is resized before this check, so it can already hold more than 4000 entries
                ' when the error is raised.
                If i > 4000 Then
                    Ierr = 2
                    Erreur()
                    Exit Sub
                End If
                ' Each surface's species get their own idy block: isx 123 read for surface 2
                ' becomes 2123, and for the second pass of surface 6 (anfang 8) it becomes 8123.
                Idy(i) = isx + (1000 * anfang)
                Gk(i) = gsx
                Dha(i) = dhc
                modTorledor.Dhb(i) = dhb
                Spcz(i) = zsx
                Dh(i) = dh1
                Namn(i) = "(" + Trim(Str(j)) + ")" + stnamex
                ' The name prefix uses j, not anfang, so second-pass species keep the "(6)" or
                ' "(7)" prefix and are told apart only by this suffix.
                If anfang >= 8 Then Namn(i) = Namn(i) + "(s)"
                Maxgk(i) = mxgsx
                Alkfct(i) = asx
                For j1 = 1 To jx
                    Call iadxx(indx(j1))
                    a(i, Iadx) = amx(j1)
                Next j1
                '****************************************
                'Finished reading in for all surface adsorptions
                'Go to next component, reset alkcalc to zero and copy name
                '****************************************
                GoTo 20
            End If
L1:
            ' Under Idom 6, surfaces 6 and 7 with a counterion database are read a second time as 8
            ' and 9 when SC_Solcon2 is positive. instd stops a further pass when control reaches L1
            ' again.
            If (j >= 6) And (Idom = 6) And (SC_Solcon2(j) > 0.0#) And (instd = False) And DL_Counterionvalue(j) = 1 Then
                anfang = j + 2
                FileOpen(22, mCounterdabase(j), OpenMode.Input)
                instd = True
                GoTo 20
            End If
        Next j

    End Sub

End Module

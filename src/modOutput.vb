' Writes the results of a speciation run to file number 6 in several tables and copies chosen
' results into Sweepvalue for the sweep columns named in Coname and Cotype. outcmp marks which
' components and species are sweep targets in mSweepcomps and mSweepspecs, and it writes the
' component table. outspc reads those flags, permanently renames some entries of Namn, and merges
' humic species that share a name into the module-level humic tables. outpc reads those tables for
' the percentage and mass distributions, then runs ChargeBalance and reports pH and pe. So the
' calls must run in the order outcmp, outspc, outpc, and every table row is written only when
' Detout is 0.
Option Strict Off
Option Explicit On
Imports System.Math
Module modOutput
	
	''' <summary>
	''' Merged humic table, indexed 1 to mNohumic: the ID of the first species that carries each
	''' distinct humic name.
	''' </summary>
	Dim mIdyhumic(240) As Integer
	''' <summary>
	''' The distinct humic names. Each name is the key that outspc and outpc compare against Namn.
	''' </summary>
	Dim mNamnhumic(240) As String
	''' <summary>
	''' After outspc this holds the number of species that share each merged name. outpc compares
	''' its own running counts against this value to find the last occurrence.
	''' </summary>
	Dim mNoduplhumic(240) As Short
	''' <summary>
	''' Number of distinct merged humic names. outspc resets it, unless it leaves early because
	''' Kkthr is 2.
	''' </summary>
	Dim mNohumic As Short
	Dim mDissCationsum As Double
	Dim mDissAnionsum As Double
	''' <summary>
	''' Indexed by component position 1 to Nnn. True when that component's name appears in Coname.
	''' </summary>
	Dim mSweepcomps() As Boolean
	''' <summary>
	''' Indexed by species position 1 to lspc. True when the species name, after the site suffix or
	''' rename, appears in Coname.
	''' </summary>
	Dim mSweepspecs() As Boolean
	
	''' <summary>
	''' Rebuilds both sweep flag arrays on every call and, when Detout is 0, writes the component
	''' table.
	''' </summary>
	Public Sub outcmp()
		Dim rkoef As Single
		Dim i As Short
		Dim q As Short
		Dim l As Short
		Dim lspc As Short
		Dim Sitenr As String
		Dim Quasikation As String
		' Total number of species across the six types. Each Nn(k) is the size of one type block.
		lspc = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		l = Nnn
		' ReDim without Preserve clears every flag to False, so no flag carries over from an
		' earlier call.
		ReDim mSweepspecs(lspc)
		ReDim mSweepcomps(l)
		For l = 1 To Nnn
			' iadyy is called with the component's Idx, and the species position is then read from
			' Iady. That position indexes Namn, Gamma and C.
			iadyy(Idx(l))
			i = Iady
			For q = 1 To Countess
				' There is no early exit, so a name that appears several times in Coname still
				' just sets the flag.
				If Coname(q) = Namn(i) Then mSweepcomps(l) = True
			Next 
		Next l
		For l = 1 To lspc
			' IDs from 8110000 to 8199999 are matched with a site suffix taken from the second
			' digit. For example, ID 8121025 gives "Name (1)", the same form that outspc builds
			' when it fills Sweepvalue.
			If Idy(l) >= 8110000 And Idy(l) <= 8199999 Then
				Sitenr = Mid(Trim((Idy(l))), 2, 1)
				Quasikation = Namn(l) & " (" & Sitenr & ")"
			ElseIf SHM_Mode = "Suspension" And Idy(l) >= 1100 And Idy(l) <= 1299 Then 
				Quasikation = Namn(l)
				If Namn(l) = "/HFA" Then
					Quasikation = "/HFA(aq)"
				End If
				If Namn(l) = "/HHA" Then
					Quasikation = "/HFA(s)"
				End If
			Else
				Quasikation = Namn(l)
			End If
			For q = 1 To Countess
				If Coname(q) = Quasikation Then
					mSweepspecs(l) = True
				End If
			Next 
		Next l
		If Detout = 0 Then
			WriteLine(6, "ID", "Name", "Anal mol", "Calc mol", "Log Activity", "Gamma", "New logK")
			For l = 1 To Nnn
				iadyy(Idx(l))
				i = Iady
				' Gamma holds a base-10 log, so Gamma = -0.1 prints a coefficient of about 0.794.
				' The last column is always written as 0.
				rkoef = 10 ^ Gamma(i)
				WriteLine(6, Idx(l), Namn(i), T(l), C(i), Gx(l), rkoef, 0)
			Next l
			
			WriteLine(6, "-----------------------------------------------")
		End If
	End Sub
	
	''' <summary>
	''' Prints the species table type by type. Humic species that share a name are collapsed into
	''' one row, and matching values are copied into Sweepvalue.
	''' </summary>
	Public Sub outspc()
		Dim biuksp(240) As Double
		Dim hstdh(240) As Single
		Dim gamhum(240) As Double
		Dim logbiuksp(240) As Double
		Dim stckf(240) As Double
		Dim rkoef As Single
		Dim stolx As Double
		Dim rstolx As Double
		Dim i As Short
		Dim ifak As Short
		Dim ispc As Short
		Dim lspc As Short
		Dim k As Short
		Dim l As Short
		Dim Nolsp As Short
		Dim lastspc As Integer
		Dim Nonzeropos As Short
		Dim Nonzero() As Short
		Dim inamn As String
		Dim Oforandratxt() As String
		Dim Sweepposstring() As String
		Dim Katjon As String
		Dim Quasiskiksaret As String
		ReDim Nonzero(240)
		ReDim Oforandratxt(240)
		ReDim Sweepposstring(240)
		Dim lsptyp As Short
		Dim lastspc2 As Integer
		Dim jspc As Short
		Dim ifak1 As Short
		Dim iph1v As Integer
		Dim iph2v As Integer
		Dim iph4 As Integer
		Dim iph5v As Integer
		
		If (SHM_Humoxcomplex > 0.5) And (SC_Numads > 1.5) Then
			stolx = Nn(1) + Nn(2)
			For ispc = 1 To stolx
				If (Idy(ispc) > 8121020) And (Idy(ispc) < 8121139) And (Right(Namn(ispc), 1) <> ")") Then
					Namn(ispc) = Namn(ispc) & (" (1)")
				ElseIf (Idy(ispc) > 8221020) And (Idy(ispc) < 8221139) And (Right(Namn(ispc), 1) <> ")") Then 
					Namn(ispc) = Namn(ispc) & (" (2)")
				ElseIf (Idy(ispc) > 8321020) And (Idy(ispc) < 8321139) And (Right(Namn(ispc), 1) <> ")") Then 
					Namn(ispc) = Namn(ispc) & (" (3)")
				End If
			Next ispc
		End If
		' With Kkthr = 2 only the renaming above happens. The humic tables and Sweepvalue keep the
		' values from the previous call.
		If Kkthr = 2 Then
			Exit Sub
		End If
		lspc = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		Nonzeropos = Nnn
		lsptyp = 0
		Nolsp = 1
		mNohumic = 0
		Array.Clear(Nonzero, 0, Nonzero.Length)
		' Sets SHM_DissFArat. In calculated suspension mode it is 0.001*SHM_Faconc/SC_Solcon(6),
		' so SHM_Faconc 50 with SC_Solcon(6) 0.1 gives 0.05. When SHM_Humoxcomplex > 0.5 that
		' result is scaled by SHM_Fractdiss. Other Idom values leave it unchanged.
		If Idom = 5 And SHM_Mode = "Suspension" And SHM_FAmode = "Calculated" Then
			SHM_wssr9()
			SHM_DissFArat = 0.001 * SHM_Faconc / SC_Solcon(6)
			If SHM_Humoxcomplex > 0.5 Then
				SHM_DissFArat = SHM_DissFArat * SHM_Fractdiss
			End If
		ElseIf Idom = 5 And SHM_Mode = "Aqueous" Then 
			If SHM_Humoxcomplex > 0.5 Then
				SHM_DissFArat = SHM_Fractdiss
			Else
				SHM_DissFArat = 1
			End If
		End If
		' First pass: builds the merged humic table without printing anything.
		For ispc = 1 To lspc
			If SHM_Mode = "Suspension" Then
				' The rename changes Namn itself, so outpc, later calls and the matching in outcmp
				' all see the new names.
				If Namn(ispc) = "/HFA" Then
					Namn(ispc) = "/HFA(aq)"
				End If
				If Namn(ispc) = "/HHA" Then
					Namn(ispc) = "/HFA(s)"
				End If
			End If
			' This ID test must stay identical to the one in the printing pass. If the two
			' differed, the counts there would never reach Nonzero and the merged row would not
			' print.
			If (Idy(ispc) >= 1110 And Idy(ispc) < 1199) Or (Idy(ispc) >= 1210 And Idy(ispc) <= 1299) Or (Idy(ispc) >= 11100000 And Idy(ispc) <= 12999999) Or (Idy(ispc) >= 13980000 And Idy(ispc) <= 13989999) Or (Idy(ispc) >= 8121021 And Idy(ispc) <= 8121039) Or (Idy(ispc) >= 8111021 And Idy(ispc) <= 8111039) Or (Idy(ispc) >= 8121121 And Idy(ispc) <= 8121139) Or (Idy(ispc) >= 8111121 And Idy(ispc) <= 8111139) Or (Idy(ispc) >= 8221021 And Idy(ispc) <= 8221039) Or (Idy(ispc) >= 8221121 And Idy(ispc) <= 8221139) Then
				' A name already in the table adds to its count and concentration sum, and the
				' jump skips creating a new entry.
				For l = 1 To mNohumic
					If Namn(ispc) = mNamnhumic(l) Then
						Nonzero(l) = Nonzero(l) + 1
						biuksp(l) = biuksp(l) + C(ispc)
						GoTo Nästa
					End If
				Next l
				' The below is executed only when a loop has been ended without
				' any match found
				mNohumic = mNohumic + 1
				' A new entry keeps the ID, Dh, Gk and Gamma of its first occurrence. Later
				' duplicates add only their C. For example, 1e-6 plus 3e-6 gives biuksp = 4e-6.
				mNoduplhumic(mNohumic) = 0
				Nonzero(mNohumic) = 1
				mNamnhumic(mNohumic) = Namn(ispc)
				mIdyhumic(mNohumic) = Idy(ispc)
				biuksp(mNohumic) = C(ispc)
				hstdh(mNohumic) = Dh(ispc)
				stckf(mNohumic) = Gk(ispc)
				gamhum(mNohumic) = Gamma(ispc)
				Oforandratxt(mNohumic) = "n"
				' Storing a Boolean in a String array gives "True" or "False". Under Option Strict
				' Off the test at the printing step converts it back.
				Sweepposstring(mNohumic) = mSweepspecs(ispc)
			End If
Nästa: 
		Next ispc
		' The merged humic tables are already filled at this point, so outpc can use them even
		' when species printing is off. The printing loop would count each name up to Nonzero.
		If DontPrintSpecies Then
			For l = 1 To mNohumic
				mNoduplhumic(l) = Nonzero(l)
			Next l
			Exit Sub
		End If
		For ispc = 1 To lspc
			' Nolsp is the position of the first species of the next type. When ispc reaches it,
			' the Do loop skips empty types. With Nn = (3,0,2,…), position 4 jumps straight to
			' type III and Nolsp becomes 6.
			If Nolsp <> ispc Then
				inamn = "n"
			Else
				Do 
					lsptyp = lsptyp + 1
					inamn = "y"
				Loop While Nn(lsptyp) = 0
				' These counters track how far into the type II and type III blocks the loop is,
				' and they are reset when those blocks start.
				If lsptyp = 3 Then
					lastspc2 = 0
				End If
				If lsptyp = 2 Then
					lastspc = 0
				End If
				If Detout = 0 Then
					WriteLine(6, " ")
				End If
				Nolsp = Nolsp + Nn(lsptyp)
				' iph1v to iph2v are the positions of type III species. iph4 to iph5v are the
				' positions of type V species.
				iph1v = Nn(1) + Nn(2) + 1
				iph2v = Nn(1) + Nn(2) + Nn(3)
				iph4 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
				iph5v = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
				If Detout = 0 Then
					If lsptyp = 1 Then
						WriteLine(6, "Type I - Components of species in solution")
					ElseIf lsptyp = 2 Then
						WriteLine(6, "Type II - Other species in solution or adsorbed")
					ElseIf lsptyp = 3 Then
						WriteLine(6, "Type III - Species with fixed activity")
					ElseIf lsptyp = 4 Then
						If Lastime = "y" Then
							WriteLine(6, "Type IV - Finite solids (present at equilibrium)")
						Else
							WriteLine(6, "Type IV - Finite solids (presumed present at equilibrium)")
						End If
					ElseIf lsptyp = 5 Then
						If Lastime = "y" Then
							WriteLine(6, "Type V - Undersaturated solids (not present at equilibrium)")
						Else
							WriteLine(6, "Type V - Possible solids")
						End If
					ElseIf lsptyp = 6 Then
						WriteLine(6, "Type VI - Excluded species (not present in mole balance)")
					End If
					If lsptyp >= 3 Then
						WriteLine(6, "ID", "Name", "Calc mol", "Log mol", "New logK", "dH")
					Else
						WriteLine(6, "ID", "Name", "Calc mol", "Activity", "Log activity", "Gamma", "New logk")
					End If
				End If
			End If
			If (Idy(ispc) >= 1110 And Idy(ispc) < 1199) Or (Idy(ispc) >= 1210 And Idy(ispc) <= 1299) Or (Idy(ispc) >= 11100000 And Idy(ispc) <= 12999999) Or (Idy(ispc) >= 13980000 And Idy(ispc) <= 13989999) Or (Idy(ispc) >= 8121021 And Idy(ispc) <= 8121039) Or (Idy(ispc) >= 8111021 And Idy(ispc) <= 8111039) Or (Idy(ispc) >= 8121121 And Idy(ispc) <= 8121139) Or (Idy(ispc) >= 8111121 And Idy(ispc) <= 8111139) Or (Idy(ispc) >= 8221021 And Idy(ispc) <= 8221039) Or (Idy(ispc) >= 8221121 And Idy(ispc) <= 8221139) Then
				' Every occurrence of a merged name raises its count, but only the last one, where
				' the count equals Nonzero, jumps to print the merged line. All other occurrences,
				' and names with no match, skip printing through Count_i, where every row still
				' counts towards the end of its block.
				For l = 1 To mNohumic
					If Namn(ispc) = mNamnhumic(l) Then
						mNoduplhumic(l) = mNoduplhumic(l) + 1
						If mNoduplhumic(l) = Nonzero(l) Then
							Oforandratxt(l) = "y"
							GoTo Nästa2
						End If
					End If
				Next l
				GoTo Count_i
			End If
			' A negative amount for a type IV solid is clamped to 0 in C itself, not only in the
			' printed row.
			If lsptyp = 4 And C(ispc) < 0 Then
				C(ispc) = 0
			End If
			' Types III to VI with Aqflag ≤ 0 print in mole and log-mole form. Any other row
			' prints only when C exceeds Concval.
			If lsptyp >= 3 And Aqflag(ispc) <= 0 Then
				If Detout = 0 Then
					WriteLine(6, Idy(ispc), Namn(ispc), C(ispc), Gc(ispc), Gk(ispc), Dh(ispc))
				End If
				' Type VI sweep species feed their amount into "Partial pressure" columns. Column
				' 1 is skipped here.
				If (lsptyp = 6) And (mSweepspecs(ispc)) Then
					For k = 2 To Countess
						If (Namn(ispc) = Coname(k)) AndAlso (Cotype(k) = "Partial pressure") Then
							Sweepvalue(k) = C(ispc)
						End If
					Next k
				End If
			ElseIf C(ispc) > Concval Then
				' Log activity is Gc plus the log coefficient. For example, Gc = -3 and Gamma =
				' -0.1 give stolx = -3.1 and an activity of about 7.94e-4. Exponents of 200 or
				' more print 0 instead.
				stolx = Gc(ispc) + Gamma(ispc)
				If stolx < 200 Then
					rstolx = 10 ^ stolx
				Else
					rstolx = 0
				End If
				rkoef = 10 ^ Gamma(ispc)
				If Detout = 0 Then
					WriteLine(6, Idy(ispc), Namn(ispc), C(ispc), rstolx, stolx, rkoef, Gk(ispc))
				End If
				' Builds the same site-suffixed name as outcmp, so it matches the Coname entry
				' that set mSweepspecs.
				If ((Idy(ispc) >= 8110000) And (Idy(ispc) <= 8199999)) Then
					Quasiskiksaret = Mid(Trim((Idy(ispc))), 2, 1)
					Katjon = Namn(ispc) & " (" & Quasiskiksaret & ")"
				Else
					Katjon = Namn(ispc)
				End If
				' Cotype selects which value goes into the sweep column: the concentration, the
				' activity or the log activity.
				If mSweepspecs(ispc) Then
					For k = 1 To Countess
						If Katjon = Coname(k) Then
							If Cotype(k) = "Concentration" Then
								Sweepvalue(k) = C(ispc)
							End If
							If Cotype(k) = "Activity" Then
								Sweepvalue(k) = rstolx
							End If
							If Cotype(k) = "Log Activity" Then
								Sweepvalue(k) = stolx
							End If
						End If
					Next k
				End If
			End If
' Every species reaches this point, whether printed, skipped or merged, so the block counters stay
' in step with the block sizes in Nn.
Count_i: 
			If lsptyp = 2 Then
				lastspc = lastspc + 1
				' After the last type II row, type III species with Aqflag > 0 are listed in that
				' table with their log activity fixed at -Aqflag. Gc and C are back-computed and
				' stored: Aqflag 7 and Gamma -0.05 give Gc = -6.95 and C ≈ 1.12e-7.
				If Nn(2) = lastspc Then
					For ifak = iph1v To iph2v
						If Aqflag(ifak) > 0 Then
							stolx = -Aqflag(ifak)
							Gc(ifak) = stolx - Gamma(ifak)
							C(ifak) = 10 ^ Gc(ifak)
							If stolx < 200 Then
								rstolx = 10 ^ stolx
							Else
								rstolx = 0
							End If
							rkoef = 10 ^ Gamma(ifak)
							If Detout = 0 Then
								WriteLine(6, Idy(ifak), Namn(ifak), C(ifak), rstolx, stolx, rkoef, (-(Gk(ifak) - Aqflag(ifak))))
							End If
							If mSweepspecs(ifak) Then
								For k = 1 To Countess
									If Namn(ifak) = Coname(k) Then
										If Cotype(k) = "Concentration" Then
											Sweepvalue(k) = C(ifak)
										End If
										If Cotype(k) = "Activity" Then
											Sweepvalue(k) = rstolx
										End If
										If Cotype(k) = "Log Activity" Then
											Sweepvalue(k) = stolx
										End If
									End If
								Next k
							End If
						End If
					Next ifak
				End If
			End If
			If lsptyp = 3 Then
				lastspc2 = lastspc2 + 1
				' At the end of the type III block each gas is printed. Its log pressure comes
				' from Gaspress unless a type V species of the same name supplies Gk_Orig + Gc −
				' Gk.
				If (Nn(3) = lastspc2) And (Gascount > 0) Then
					If Detout = 0 Then
						WriteLine(6, "Partial pressures of gases:", Gascount)
					End If
					For jspc = 1 To Gascount
						stolx = Gaspress(jspc)
						For ifak1 = iph4 To iph5v
							If Namn(ifak1) = Gasp_id(jspc) Then
								stolx = Gk_Orig(ifak1) + Gc(ifak1) - Gk(ifak1)
							End If
						Next ifak1
						If Detout = 0 Then
							WriteLine(6, Gasp_id(jspc), 10 ^ stolx)
						End If
						' LastCO2pressure goes into sweep column 1 once and is then cleared, so
						' later gases in the loop do not reuse it.
						If LastCO2pressure > 0 Then
							Sweepvalue(1) = LastCO2pressure
							LastCO2pressure = 0
						End If

						For i = 2 To Countess
							If (Gasp_id(jspc) = Coname(i)) AndAlso (Cotype(i) = "Partial pressure") Then
								Sweepvalue(i) = 10 ^ stolx
							End If
						Next i
					Next jspc
				End If
			End If
			' Normal rows skip the merged-row block below.
			GoTo Next_i
' Reached only from the last occurrence of a merged name. That entry alone has Oforandratxt set to
' "y", so exactly one merged row is printed here.
Nästa2: 
			For l = 1 To mNohumic
				If Oforandratxt(l) <> "n" Then 
					' This Log10 returns 0 for a zero or negative sum instead of failing.
					logbiuksp(l) = Log10(biuksp(l))
					If lsptyp >= 3 Then
						If lsptyp = 4 And biuksp(l) < 0 Then
							biuksp(l) = 0
						End If
						If Detout = 0 Then
							WriteLine(6, mIdyhumic(l), mNamnhumic(l), biuksp(l), logbiuksp(l), stckf(l), hstdh(l))
						End If
					ElseIf biuksp(l) > Concval Then
						' Activity uses the summed concentration with the Gamma stored from the
						' first occurrence.
						stolx = logbiuksp(l) + gamhum(l)
						rstolx = 10 ^ stolx
						rkoef = 10 ^ gamhum(l)
						If Detout = 0 Then
							WriteLine(6, mIdyhumic(l), mNamnhumic(l), biuksp(l), rstolx, stolx, rkoef, stckf(l))
						End If
						If Sweepposstring(l) Then
							For k = 1 To Countess
								If mNamnhumic(l) = Coname(k) Then
									If Cotype(k) = "Concentration" Then
										Sweepvalue(k) = biuksp(l)
									End If
									If Cotype(k) = "Activity" Then
										Sweepvalue(k) = rstolx
									End If
									If Cotype(k) = "Log Activity" Then
										Sweepvalue(k) = stolx
									End If
								End If
							Next k
						End If
					End If
					' Resetting the marker to "n" keeps this entry from printing again at a later
					' jump.
					Oforandratxt(l) = "n"
				End If
			Next l
			' Goes back so the block counters also count this occurrence.
			GoTo Count_i
Next_i: 
		Next ispc
		If Detout = 0 Then
			WriteLine(6, "-------------------------------------------")
		End If
	End Sub
	
	''' <summary>
	''' Writes Parts 4, 5 and 5b, the charge balance, pH and pe. It depends on the merged humic
	''' tables that outspc left in place.
	''' </summary>
	Public Sub outpc()
		Dim Dissocierad_sort As Double
		Dim isorspc As Integer
		Dim phvs As Double
		Dim i As Integer
		Dim dion As Double
		Dim rkoef As Single
		Dim idi As Short
		Dim raux As Integer
		Dim aidx As Single
		Dim bidi As Single
		Dim alkx() As Double
		Dim somx() As Double
		Dim clayx() As Double
		Dim oxidx() As Double
		Dim xtal() As Double
		Dim koloid() As Double
		Dim Mgsitconcdiss As Double
		Dim Mgsitconc As Double
		Dim Mgsitconcfixed As Double
		Dim Tal1() As Short
		Dim iphh As Integer
		Dim Noduplhumicout() As Short
		Dim Noduplhumicout2() As Short
		Dim Biuk() As Double
		Dim z As Integer
		Dim Position As Short
		Dim ntyp12 As Short
		Dim iphstart As Short
		Dim iphend As Short
		Dim Z504 As Double
		Dim men As Double
		Dim men2 As Double
		Dim men3 As Double
		Dim ProcDissFA As Double
		Dim ProcSorbFA As Double
		Dim ProcDissHA As Double
		Dim ProcSorbHA As Double
		Dim phat As Double
		Dim ch As Double
		Dim ord330 As Integer
		
		' These four per-component totals are indexed by component position. xtal, koloid and Biuk
		' are indexed by merged humic entry.
		ReDim alkx(120)
		ReDim somx(120)
		ReDim clayx(120)
		ReDim oxidx(120)
		ReDim Tal1(8)
		ReDim Noduplhumicout(240)
		ReDim Noduplhumicout2(240)
		ReDim xtal(240)
		ReDim koloid(240)
		ReDim Biuk(240)
		Array.Clear(Noduplhumicout2, 0, Noduplhumicout2.Length)
		Array.Clear(Noduplhumicout, 0, Noduplhumicout.Length)
		If Detout = 0 Then
			WriteLine(6, "--------------------------------------------------")
			WriteLine(6, "Part 4 of output file")
		End If
		Dim z99 As Short
		For z99 = 1 To 8
			Tal1(z99) = 0
		Next z99
		' Records whether components with Idx 330 and 1 exist. These flags gate the pH and pe
		' output below.
		For z = 1 To Nnn
			If Idx(z) = 330 Then Tal1(1) = 330
			If Idx(z) = 1 Then Tal1(2) = 1
		Next 
		If Detout = 0 Then
			WriteLine(6, "Percentage distribution of components among type I and type II species")
		End If
		'################################################################################
		Dim icomp As Short
		Dim nxtal As Short
		Dim nkoloid As Short
		Dim iph33 As Short
		Dim isolcon As Short
		Dim Totalt As Double
		Dim Andel As Double
		iphstart = 1
		iphend = Nn(1) + Nn(2)
		nxtal = 0
		nkoloid = 0
		Array.Clear(xtal, 0, xtal.Length)
		Array.Clear(koloid, 0, koloid.Length)
		For icomp = 1 To Nnn
			Array.Clear(Biuk, 0, Biuk.Length)
			iadyy(Idx(icomp))
			iphh = Iady
			' Components with Idx strictly between 1110 and 1199, or between 1210 and 1299, get no
			' heading here. Their shares are gathered into xtal or koloid instead.
			If Idx(icomp) > 1110 And Idx(icomp) < 1199 Then 
				nxtal = nxtal + 1
			ElseIf Idx(icomp) > 1210 And Idx(icomp) < 1299 Then
				nkoloid = nkoloid + 1
			Else
				If Detout = 0 Then
					If icomp >= 2 Then
						WriteLine(6, " ")
					End If
					WriteLine(6, Namn(iphh))
				End If
			End If
			Totalt = 0
			For isorspc = iphstart To iphend
				If Abs(B(isorspc, icomp)) > 0.001 And (Tdissolved(icomp) <> "t" Or Aqflag2(isorspc) = 2) Then
					If (Idx(icomp) > 1110 And Idx(icomp) < 1199) Then
						Totalt = SHM_Sitconcfa
						Exit For
					ElseIf (Idx(icomp) > 1210 And Idx(icomp) < 1299) Then
						Totalt = SHM_Sitconcha
						Exit For
					Else
						Totalt = Totalt + B(isorspc, icomp) * C(isorspc)
					End If
				End If
			Next isorspc
			' A zero total would divide by zero, so that component prints no shares.
			If Abs(Totalt) > 1.0E-310 Then
				' The duplicate counters restart for each component, so merging is judged per
				' component.
				Array.Clear(Noduplhumicout2, 0, Noduplhumicout2.Length)
				Array.Clear(Noduplhumicout, 0, Noduplhumicout.Length)
				For isorspc = iphstart To iphend
					If Abs(B(isorspc, icomp)) > 0.001 And (Tdissolved(icomp) <> "t" Or Aqflag2(isorspc) = 2) Then
						Andel = B(isorspc, icomp) * C(isorspc) / Totalt
						' For other components, shares of a merged humic name are summed into Biuk
						' and printed once. That happens where this count equals mNoduplhumic from
						' outspc, so every occurrence must pass the B and Tdissolved test above.
						If ((Idy(isorspc) >= 1110) And (Idy(isorspc) < 1199)) Or ((Idy(isorspc) >= 8121021) And (Idy(isorspc) <= 8121039)) Or ((Idy(isorspc) >= 8121121) And (Idy(isorspc) <= 8121139)) Or ((Idy(isorspc) >= 8111021) And (Idy(isorspc) <= 8111039)) Or ((Idy(isorspc) >= 8111121) And (Idy(isorspc) <= 8111139)) Or ((Idy(isorspc) >= 11100000) And (Idy(isorspc) <= 11999999)) Or ((Idy(isorspc) >= 8221021) And (Idy(isorspc) <= 8221039)) Or ((Idy(isorspc) >= 8221121) And (Idy(isorspc) <= 8221139)) Then
							If (Idx(icomp) < 1110 Or Idx(icomp) > 1199) Then
								For iph33 = 1 To mNohumic
									If Namn(isorspc) = mNamnhumic(iph33) Then
										Biuk(iph33) = Biuk(iph33) + Andel
										Noduplhumicout(iph33) = Noduplhumicout(iph33) + 1
										If (Noduplhumicout(iph33) <> mNoduplhumic(iph33)) Then
											GoTo Nästa_tgering
										End If
										Andel = Biuk(iph33)
									End If
								Next iph33
							ElseIf Idx(icomp) >= 1110 And Idx(icomp) <= 1199 Then
								For iph33 = 1 To mNohumic
									If Namn(isorspc) = mNamnhumic(iph33) Then
										xtal(iph33) = xtal(iph33) + Andel
									End If
								Next iph33
							End If
						End If
						' The same logic as above for the 1210–1299 range, with its own counter
						' and with koloid.
						If ((Idy(isorspc) >= 1210) And (Idy(isorspc) < 1299)) Or ((Idy(isorspc) >= 12100000) And (Idy(isorspc) <= 12999999)) Then
							If (Idx(icomp) < 1210 Or Idx(icomp) > 1299) Then
								For iph33 = 1 To mNohumic
									If Namn(isorspc) = mNamnhumic(iph33) Then
										Biuk(iph33) = Biuk(iph33) + Andel
										Noduplhumicout2(iph33) = Noduplhumicout2(iph33) + 1
										If (Noduplhumicout2(iph33) <> mNoduplhumic(iph33)) Then
											GoTo Nästa_tgering
										End If
										Andel = Biuk(iph33)
									End If
								Next iph33
							ElseIf Idx(icomp) >= 1210 And Idx(icomp) <= 1299 Then
								For iph33 = 1 To mNohumic
									If Namn(isorspc) = mNamnhumic(iph33) Then
										koloid(iph33) = koloid(iph33) + Andel
									End If
								Next iph33
							End If
						End If
						' Shares become percent. Humic-range components print nothing here, and
						' other shares print only above 0.01%.
						Andel = Andel * 100
						If Idx(icomp) > 1110 And Idx(icomp) < 1199 Then
						ElseIf Idx(icomp) > 1210 And Idx(icomp) < 1299 Then
						ElseIf Andel > 0.01 Then 
							If Detout = 0 Then
								WriteLine(6, Andel, " % bound in species ", Idy(isorspc), Namn(isorspc))
							End If
						End If
					End If
Nästa_tgering: 
				Next isorspc
			End If
		Next icomp
		' Lists the xtal and koloid shares under headings that follow the same suspension renames
		' as outspc.
		If Idom = 5 Then
			If Detout = 0 Then
				WriteLine(6, " ")
			End If
			' A humic substance with a zero solution concentration is skipped.
			For isolcon = 6 To 7
				If SC_Solcon(isolcon) = 0 Then
					Continue For
				End If
				If Detout = 0 Then
					If isolcon = 7 Then
						WriteLine(6, " ")
					End If
					If (isolcon = 6) And (SHM_Mode = "Suspension") Then
						WriteLine(6, "/HFA(aq)")
					ElseIf (isolcon = 6) Then 
						WriteLine(6, "/HFA")
					ElseIf (isolcon = 7) And (SHM_Mode = "Suspension") Then
						WriteLine(6, "/HFA(s)")
					ElseIf (isolcon = 7) Then
						WriteLine(6, "/HHA")
					End If
				End If
				For iph33 = 1 To mNohumic
					If (isolcon = 6) Then
						Andel = 100 * xtal(iph33)
					Else
						Andel = 100 * koloid(iph33)
					End If
					' Skips entries with ID 1398 or 1399, or with an ID strictly between 13980000
					' and 13999999.
					If (mIdyhumic(iph33) <> 1398) And (mIdyhumic(iph33) <> 1399) And (mIdyhumic(iph33) <= 13980000 Or mIdyhumic(iph33) >= 13999999) Then
						If Andel > 0.01 Then
							If Detout = 0 Then
								WriteLine(6, Andel, " % bound in species ", mIdyhumic(iph33), mNamnhumic(iph33))
							End If
						End If
					End If
				Next iph33
			Next isolcon
		End If
		If Detout = 0 Then
			WriteLine(6, " ")
		End If
		'#####################################################################################################################
		If Detout = 0 Then
			WriteLine(6, "-------------------------------------------")
			WriteLine(6, "Part 5 of output file")
			If Lastime = "y" Then
				WriteLine(6, "Equilibrated mass distribution")
			Else
				WriteLine(6, "Provisional mass distribution")
			End If
			WriteLine(6, "idx", "Name", "Dissolved", "", "Sorbed", "", "Precipitated")
			WriteLine(6, "", "", "Mol/kg", "Percent", "Mol/kg", "Percent", "Mol/kg", "Percent")
		End If
		' iphstart to iphend now span the type IV positions, the finite solids, which are used for
		' the precipitated amounts.
		ntyp12 = Nn(1) + Nn(2)
		iphstart = ntyp12 + Nn(3) + 1
		iphend = iphstart + Nn(4) - 1
		nxtal = 0
		nkoloid = 0
		Dissocierad_sort = 0
		men = 0
		Z504 = 0
		men2 = 0
		ProcDissFA = 0
		ProcDissHA = 0
		phvs = 0
		men3 = 0
		ProcSorbFA = 0
		ProcSorbHA = 0
		System.Array.Clear(alkx, 0, alkx.Length)
		System.Array.Clear(somx, 0, somx.Length)
		System.Array.Clear(clayx, 0, clayx.Length)
		System.Array.Clear(oxidx, 0, oxidx.Length)
		For idi = 1 To Nnn
			Mgsitconcdiss = 0
			Mgsitconc = 0
			Mgsitconcfixed = 0
			' Components in these Idx ranges are left out of Part 5 entirely, including its sweep
			' values.
			If Not ((Idx(idi) >= 811) And (Idx(idi) <= 859)) Then
				If Not ((Idx(idi) >= 1103) And (Idx(idi) <= 1105)) Then
					If Not ((Idx(idi) >= 998) And (Idx(idi) <= 1015)) Then
						If Not ((Idx(idi) >= 1301) And (Idx(idi) <= 1329)) Then
							If Not ((Idx(idi) >= 1398) And (Idx(idi) <= 1410)) Then
								' The first If chain puts each B*C contribution into exactly one
								' of three totals: sorbed (Mgsitconc), precipitated
								' (Mgsitconcfixed) or dissolved (Mgsitconcdiss). The first
								' matching branch wins, so the order of the branches matters.
								For isorspc = 1 To ntyp12
									If Abs(B(isorspc, idi)) > 0.001 And (Tdissolved(idi) <> "t" Or Aqflag2(isorspc) = 2) Then
										' A complexed humic site is split by SHM_Fractnsb. For
										' example, B*C = 1e-5 with a fraction of 0.3 gives 3e-6
										' sorbed and 7e-6 dissolved.
										If ((SHM_Humoxcomplex > 0.5) And (((Idy(isorspc) >= 11000000) And (Idy(isorspc) <= 11999999)) Or ((Idy(isorspc) >= 1110) And (Idy(isorspc) <= 1199)))) Then
											If ((Idx(idi) >= 1110) And (Idx(idi) <= 1199)) Then
												Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc) * SHM_Fractnsb(idi)
												Mgsitconcdiss = Mgsitconcdiss + B(isorspc, idi) * C(isorspc) * (1 - SHM_Fractnsb(idi))

											Else
												Dim siteid As Integer
												Dim sitecol As Integer
												' Other components take the fraction of the site
												' component whose Idx is the species ID's first four
												' digits. For example, 11120345 leads to
												' iadxx(1112).
												siteid = Val(Left(Idy(isorspc), 4))
												iadxx(siteid)
												sitecol = Iadx
												Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc) * SHM_Fractnsb(sitecol)
												Mgsitconcdiss = Mgsitconcdiss + B(isorspc, idi) * C(isorspc) * (1 - SHM_Fractnsb(sitecol))
											End If
										ElseIf (((Idy(isorspc) >= 8110000) And (Idy(isorspc) <= 8599999)) Or ((Idy(isorspc) >= 13010000) And (Idy(isorspc) <= 13399999))) Then
											Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc)
										ElseIf (Idom = 5 And SHM_Mode = "Suspension") And (((Idy(isorspc) >= 12000000) And (Idy(isorspc) <= 12999999)) Or ((Idy(isorspc) >= 1210) And (Idy(isorspc) <= 1299)) Or (Idy(isorspc) = 1201)) Then
											Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc)
											somx(idi) = somx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf (Right(Namn(isorspc), 1) = "D") And ((Idom <> 6) Or (Idy(isorspc) >= 13410000 And Idy(isorspc) <= 13429999)) Then
											Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc)
										ElseIf (Right(Namn(isorspc), 4) = "D(s)") Then
											Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc)
										ElseIf ((Idy(isorspc) >= 13430000 And Idy(isorspc) <= 13449999) Or (Idy(isorspc) >= 13530000 And Idy(isorspc) <= 13549999) Or Idy(isorspc) = 1343 Or Idy(isorspc) = 1344 Or Idy(isorspc) = 1353 Or Idy(isorspc) = 1354) Then
											Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc)
											somx(idi) = somx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf ((Idom = 5 And SHM_Mode = "Suspension") Or SHM_Humoxcomplex > 0.5) And ((Idy(isorspc) > 13990000) And (Idy(isorspc) < 13999999)) Then
											Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc)
										ElseIf Left(Namn(isorspc), 1) = "(" And (Right(Namn(isorspc), 1) = "D" Or Right(Namn(isorspc), 4) = "D(s)") And (DL_PermanentSurf = True Or DL_PermanentInt = True) Then
											' The second character of a name like "(3)XD" indexes
											' DL_M40, and the row counts as sorbed only if that
											' entry is positive.
											Position = Mid(Namn(isorspc), 2, 1)
											If DL_M40(Position) > 0 Then
												Mgsitconc = Mgsitconc + B(isorspc, idi) * C(isorspc)
											End If
										ElseIf Left(Namn(isorspc), 2) = "S-" And Right(Namn(isorspc), 3) = "(s)" Then
											Mgsitconcfixed = Mgsitconcfixed + B(isorspc, idi) * C(isorspc)
										Else
											Mgsitconcdiss = Mgsitconcdiss + B(isorspc, idi) * C(isorspc)
										End If
										' A second, independent chain sorts the same contribution
										' into DOM, SOM, clay or oxide for Part 5b.
										If ((Left(Namn(isorspc), 3) = "(6)") Or (Left(Namn(isorspc), 3) = "(7)" And SHM_Mode = "Aqueous")) And (Right(Namn(isorspc), 1) = "D" Or Right(Namn(isorspc), 5) = "D(aq)") Then
											alkx(idi) = alkx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf ((Idy(isorspc) >= 11000000) And (Idy(isorspc) <= 11999999)) Or ((Idy(isorspc) >= 1110) And (Idy(isorspc) <= 1199)) Or ((Idy(isorspc) >= 12000000) And (Idy(isorspc) <= 12999999) And (SHM_Mode = "Aqueous")) Or ((Idy(isorspc) >= 1210) And (Idy(isorspc) <= 1299) And (SHM_Mode = "Aqueous")) Then
											alkx(idi) = alkx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf ((Idy(isorspc) >= 13980000) And (Idy(isorspc) <= 13989999)) Or Idy(isorspc) = 1398 Or ((Idy(isorspc) >= 13990000) And (Idy(isorspc) <= 13999999) And (SHM_Mode = "Aqueous")) Or ((Idy(isorspc) = 1399) And (SHM_Mode = "Aqueous")) Then
											alkx(idi) = alkx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf ((Idy(isorspc) >= 13410000) And (Idy(isorspc) <= 13429999)) Or ((Idy(isorspc) >= 13510000) And (Idy(isorspc) <= 13529999)) Or Idy(isorspc) = 1341 Or Idy(isorspc) = 1342 Or Idy(isorspc) = 1351 Or Idy(isorspc) = 1352 Then
											alkx(idi) = alkx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf (((Idy(isorspc) > 1440000) And (Idy(isorspc) < 1469999))) Then
											alkx(idi) = alkx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf (Left(Namn(isorspc), 3) = "(6)" Or Left(Namn(isorspc), 3) = "(7)") And Right(Namn(isorspc), 4) = "D(s)" Then
											somx(idi) = somx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf Idom = 5 And SHM_Mode = "Suspension" And Left(Namn(isorspc), 3) = "(7)" And Right(Namn(isorspc), 1) = "D" Then
											somx(idi) = somx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf ((Idy(isorspc) >= 13990000) And (Idy(isorspc) <= 13999999) Or Idy(isorspc) = 1399) And (SHM_Mode = "Suspension") Then
											somx(idi) = somx(idi) + B(isorspc, idi) * C(isorspc)
										ElseIf Left(Namn(isorspc), 1) = "(" And (Right(Namn(isorspc), 1) = "D" Or Right(Namn(isorspc), 4) = "D(s)") And (DL_PermanentSurf = True Or DL_PermanentInt = True) Then
											Position = Mid(Namn(isorspc), 2, 1)
											If DL_M40(Position) > 0 Then
												clayx(idi) = clayx(idi) + B(isorspc, idi) * C(isorspc)
											End If
										ElseIf ((Idy(isorspc) >= 8110000) And (Idy(isorspc) <= 8599999)) Then
											oxidx(idi) = oxidx(idi) + B(isorspc, idi) * C(isorspc)
										End If
									End If
								Next isorspc
								' Adds type IV solids to the precipitated amount, except names
								' ending in "(g)" and components with Idx ≤ 2 or Idx = 330.
								If (Idx(idi) > 2) And (Idx(idi) <> 330) Then
									For isorspc = iphstart To iphend
										If (Abs(B(isorspc, idi)) > 0.001 And Right(Namn(isorspc), 3) <> "(g)") Then
											Mgsitconcfixed = Mgsitconcfixed + B(isorspc, idi) * C(isorspc)
										End If
									Next isorspc
								End If
								i = Idx(idi)
								' Percentages are shares of the sum of the three totals. A zero
								' sum gives 0% in every column.
								dion = Mgsitconcdiss + Mgsitconc + Mgsitconcfixed
								If (Abs(dion) > 1.0E-310) Then
									rkoef = Mgsitconcdiss / dion * 100
									aidx = Mgsitconc / dion * 100
									bidi = Mgsitconcfixed / dion * 100
								Else
									rkoef = 0
									aidx = 0
									bidi = 0
								End If
								iadyy(Idx(idi))
								iphh = Iady
								' Humic-range components are summed across consecutive entries.
								' One combined row prints when the count reaches 8*SHM_Hetsitei,
								' for example after the 8th entry when SHM_Hetsitei is 1. The
								' fixed columns come from that last entry.
								If (Idx(idi) > 1110) And (Idx(idi) < 1199) Then
									nxtal = nxtal + 1
									Dissocierad_sort = Mgsitconcdiss + Dissocierad_sort
									Z504 = dion + Z504
									phvs = Mgsitconc + phvs
									If (nxtal = 8 * SHM_Hetsitei) Then
										ProcDissFA = Dissocierad_sort / Z504 * 100
										ProcSorbFA = phvs / Z504 * 100
										If Detout = 0 Then
											WriteLine(6, Idx(idi), Namn(iphh), Dissocierad_sort, ProcDissFA, phvs, ProcSorbFA, Mgsitconcfixed, bidi)
										End If
									End If
								ElseIf (Idx(idi) > 1210) And (Idx(idi) < 1299) Then
									nkoloid = nkoloid + 1
									men = Mgsitconcdiss + men
									men2 = dion + men2
									men3 = Mgsitconc + men3
									If (nkoloid = 8 * SHM_Hetsitei) Then
										ProcDissHA = men / men2 * 100
										ProcSorbHA = men3 / men2 * 100
										If Detout = 0 Then
											WriteLine(6, Idx(idi), Namn(iphh), men, ProcDissHA, men3, ProcSorbHA, Mgsitconcfixed, bidi)
										End If
									End If
								Else
									' Rows are hidden for Idx 1100, 1200, 1340 and 1, but their
									' sweep values are still set.
									If (Detout = 0 And Idx(idi) <> 1100 And Idx(idi) <> 1200 And Idx(idi) <> 1340 And Idx(idi) <> 1) Then
										WriteLine(6, Idx(idi), Namn(iphh), Mgsitconcdiss, rkoef, Mgsitconc, aidx, Mgsitconcfixed, bidi)
									End If
									If mSweepcomps(idi) Then
										For raux = 1 To Countess
											If Namn(iphh) = Coname(raux) Then
												If Cotype(raux) = "Total dissolved" Then
													' For sweep column 1, a component with nothing
													' sorbed or precipitated reports its analytical
													' total T instead of the calculated dissolved sum.
													If raux = 1 And Mgsitconcfixed = 0 And Mgsitconc = 0 Then
														Sweepvalue(raux) = T(idi)
													Else
														Sweepvalue(raux) = Mgsitconcdiss
													End If
												End If
												If Cotype(raux) = "Total sorbed" Then
													Sweepvalue(raux) = Mgsitconc
												End If
											End If
										Next raux
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		Next idi
		If (Idom > 0.5) Or (SC_Iads(1) > 0.5) Then
			If Detout = 0 Then
				WriteLine(6, "--------------------------------------------")
				WriteLine(6, "Part 5b of output file")
				If Lastime = "y" Then
					WriteLine(6, "Mass of components bound to DOM, SOM, Clay and Oxide (Equilibrated)")
				Else
					WriteLine(6, "Mass of components bound to DOM, SOM, Clay and Oxide (Provisional)")
				End If
				WriteLine(6, "idx", "Name", "Bound to DOM", "Bound to SOM", "Bound to Clay", "Bound to Oxide")
				WriteLine(6, "", "", "Mol/kg", "Mol/kg", "Mol/kg", "Mol/kg")
			End If
			For idi = 1 To Nnn
				' Part 5b covers components with Idx below 998, outside 811–859 and not equal to
				' 2.
				If (Idx(idi) < 998 And (Idx(idi) < 811 Or Idx(idi) > 859) And (Idx(idi) <> 2)) Then
					iadyy(Idx(idi))
					iphh = Iady
					If (Detout = 0 And Idx(idi) <> 1100 And Idx(idi) <> 1200 And Idx(idi) <> 1340 And Idx(idi) <> 1) Then
						WriteLine(6, Idx(idi), Namn(iphh), alkx(idi), somx(idi), clayx(idi), oxidx(idi))
					End If
					If mSweepcomps(idi) Then
						For raux = 1 To Countess
							If Namn(iphh) = Coname(raux) Then
								If Cotype(raux) = "Bound to DOM" Then
									Sweepvalue(raux) = alkx(idi)
								End If
								If Cotype(raux) = "Bound to SOM" Then
									Sweepvalue(raux) = somx(idi)
								End If
								If Cotype(raux) = "Bound to Oxide" Then
									Sweepvalue(raux) = oxidx(idi)
								End If
								If Cotype(raux) = "Bound to Clay" Then
									Sweepvalue(raux) = clayx(idi)
								End If
							End If
						Next raux
					End If
				End If
			Next idi
		End If
		' Recomputes Cationsum, Anionsum and Diff before they are printed.
		ChargeBalance()
		If Detout = 0 Then
			WriteLine(6, "--------------------------------------------")
			WriteLine(6, "Charge balance: SPECIATED")
			WriteLine(6, "Sum of cations= ", Cationsum, "Sum of anions= ", Anionsum)
		End If
		Diff = 0
		dion = Cationsum + Anionsum
		' For example, cations 0.011 and anions 0.009 give |−0.002/0.02| = 0.1, which is 10%.
		If (Abs(dion) > 1.0E-310) Then Diff = Abs((Anionsum - Cationsum) / (Anionsum + Cationsum))
		Diff = Diff * 100
		If Detout = 0 Then
			WriteLine(6, "Percent difference= ", Diff)
			If Lastime = "y" And Icoralk = 1 Then
				WriteLine(6, "Non-carbonate alkalinity= ", Noncrb)
			End If
			If Lastime = "y" Then
				WriteLine(6, "Equilibrium ionic strength(m)= ", xmu)
			Else
				WriteLine(6, "Provisional ionic strength(m)= ", xmu)
			End If
		End If
		If Lastime = "y" Then
			For raux = 1 To Countess
				If Coname(raux) = "Ionic strength" Then
					Sweepvalue(raux) = xmu
				End If
			Next raux
		End If
		' iadxx(330) sets Iadx. pH is Systemph when Chargeoption is set, and otherwise the
		' negative log activity in Gx, so Gx = -7.2 gives a pH of 7.2.
		If Tal1(1) = 330 And Lastime = "y" Then
			ord330 = 330
			iadxx(ord330)
			If Chargeoption = True Then
				If Detout = 0 Then
					WriteLine(6, "Equilibrium pH= ", Systemph)
				End If
				phat = Systemph
			Else
				If Detout = 0 Then
					WriteLine(6, "Equilibrium pH= ", -Gx(Iadx))
				End If
				phat = -Gx(Iadx)
			End If
		ElseIf Tal1(1) = 330 Then  ' calculate pH anyway (for sweeps)
			ord330 = 330
			iadxx(ord330)
			If Chargeoption = True Then
				If Detout = 0 Then
					WriteLine(6, "Provisional pH= ", Systemph)
				End If
				phat = Systemph
			Else
				If Detout = 0 Then
					WriteLine(6, "Provisional pH= ", -Gx(Iadx))
				End If
				phat = -Gx(Iadx)
			End If
		End If
		If Tal1(1) = 330 Then
			For raux = 1 To Countess
				If Coname(raux) = "pH" Then
					Sweepvalue(raux) = phat
				End If
			Next raux
		End If
		If Tal1(2) = 1 And Lastime = "y" Then
			ord330 = 1
			iadxx(ord330)
			' Eh is derived from pe by scaling it with Tempk.
			ch = -Gx(Iadx) * Tempk * 1000 / 5040.24
			If Detout = 0 Then
				WriteLine(6, "Equilibrium pe= ", -Gx(Iadx), "  or Eh= ", ch)
			End If
			'sweep  to store values
			For raux = 1 To Countess
				If Coname(raux) = "pe" Then
					Sweepvalue(raux) = -Gx(Iadx)
				ElseIf Coname(raux) = "Eh" Then
					Sweepvalue(raux) = ch
				End If
			Next raux
		ElseIf Tal1(2) = 1 Then
			ord330 = 1
			iadxx(ord330)
			ch = -Gx(Iadx) * Tempk * 1000 / 5040.24
			If Detout = 0 Then
				WriteLine(6, "Provisional pe= ", -Gx(Iadx), " or Eh= ", ch)
			End If
			For raux = 1 To Countess
				If Coname(raux) = "pe" Then
					Sweepvalue(raux) = -Gx(Iadx)
				ElseIf Coname(raux) = "Eh" Then
					Sweepvalue(raux) = ch
				End If
			Next raux
		End If
		If Detout = 0 Then
			WriteLine(6, "----------------------------------")
		End If
		' The adsorption report runs after the charge balance, and only in these Idom and SC_Iads
		' cases.
		If (SC_Iads(1) > 1 Or Idom = 5 Or Idom = 6) Then
			Call SC_adsprnt()
		End If
	End Sub
	
	''' <summary>
	''' Inside this module, calls to Log10 reach this function rather than System.Math.Log10. It
	''' returns 0 for zero or negative input, and for example 1000 gives about 3.
	''' </summary>
	Public Function Log10(ByRef X As Double) As Double
		Dim Y As Double
		'  This function returns y the decimal logarithm of x
		Log10 = 0
		If X <= 0 Then Exit Function
		Y = System.Math.Log(X) / System.Math.Log(10)
		Log10 = Y
	End Function
	
	Public Sub SHM_wssr9()
	End Sub
	
	Public Sub ChargeBalance()
		Dim Sum As Double
		Dim iph As Short
		Dim lmax As Integer
		Dim topsum As Short
		Dim mcation As Single
		Cationsum = 0
		Anionsum = 0
		mDissCationsum = 0
		mDissAnionsum = 0
		topsum = Nn(1) + Nn(2)
		lmax = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		For iph = 1 To topsum
			mcation = Spcz(iph)
			' Leaves out names whose first character has code 61 ("="), the listed ID ranges, and
			' names ending in "D" or "D(s)".
			If Not (AscW(Namn(iph)) = 61) Then
				If Not ((Idy(iph) > 8110000 And Idy(iph) < 8599999) Or (Idy(iph) > 13010000 And Idy(iph) < 13599999)) Then
					If Not ((Idy(iph) >= 1301) And (Idy(iph) <= 1359)) Then
						If Not ((Right(Namn(iph), 1) = "D" Or Right(Namn(iph), 4) = "D(s)")) Then
							If Not ((Idy(iph) >= 1210 And Idy(iph) < 1299 Or Idy(iph) = 1201 Or (Idy(iph) >= 12000000 And Idy(iph) <= 12999999))) Then
								If Not ((Idy(iph) = 1399 Or (Idy(iph) > 13990000 And Idy(iph) < 13999999))) Then
									If mcation > 0 Then
										Cationsum = Cationsum + mcation * C(iph)
									Else
										Anionsum = Anionsum - mcation * C(iph)
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		Next 
		' Diff is the relative imbalance in percent, and it stays 0 when both sums are zero.
		Diff = 0
		Sum = Cationsum + Anionsum
		If (Abs(Sum) > 1.0E-310) Then Diff = Abs((Anionsum - Cationsum) / (Anionsum + Cationsum))
		Diff = Diff * 100
	End Sub
End Module

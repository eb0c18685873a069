' Solves a chemical speciation problem by damped Newton iteration. solve computes each row's
' concentration from its log K plus stoichiometry times component log activities, sums these into
' component totals, and passes the residuals mResid and the Jacobian Z to simq; newx then
' subtracts simq's solution from the free concentrations X. SC_adsorb1 turns the potential
' components into plane potentials and charge totals, and SC_adsorb2 then adds their electrostatic
' terms to mResid and Z. chargeoptimize shifts the id-330 log K to balance charge. Module fields
' carry surface state between these calls, and a failed pass restarts from a snapshot with a
' shorter step.
Option Strict Off
Option Explicit On

Module modSolve
	''' <summary>
	''' Thermal voltage RT/F in volts, set by SC_adsorb1 from Tempk; about 0.0257 at 298.15 K.
	''' </summary>
	Private mLambda As Double
	''' <summary>
	''' 1/(2*mLambda), the factor that scales a potential inside sinh and cosh in the diffuse-layer
	''' terms; about 19.5 per volt at 298.15 K.
	''' </summary>
	Private mW As Double
	''' <summary>
	''' Outer step damping. solve starts it at 1 and multiplies it by 0.9 on each restart, twice for
	''' the forced Idom 5 restart; after three plain restarts newx moves X by 0.729 of its usual
	''' step.
	''' </summary>
	Private mYfacex As Double
	''' <summary>
	''' Inner step factor, chosen by newx every iteration from the model options and the iteration
	''' counts.
	''' </summary>
	Private mYfact As Double
	''' <summary>
	''' Latched once newx has seen the worst residual excess grow over two iterations; cleared at
	''' iteration 1.
	''' </summary>
	Private mYfactkoll As Boolean
	''' <summary>
	''' Log K values corrected by DL_GainesThomasK, one per row; solve sizes it to Nn(1)+Nn(2) and
	''' inite erases it.
	''' </summary>
	Private mGka() As Double
	''' <summary>
	''' Component residuals (computed total minus T) built by solve; simq overwrites them in place
	''' with the Newton step that newx subtracts.
	''' </summary>
	Private mResid() As Double
	''' <summary>
	''' Per surface, SC_Ssa*SC_Solcon/96487 converts a charge density in C/m2 to moles of charge per
	''' litre; 600 m2/g at 1 g/L gives about 0.00622.
	''' </summary>
	Private mCnvft(7) As Double
	''' <summary>
	''' Per surface 1 to 7, the component row whose log activity gives the 0-plane potential; slot 0
	''' is not used.
	''' </summary>
	Private mM0(7) As Integer
	''' <summary>
	''' Component row of the b-plane potential, set only for model codes 3 and 6.
	''' </summary>
	Private mM1(7) As Integer
	''' <summary>
	''' Component row of the d-plane potential, set for model codes 3, 5 and 6 and for the SHM
	''' surfaces 6 and 7.
	''' </summary>
	Private mM2(7) As Integer
	''' <summary>
	''' Potentials of the 0, b and d planes in volts (this field and the next two), each -psifact
	''' times Gx of its component.
	''' </summary>
	Private mPsi0(7) As Double
	Private mPsib(7) As Double
	Private mPsid(7) As Double
	''' <summary>
	''' Potential from the interior permanent charge, mLambda*arcsinh(mRop/(2*Xmu)); only used with
	''' DL_PermanentInt.
	''' </summary>
	Private mPsip(7) As Double
	''' <summary>
	''' Interior permanent charge: minus T of the DL_M40 component, divided by DL_IntWaterRatio.
	''' </summary>
	Private mRop(7) As Double
	''' <summary>
	''' Factor on the diffuse-layer charge of curved particles; 1 for planes, otherwise set by
	''' SC_shapecorrection.
	''' </summary>
	Private mShapecorr(7) As Double
	''' <summary>
	''' Charge densities in C/m2 of the 0, b and d planes and of the diffuse layer (this field and
	''' the next three).
	''' </summary>
	Private mSig0(7) As Double
	Private mSigb(7) As Double
	Private mSigd(7) As Double
	Private mSigddl(7) As Double
	''' <summary>
	''' Plus or minus 1 multiplier on mSigfix. solve resets it to 1 at each outer pass and flips it
	''' to -1 once when mPsi0 falls below mPsip.
	''' </summary>
	Private mSign(7) As Short
	''' <summary>
	''' Share of the permanent charge carried by the diffuse layer, in C/m2.
	''' </summary>
	Private mSigfix(7) As Double
	''' <summary>
	''' Permanent charge density not covered by mSigfix; SC_Particlecharge adds it to the
	''' diffuse-layer counter-charge.
	''' </summary>
	Private mSigrest(7) As Double
	''' <summary>
	''' Donnan water ratios of surfaces 6 and 7: column 1 is computed from SC_Solcon, column 2 from
	''' the solid part SC_Solcon2.
	''' </summary>
	Private mWaterratio(9, 2) As Double

	''' <summary>
	''' True once a problem or sweep point of the run has begun and its row of the sweep table is
	''' still to be written.
	''' </summary>
	Public PH_sweep As Boolean

	''' <summary>
	''' Writes the pending row of file 25, the sweep values and the error message of the problem or
	''' sweep point before, then clears them for the next.
	''' </summary>
	Sub WriteSweepRow()
		Dim i As Integer
		If Not PH_sweep Then Exit Sub
		For i = 1 To Countess
			Write(25, Sweepvalue(i))
			Sweepvalue(i) = 0.0#
		Next i
		Write(25, Ermsg)
		Print(25, vbCrLf)
		' Resetting to "no" means the next row reports no error unless Ermsg is set again.
		Ermsg = "no"
	End Sub

	''' <summary>
	''' Iterates until every component residual is within tolerance, or leaves through Erreur with
	''' Ierr set. Each outer Do pass starts from the snapshot taken on entry. A restart (newton
	''' True) is allowed while nromco is below 4 or 8, depending on the failure, and only when Idom
	''' &gt; 1.
	''' </summary>
	Sub solve()
		Dim Bigb As Boolean
		Dim l, nromteer, nromte As Integer
		Dim test As String
		Dim nromco As Short
		Dim anjd As Double
		Dim newton As Boolean
		Dim g1 As Double
		Dim anion As String
		Dim phionef As Boolean
		Dim cjoker As String
		Dim savC() As Double
		Dim dz As Single
		Dim det(8) As Double
		Dim savGc(), savGk1(), savGk(), savGx() As Double
		Dim posit As String
		Dim i, ig, jjj, lll As Integer
		Dim kontroll() As Boolean
		Dim ii As Integer
		Dim la(100) As Integer
		Dim chargesweep1 As String
		Dim impfound, k, j, jj, icoor As Integer
		Dim test_idx() As String
		Dim nnB As Integer
		Dim noco As Short
		Dim noobs As Integer
		Dim test_id() As Double
		Dim summa(9) As Double
		Dim tjoker2(9) As Double
		Dim ydz(), savT() As Double
		Dim tjoker3, tjoker1, denom As Double
		Dim savX() As Double

		' Indexed by Iter, which reaches at most Itmax+1 before the Itmax check stops the run.
		ReDim test_id(Itmax + 1)
		ReDim test_idx(Itmax + 1)
		' nnB counts the rows whose concentration C this routine computes from log K.
		nnB = Nn(1) + Nn(2)
		ReDim mGka(nnB)
		ReDim savC(nnB), savGc(nnB), savGk(nnB), savGk1(nnB)
		ReDim kontroll(nnB)

		If Idom = 6 Then
			ReDim Iso_adsconc(nnB)
			For i = 1 To nnB
				If Idy(i) >= 13410000 And Idy(i) <= 13599999 Then kontroll(i) = True
			Next i
		End If
		' Number of components solved for: Nnn minus groups 3 and 4. The matrix, residual and step
		' arrays all have this size.
		noobs = Nnn - Nn(3) - Nn(4)
		If noobs < 1 Then
			Ierr = 12
			Call Erreur()
			Exit Sub
		End If
		' The starting values are saved so that each restart begins from the same point, not from
		' the state that failed.
		ReDim savX(noobs), savGx(noobs), savT(noobs)
		For i = 1 To nnB
			savGc(i) = Gc(i)
			savGk(i) = Gk(i)
			savGk1(i) = Gk1(i)
			savC(i) = C(i)
		Next i
		For i = 1 To noobs
			savGx(i) = Gx(i)
			savX(i) = X(i)
			savT(i) = T(i)
		Next i
		mYfacex = 1.0#
L0:
		Do
			If newton Then
				For i = 1 To nnB
					Gc(i) = savGc(i)
					C(i) = savC(i)
					Gk(i) = savGk(i)
					Gk1(i) = savGk1(i)
				Next i
				For i = 1 To noobs
					T(i) = savT(i)
					X(i) = savX(i)
					Gx(i) = savGx(i)
				Next i
				' Only from the first restart on does a run-time error jump to L4, which either
				' starts another restart or gives up.
				On Error GoTo L4
				Call ChargeBalance()
				mYfacex = mYfacex * 0.9
				Iter = 0
				l = 0
				nromteer = 0
				' nromco counts restarts and limits them: below 4 for overflow and lost
				' components, below 8 for singular matrices, run-time errors and the Idom 5 check.
				nromco = nromco + 1
			End If
			If Iter = 0 Then nromte = 0
			phionef = False
			' cjoker is chargeoptimize's pass flag. Starting each pass at "n" makes the first
			' adjustment a fixed step rather than a secant step.
			cjoker = "n"
			For i = 1 To 7
				mSign(i) = 1
			Next i
			posit = "n"
			chargesweep1 = "n"
			' anion is passed to SC_adsorb1 as adspass. "n" makes it redo its component lookups
			' once in this pass and then set it to "y".
			anion = "n"
			' The header is written only on a fresh start, not after a restart.
			If Iter = 0 And chargesweep1 = "n" And newton = False Then
				If Detout = 0 Then
					WriteLine(6, "RESULTS:")
					WriteLine(6, "Parameters of the component most out of balance:")
					WriteLine(6, "Iter.", "Name", "Total mol", "Diff fxn", "Log activity", "Residual")
				End If
			End If
			nromte = nromte + 1
			Do
				' A free concentration that has collapsed to zero would break Log10 and the
				' divisions by X below, so the pass restarts or the run stops with error 10.
				For i = 1 To noobs
					' Once set, Bigb stays True for the rest of the call.
					If Tdissolved(i) = "t" Then Bigb = True
					If System.Math.Abs(X(i)) <= 1.0E-310 Then
						If nromco < 4 And Idom > 1 Then
							Converged = "n"
							newton = True
							GoTo L0
						Else
							If Detout = 0 Then WriteLine(6, "This was the component: ", Namn(i))
							Ierr = 10
							Call Erreur()
							Exit Sub
						End If
					End If
				Next i
				' Z is rebuilt from scratch every iteration, so it must be cleared before the sums
				' below add to it.
				Array.Clear(Z, 0, Z.Length)
				jjj = 1440000
				lll = 1499999
				' phionef was set in the previous iteration when charge balancing is on;
				' chargeoptimize then moves the id-330 log K before the rows are recomputed.
				If phionef Then
					If Idom <> 6 Then
						newton = False
						Call chargeoptimize(cjoker, l, nnB, nromco, newton)
						If newton And Idom > 1 Then GoTo L0
						GoTo 401
					ElseIf Idom = 6 And l >= 10 And Iter < 300 Or l >= 40 Then
						newton = False
						Call chargeoptimize(cjoker, l, nnB, nromco, newton)
						If newton And Idom > 1 Then GoTo L0
					End If
				End If
401:
				noco = 0
				For i = 1 To nnB
					' While charge balancing, the id-330 row is skipped because chargeoptimize has
					' already set its Gc and C.
					If Not phionef Or Idy(i) <> 330 Then
						If Idy(i) > 13980000 And Idy(i) < 13989999 Then
							If SHM_M1398 <> 0 Then
								Call iadyy(1398)
								If T(SHM_M1398) > C(Iady) Then Gk(i) = Gk(i) - (Spcz(i) - 1.0F) * Log10(T(SHM_M1398) - C(Iady))
							End If
						ElseIf Idy(i) > 13990000 And Idy(i) < 13999999 Then
							If SHM_M1399 <> 0 Then
								Call iadyy(1399)
								If T(SHM_M1399) > C(Iady) Then Gk(i) = Gk(i) - (Spcz(i) - 1.0F) * Log10(T(SHM_M1399) - C(Iady))
							End If
						End If
						' Rows whose names end in D or D(s) and whose id is above 1020 take a
						' diffuse-layer log K from DL_GainesThomasK. Isotherm surface rows take
						' theirs from Iso_CorrectlogK. All other rows start from Gk.
						If (Right(Namn(i), 1) = "D" Or Right(Namn(i), 4) = "D(s)") And Idy(i) > 1020 Then
							Call DL_GainesThomasK(i, g1, summa, tjoker2)
						ElseIf (Idy(i) > 13010000 And Idy(i) < 13599999) And (Isomodeltype = "Langmuir-Freundlich" Or Isomodeltype = "NICA" Or Isomodeltype = "Temkin" Or Idom = 6) Then
							'''' Surface complexation reactions
							If Idom = 6 Then
								' For Idom 6 the isotherm rows are put off until the last row, so
								' that Iso_CorrectlogK sees this iteration's concentrations of
								' every other row. la has room for 100 of them.
								noco = noco + 1
								la(noco) = i
								GoTo 889
							Else
								Call Iso_CorrectlogK(i, nnB, g1, det)
							End If
						Else
							g1 = Gk(i)
						End If
						' log C = log K + the sum of stoichiometry times component log activity.
						' For example, log K 2 with a = 1 and 2 on components with Gx -3 and -4
						' gives 2 - 3 - 8 = -9.
						For j = 1 To Jmax(i)
							g1 = g1 + a(i, Jpta(i, j)) * Gx(Jpta(i, j))
						Next j
						' Values below -200 are clamped so that 10^Gc stays representable; above
						' 200 the pass restarts or the run stops with error 9.
						If g1 < -200.0# Then Gc(i) = -200.0# Else Gc(i) = g1
						If Gc(i) > 200.0# Then
							Converged = "n"
							If nromco < 4 And Idom > 1 Then
								newton = True
								GoTo L0
							Else
								Ierr = 9
								Call Erreur()
								Exit Sub
							End If
						End If
						C(i) = 10.0# ^ Gc(i)
					End If
889:
					' Runs once, at the last row, for the deferred rows; each gets the same log K
					' sum, clamp and overflow check as above.
					If i = nnB And Idom = 6 Then
						For k = 1 To noco
							Call Iso_CorrectlogK(la(k), nnB, g1, det)
							For j = 1 To Jmax(la(k))
								g1 = g1 + a(la(k), Jpta(la(k), j)) * Gx(Jpta(la(k), j))
							Next j
							If g1 < -200.0# Then Gc(la(k)) = -200.0# Else Gc(la(k)) = g1
							If Gc(la(k)) > 200.0# Then
								Converged = "n"
								If nromco < 4 And Idom > 1 Then
									newton = True
									GoTo L0
								Else
									Ierr = 9
									Call Erreur()
									Exit Sub
								End If
							End If
							C(la(k)) = 10.0# ^ Gc(la(k))
						Next k
					End If
				Next i
				' For Idom 1 to 4, rows with ids 1440000 to 1499999 get their Gc and C from
				' GAU_composit instead.
				If Idom > 0 And Idom < 4.5 Then
					For ig = 1 To nnB
						If Idy(ig) >= jjj And Idy(ig) <= lll Then
							Call GAU_composit(ig, GAU_Gclig) '''' Gaussian DOM
							Gc(ig) = GAU_Gclig
							C(ig) = 10.0# ^ GAU_Gclig
						End If
					Next ig
				End If
				If Icoralk <> 0 And nromte = 1 Then Call alkcor()
				' Surface potentials and charge totals T are refreshed from this iteration's Gx
				' before the residuals are formed.
				If SC_Iads(1) > 1 Or SC_Iads(6) > 1 Then Call SC_adsorb1(anion, nnB, summa, tjoker2)
				ReDim mResid(noobs), ydz(noobs)
				' Each component's total is the sum of C*B over the rows that contain it. The same
				' loop fills Z(k, m) with the sum of a*C*B/X(m), which is the derivative of that
				' total by X(m), since C grows as X(m)^a.
				For k = 1 To noobs
					g1 = 0.0#
					' Components marked "y" or "t" use the dissolved-only row lists Imaxdiss,
					' Iptadiss and Jmaxdiss.
					If Tdissolved(k) = "y" Or Tdissolved(k) = "t" Then
						For ii = 1 To Imaxdiss(k)
							icoor = Iptadiss(k, ii)
							tjoker1 = C(icoor) * B(icoor, k)
							For jj = 1 To Jmaxdiss(icoor)
								Z(k, Jptadiss(icoor, jj)) = Z(k, Jptadiss(icoor, jj)) + a(icoor, Jptadiss(icoor, jj)) * tjoker1 / X(Jptadiss(icoor, jj))
							Next jj
							g1 = g1 + tjoker1
						Next ii
					Else
						For ii = 1 To Imax(k)
							icoor = Ipta(k, ii)
							tjoker1 = C(icoor) * B(icoor, k)
							For jj = 1 To Jmax(icoor)
								Z(k, Jpta(icoor, jj)) = Z(k, Jpta(icoor, jj)) + a(icoor, Jpta(icoor, jj)) * tjoker1 / X(Jpta(icoor, jj))
							Next jj
							g1 = g1 + tjoker1
						Next ii
					End If
					' The residual is the computed total minus the required total; newx subtracts
					' the step, so a surplus lowers X.
					mResid(k) = g1 - T(k)
				Next k
				' The electrostatic terms go into mResid and Z after the chemical sums, and before
				' the convergence test and simq.
				If SC_Numads > 0.5 Or Idom = 5 Then Call SC_adsorb2()
				Converged = "y"
				If Chargeoption = True And SkipChargeopt = False Then
					' phionef makes the next iteration call chargeoptimize.
					phionef = True
					Call ChargeBalance()
				End If
				' In a charge-balanced run, Diff must fall to 1e-5 before the run counts as
				' converged.
				dz = 0.00001
				For k = 1 To noobs
					' The scale for the relative test is the larger of |T(k)| and the largest
					' single |B*C| term. For example, T 1e-3, largest term 2e-3 and residual 1e-7
					' give 5e-5, which is under the 1e-4 limit.
					denom = System.Math.Abs(T(k))
					For i = 1 To 7
						If SC_Solcon(i) > 1.0E-310 Then
							' The d-plane component of a model 3, 5 or 6 surface is scaled by
							' |T(k)|, floored at 1e-10, instead of by its row terms.
							If k = mM2(i) Then
								If (SC_Iads(i) = 3 Or SC_Iads(i) = 6 Or SC_Iads(i) = 5) Then
									If denom < 0.0000000001 Then denom = 0.0000000001
									GoTo 550
								End If
							End If
						End If
					Next i
					For j = 1 To Imax(k)
						icoor = Ipta(k, j)
						tjoker3 = System.Math.Abs(B(icoor, k) * C(icoor))
						If tjoker3 >= denom Then denom = tjoker3
					Next j
550:
					' A component with no scale skips the test and keeps a zero tolerance.
					If denom > 1.0E-310 Then
						ydz(k) = System.Math.Abs(mResid(k)) / denom
						' Idom 6 and Bigb runs cannot converge before Iter 7.
						If (Idom = 6 Or Bigb) And Iter <= 6 Then Converged = "n"
						If (Not Chargeoption) Or SkipChargeopt Then
							If ydz(k) > 0.0001F Or Iter <= 2 Then Converged = "n"
						Else
							'''' sweeping relative change from dz to original criteria
							If Diff > dz Then
								Converged = "n"
								If ydz(k) > 0.0001F Then phionef = False
							ElseIf Iter <= 2 Then
								Converged = "n"
							Else
								Chargeoptimized = True
							End If
						End If
						' From here on ydz holds the absolute tolerance, 1e-4 of the scale, which
						' the search below compares with |mResid|.
						ydz(k) = 0.0001F * denom
					End If
				Next k

				If Converged = "y" Then
					' Idom 5 is not accepted before Iter 7. It restarts instead, with mYfacex cut
					' here and again at the restart, while nromco is under 8.
					If Idom = 5 And Iter < 7 And nromco < 8 Then
						newton = True
						mYfacex = mYfacex * 0.9
						GoTo L0
					End If
					If posit = "y" Then
						Isopt = 0
						posit = "n"
						nromteer = 0
					Else
						' With permanent interior charge, a surface whose mPsi0 is below mPsip has
						' the sign of mSigfix flipped and iterates on. mSign is reset only at an
						' outer pass, so each surface flips at most once per pass.
						If DL_PermanentInt = True Then
							For k = 1 To 7
								If mPsi0(k) < mPsip(k) And mSign(k) = 1 Then
									mSign(k) = -1
									Converged = "n"
								End If
							Next k
						End If
					End If
					If (Not posit = "y") And Not (Converged = "n") Then Exit Sub
				End If
				Iter = Iter + 1
				l = l + 1
				' Refresh repaints the counter because this loop does not return to the message
				' loop.
				frmMain.DefInstance.txtIter.Text = Str(Iter)
				frmMain.DefInstance.txtIter.Refresh()
				impfound = 0
				' impfound ends as the highest-numbered component over its tolerance, and anjd as
				' its excess; test_id keeps that excess per iteration for newx.
				For k = 1 To noobs
					If System.Math.Abs(mResid(k)) - ydz(k) > 0.0# Then
						impfound = k
						anjd = System.Math.Abs(mResid(k)) - ydz(k)
						test_id(Iter) = anjd
					End If
				Next k
				If impfound > 0 Then
					Call iadyy(Idx(impfound))
					i = Iady
					If Detout = 0 Then WriteLine(6, Iter - 1, Namn(i), T(impfound), mResid(impfound), Gx(impfound), anjd)
					test_idx(Iter) = Namn(i)
					' After iteration 10, test is "y" when the reported component differs from the
					' one reported in the previous iteration.
					If Iter > 10 Then
						If test_idx(Iter) <> test_idx(Iter - 1) Then test = "y" Else test = "n"
					End If
				End If
				If Iter > Itmax Then
					Ierr = 13
					Call Erreur()
					Exit Sub
				End If
				' On return mResid holds the Newton step. A singular matrix sets Ierr, which
				' restarts the pass while nromco is under 8 and Idom > 1.
				Call simq(nromco)
				If Ierr <> 0 And nromco < 8 And Idom > 1 Then
					Ierr = 0
					Converged = "n"
					newton = True
					GoTo L0
				End If
				If Ierr <> 0 Then
					Call Erreur() '''' reaction quotient approaches zero
					Exit Sub
				End If
				' l is passed so that newx can vary the step with the number of iterations since
				' the last charge adjustment.
				Call newx(l, test, test_id)
				Call actvty()
				nromteer = nromteer + 1
			Loop
' Reached only through the run-time error handler, because the inner loop leaves only by GoTo or
' Exit Sub.
L4:
			If Not (nromco < 8 And Idom > 1) Then Exit Do
			newton = True
		Loop

	End Sub


	''' <summary>
	''' Solves Z*d = mResid by Gaussian elimination with row pivoting, leaving d in mResid and Z in
	''' upper-triangular form; a zero pivot column sets Ierr 9 and returns. Example: Z [[1,2],[3,4]]
	''' with mResid [5,6] swaps the rows, eliminates with factor 1/3 to leave 2/3 and 3, then
	''' back-substitutes to d = [-4, 4.5].
	''' </summary>
	Sub simq(ByRef notries As Short)
		Dim coe, con As Double
		Dim i, ij, il, it1, j, jc, k, m2, nm2 As Integer
		m2 = Nnn - Nn(3) - Nn(4)
		' A single equation needs no elimination.
		If m2 = 1 Then
			mResid(1) = mResid(1) / Z(1, 1)
			Exit Sub
		End If
		nm2 = m2 - 1
		'forward solution
		For k = 1 To nm2
			con = 0
			jc = 0
			' The pivot is the first row from k down with the largest |Z(i,k)|; jc stays 0 only
			' when that whole column is zero.
			For i = k To m2
				If Not System.Math.Abs(Z(i, k)) <= con Then
					jc = i
					con = System.Math.Abs(Z(i, k))
				End If
			Next i
			If jc = 0 Then
				If notries < 8 And Idom > 1 Then Ierr = 9 : Exit Sub
				If jc = 0 Then 'is a column of zeros; matrix is singular
					Ierr = 9
					Exit Sub
				End If
			End If
			' Swapping from column k on is enough, because earlier columns of both rows are
			' already eliminated.
			If Not jc = k Then
				con = mResid(k)
				mResid(k) = mResid(jc)
				mResid(jc) = con
				For i = k To m2
					con = Z(k, i)
					Z(k, i) = Z(jc, i)
					Z(jc, i) = con
				Next i
			End If
			it1 = k + 1
			For i = it1 To m2
				' Rows that are already zero in column k are skipped.
				If Not Z(i, k) = 0.0# Then
					coe = Z(i, k) / Z(k, k)
					mResid(i) = mResid(i) - coe * mResid(k)
					For j = k To m2
						Z(i, j) = Z(i, j) - coe * Z(k, j)
					Next j
				End If
			Next i
		Next k
		' back substitution loop
		mResid(m2) = mResid(m2) / Z(m2, m2)
		nm2 = m2 - 1
		' Back substitution runs from the last row upward, each unknown using the ones below it.
		For ij = 1 To nm2
			i = m2 - ij
			il = i + 1
			For j = il To m2
				mResid(i) = mResid(i) - mResid(j) * Z(i, j)
			Next j
			mResid(i) = mResid(i) / Z(i, i)
		Next ij
	End Sub

	''' <summary>
	''' Turns the potential components' log activities into plane potentials and charge densities
	''' for surfaces 1 to 7, and writes the matching charge totals into T. It also sets the
	''' counter-ion totals of the diffuse layers and the humic surfaces. When adspass is not "y" it
	''' first looks up the component rows by id and computes psifact, mLambda and mW. psifact is
	''' Static, so a lookup call must precede the others.
	''' </summary>
	Sub SC_adsorb1(ByRef adspass As String, ByRef nc As Integer, ByRef sumnegcharge() As Double, ByRef sumposcharge() As Double)
		Static psifact As Double
		Dim cap As Double
		Dim i, iii As Integer
		Dim plaa, plaa2 As Integer
		Dim Qd As Double
		Dim value As Double
		Dim welam As Integer

		' At Iter 0 the row tables are cleared, so rows found for an earlier problem are not
		' reused.
		If Iter = 0 Then
			Array.Clear(DL_M40, 0, DL_M40.Length)
			Array.Clear(DL_M998, 0, DL_M998.Length)
			Array.Clear(DL_M999, 0, DL_M999.Length)
		End If
		If Not adspass = "y" Then
			' ln10*RT/F converts a log10 activity to volts. At 298.15 K it is about 0.0592, so Gx
			' = -1 gives psi = 0.0592 V.
			psifact = Math.Log(10.0#) * 8.314000129699707# * Tempk / 96487.0#
			mLambda = 8.314F * Tempk / 96487.0F
			mW = 1.0# / (2.0# * mLambda)
			' Only "n" is turned into "y"; any other value repeats the lookups on every call.
			If adspass = "n" Then adspass = "y"
			For i = 1 To 5 '9/92
				If SC_Solcon(i) > 1.0E-310 Or SC_Iads(i) = 99 Then
					mCnvft(i) = SC_Ssa(i) * SC_Solcon(i) / 96487.0#
					If DL_PermanentSurf = True Or DL_PermanentInt = True Then
						If DL_PermanentSurf = True Then
							' Ids step by 10 per surface, 817 for surface 1, 827 for surface 2 and
							' so on. iadxx leaves the component row in Iadx, and 0 means it was
							' not found.
							welam = 817 + (i - 1) * 10
							iadxx(welam)
							DL_M40(i) = Iadx
						ElseIf DL_PermanentInt = True Then
							welam = 818 + (i - 1) * 10
							iadxx(welam)
							DL_M40(i) = Iadx
						End If
						If DL_M40(i) = 0 Then
							mSigfix(i) = 0.0#
						ElseIf Not SC_Iads(i) = 99 And DL_PermanentSurf = True Then
							' Permanent charge as a density: T*96487/(SC_Solcon*SC_Ssa) in C/m2.
							mSigfix(i) = T(DL_M40(i)) * 96487.0# / (SC_Solcon(i) * SC_Ssa(i)) ''' 11/21/01
						ElseIf Not SC_Iads(i) = 99 And DL_PermanentInt = True Then
							mRop(i) = -T(DL_M40(i)) / DL_IntWaterRatio(i) ''' 11/21/01
						ElseIf SC_Iads(i) = 99 Then
							' For a fixed-charge-only surface, the counter-ion total equals the
							' permanent charge.
							welam = 998 + (i - 1) * 2
							iadxx(welam)
							DL_M998(i) = Iadx
							T(DL_M998(i)) = T(DL_M40(i))
							sumnegcharge(i) = T(DL_M40(i))
						End If
					End If
					' Ids 813, 814 and 815, plus 10 per surface, are the 0-, b- and d-plane
					' components.
					welam = 813 + (i - 1) * 10
					iadxx(welam)
					mM0(i) = Iadx
					If DL_Diffuse = True Then
						If Not SC_Iads(i) = 99 Then
							If DL_Counterionvalue(i) <> 0 Then
								welam = 998 + (i - 1) * 2
								iadxx(welam)
								DL_M998(i) = Iadx
							End If
							If DL_Counterionvalue(i) <> 0 Then
								welam = 999 + (i - 1) * 2
								iadxx(welam)
								DL_M999(i) = Iadx
							End If
						End If
					End If
					If SC_Iads(i) = 3 Or SC_Iads(i) = 6 Then
						welam = 814 + (i - 1) * 10
						iadxx(welam)
						mM1(i) = Iadx
						welam = 815 + (i - 1) * 10
						iadxx(welam)
						mM2(i) = Iadx
					End If
					If SC_Iads(i) = 5 Then
						welam = 815 + (i - 1) * 10
						iadxx(welam)
						mM2(i) = Iadx
					End If
					' Model codes 8 and 9 give the reference rows the charges SC_Ref1charge and
					' SC_Ref2charge. These are the rows of id 812, and of id 816 or else 811.
					If SC_Iabq(i) = 8 Or SC_Iabq(i) = 9 Then
						welam = 812 + (i - 1) * 10
						iadyy(welam)
						plaa = Iady
						welam = 816 + (i - 1) * 10
						iadyy(welam)
						plaa2 = Iady
						If Iady = 0 Then
							welam = 811 + (i - 1) * 10
							iadyy(welam)
						End If
						plaa2 = Iady
						Spcz(plaa) = SC_Ref1charge(i)
						If plaa2 <> 0 Then Spcz(plaa2) = SC_Ref2charge(i)
					End If
				End If
			Next i
			' With solids present (SC_Solcon2 > 0), the counter-ion rows found first move to slots
			' 8 and 9, and slots 6 and 7 take the rows of ids 1012 to 1015.
			If NICA_FAxist Or SHM_FAxist Then
				If DL_Counterionvalue(6) = 1 Then
					welam = 1008
					iadxx(welam)
					DL_M998(6) = Iadx
					If SHM_FAxist Then
						welam = 1009
						iadxx(welam)
						DL_M999(6) = Iadx
					End If
					If SC_Solcon2(6) > 0.0# Then ''' 5/99
						DL_M998(8) = DL_M998(6) ''' 5/99
						welam = 1012
						iadxx(welam)
						DL_M998(6) = Iadx
						If SHM_FAxist Then
							DL_M999(8) = DL_M999(6) ''' 5/99
							welam = 1013
							iadxx(welam)
							DL_M999(6) = Iadx
						End If
					End If
				End If
			End If
			If NICA_HAxist Or SHM_HAxist Then
				If DL_Counterionvalue(7) = 1 Then
					welam = 1010
					iadxx(welam)
					DL_M998(7) = Iadx
					If SHM_HAxist Then
						welam = 1011
						iadxx(welam)
						DL_M999(7) = Iadx
					End If
					If SC_Solcon2(7) > 0.0# Then ''' 5/99
						DL_M998(9) = DL_M998(7) ''' 5/99
						welam = 1014
						iadxx(welam)
						DL_M998(7) = Iadx
						If SHM_HAxist Then
							DL_M999(9) = DL_M999(7) ''' 5/99
							welam = 1015
							iadxx(welam)
							DL_M999(7) = Iadx
						End If
					End If
				End If
			End If
			' SHM surfaces use ids 1103/1105 and 1203/1205 for their 0- and d-plane components.
			' solve and SHM_Gelcharge read SHM_M1398 and SHM_M1399.
			If SHM_FAxist Then
				mCnvft(6) = SC_Ssa(6) * SC_Solcon(6) / 96487.0#
				welam = 1103
				iadxx(welam)
				mM0(6) = Iadx
				welam = 1105
				iadxx(welam)
				mM2(6) = Iadx
				welam = 1398
				iadxx(welam)
				SHM_M1398 = Iadx
			End If
			If SHM_HAxist Then
				mCnvft(7) = SC_Ssa(7) * SC_Solcon(7) / 96487.0#
				welam = 1203
				iadxx(welam)
				mM0(7) = Iadx
				welam = 1205
				iadxx(welam)
				mM2(7) = Iadx
				welam = 1399
				iadxx(welam)
				SHM_M1399 = Iadx
			End If
		End If

		' For surfaces 1 to 5 with solids, potentials come from Gx and charges from the model
		' code; T of each plane component is its charge density times mCnvft.
		For i = 1 To 5 '9/92
			If SC_Solcon(i) > 1.0E-310 Then
				mPsi0(i) = -psifact * Gx(mM0(i))
				If SC_Iads(i) = 3 Or SC_Iads(i) = 6 Then
					mPsib(i) = -psifact * Gx(mM1(i))
					mPsid(i) = -psifact * Gx(mM2(i))
				End If
				If SC_Iads(i) = 5 Then mPsid(i) = -psifact * Gx(mM2(i))
				If DL_PermanentInt = True And Not SC_Iads(i) = 99 And Xmu > 0.0# Then
					' Interior potential and the diffuse-layer share of the permanent charge;
					' mSigrest keeps the rest of the permanent charge density.
					mPsip(i) = mLambda * arcsinh(mRop(i) / (2.0# * Xmu))
					mSigfix(i) = mSign(i) * SC_Eep * System.Math.Sqrt(1000.0# * Xmu * (cosh(2.0# * mW * mPsi0(i)) - cosh(2.0# * mW * mPsip(i))) + -1000.0# * mRop(i) / 2.0# * 2.0# * mW * (mPsi0(i) - mPsip(i)))
					mSigrest(i) = T(DL_M40(i)) * 96487.0# / (SC_Solcon(i) * SC_Ssa(i)) - mSigfix(i)
				End If
				Call SC_shapecorrection(i)
				If SC_Iads(i) = 2 Then
					mSig0(i) = mPsi0(i) * SC_Cap1(i)
					T(mM0(i)) = mSig0(i) * mCnvft(i)
				ElseIf SC_Iads(i) = 3 Then
					mSig0(i) = SC_Cap1(i) * (mPsi0(i) - mPsib(i))
					mSigd(i) = SC_Cap2(i) * (mPsid(i) - mPsib(i))
					mSigb(i) = -mSig0(i) - mSigd(i)
					T(mM0(i)) = mSig0(i) * mCnvft(i)
					T(mM2(i)) = mSigd(i) * mCnvft(i)
					T(mM1(i)) = -T(mM0(i)) - T(mM2(i))
				ElseIf SC_Iads(i) = 4 Then
					mSig0(i) = mShapecorr(i) * SC_Ee * System.Math.Sqrt(Xmu) * sinh(mW * mPsi0(i))
					mSigddl(i) = -mSig0(i)
					T(mM0(i)) = mSig0(i) * mCnvft(i)
					If DL_PermanentSurf Or DL_PermanentInt Then T(mM0(i)) = (mSig0(i) + mSigfix(i)) * mCnvft(i)
				ElseIf SC_Iads(i) = 5 Then
					' Code 5: a Stern capacitor between the 0 and d planes. mSigd is the mismatch
					' between the Stern charge and the diffuse charge, and it becomes the d-plane
					' total.
					mSig0(i) = (mPsi0(i) - mPsid(i)) * SC_Cap1(i)
					mSigddl(i) = (-SC_Ee * mShapecorr(i)) * System.Math.Sqrt(Xmu) * sinh(mW * mPsid(i))
					mSigd(i) = -mSig0(i) - mSigddl(i)
					welam = 812 + (i - 1) * 10
					iadxx(welam)
					plaa = Iadx
					welam = 816 + (i - 1) * 10
					iadxx(welam)
					plaa2 = Iadx
					If Iadx = 0 Then
						welam = 811 + (i - 1) * 10 '9/92 this appeared to be a bug
						iadxx(welam)
					End If
					plaa2 = Iadx
					' Since mCnvft*96487/(SC_Ssa*SC_Solcon) is 1, this equals mCnvft*mSig0 minus
					' SC_Ref1charge times the total of the reference row.
					If SC_Iabq(i) = 50 Or plaa2 = 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) - SC_Ref1charge(i) * 96487 * T(plaa) / (SC_Ssa(i) * SC_Solcon(i))) '''' one-pK basic Stern
					If SC_Iabq(i) <> 50 And plaa2 <> 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) - (96487.0# * (SC_Ref1charge(i) * T(plaa) + SC_Ref2charge(i) * T(plaa2))) / (SC_Ssa(i) * SC_Solcon(i))) '''' two-pK basic Stern
					If DL_PermanentSurf Or DL_PermanentInt Then
						If SC_Iabq(i) = 50 Or plaa2 = 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) + mSigfix(i) - SC_Ref1charge(i) * 96487 * T(plaa) / (SC_Ssa(i) * SC_Solcon(i))) '''' one-pK basic Stern
						If SC_Iabq(i) <> 50 And plaa2 <> 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) + mSigfix(i) - (96487.0# * (SC_Ref1charge(i) * T(plaa) + SC_Ref2charge(i) * T(plaa2))) / (SC_Ssa(i) * SC_Solcon(i))) '''' two-pK basic Stern
					End If
					T(mM2(i)) = mSigd(i) * mCnvft(i)
				ElseIf SC_Iads(i) = 6 Then
					mSig0(i) = SC_Cap1(i) * (mPsi0(i) - mPsib(i))
					mSigddl(i) = (-SC_Ee * mShapecorr(i)) * System.Math.Sqrt(Xmu) * sinh(mW * mPsid(i))
					Qd = SC_Cap2(i) * (mPsid(i) - mPsib(i))
					mSigd(i) = Qd - mSigddl(i)
					mSigb(i) = -mSig0(i) - Qd
					' A tiny b-plane charge is snapped to 0, and the b-plane total is then set to
					' exactly 0 below.
					If System.Math.Abs(mSigb(i)) < 0.0000000001 Then mSigb(i) = 0.0#
					welam = 812 + (i - 1) * 10
					iadxx(welam)
					plaa = Iadx
					welam = 816 + (i - 1) * 10
					iadxx(welam)
					plaa2 = Iadx
					If Iadx = 0 Then
						welam = 811 + (i - 1) * 10 '9/92 Bug fix
						iadxx(welam)
					End If
					plaa2 = Iadx
					If SC_Iabq(i) = 60 Or plaa2 = 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) - SC_Ref1charge(i) * 96487 * T(plaa) / (SC_Ssa(i) * SC_Solcon(i)))
					If SC_Iabq(i) <> 60 And plaa2 <> 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) - (96487.0# * (SC_Ref1charge(i) * T(plaa) + SC_Ref2charge(i) * T(plaa2))) / (SC_Ssa(i) * SC_Solcon(i)))
					If DL_PermanentSurf Or DL_PermanentInt Then
						If SC_Iabq(i) = 60 Or plaa2 = 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) + mSigfix(i) - SC_Ref1charge(i) * 96487 * T(plaa) / (SC_Ssa(i) * SC_Solcon(i)))
						If SC_Iabq(i) <> 60 And plaa2 <> 0 Then T(mM0(i)) = mCnvft(i) * (mSig0(i) + mSigfix(i) - (96487.0# * (SC_Ref1charge(i) * T(plaa) + SC_Ref2charge(i) * T(plaa2))) / (SC_Ssa(i) * SC_Solcon(i)))
					End If
					T(mM2(i)) = Qd * mCnvft(i)
					cap = mSig0(i) * mCnvft(i)
					T(mM1(i)) = -cap - T(mM2(i))
					If mSigb(i) = 0.0# Then T(mM1(i)) = 0.0#
				End If
			End If
		Next i
		For i = 6 To 7 '9/92
			' A humic substance without solids is skipped. Idom 6 handles these surfaces further
			' down instead.
			If SC_Solcon(i) <= 1.0E-310 Or Idom = 6 Then Continue For
			mPsi0(i) = -psifact * Gx(mM0(i))
			mPsid(i) = -psifact * Gx(mM2(i))
			Call SC_shapecorrection(i)
			mSig0(i) = (mPsi0(i) - mPsid(i)) * SC_Cap1(i)
			mSigddl(i) = (-SC_Ee * mShapecorr(i)) * System.Math.Sqrt(Xmu) * sinh(mW * mPsid(i))
			mSigd(i) = -mSig0(i) - mSigddl(i)
			T(mM0(i)) = mSig0(i) * mCnvft(i)
			T(mM2(i)) = mSigd(i) * mCnvft(i)
		Next i
		' Diffuse-layer sums for surfaces 1 to 7 come first; for Idom 6 the humic slots are
		' recounted below.
		Call SC_Particlecharge(sumnegcharge, sumposcharge)
		If Idom = 6 Then
			For i = 6 To 7
				' Each humic slot's negative charge is minus the summed charge of its bound rows.
				' Slots 6 and 8 take the 1341/1342 and 1343/1344 ranges, and slots 7 and 9 the
				' 1351/1352 and 1353/1354 ranges.
				If SC_Solcon(i) > 1.0E-16 Or SC_Solcon2(i) <> 0.0# Then
					sumnegcharge(i) = 0.0#
					sumnegcharge(i + 2) = 0.0#
					sumposcharge(i) = 0.0#
					sumposcharge(i + 2) = 0.0#
					For iii = 1 To nc
						If i = 6 Then
							If Idy(iii) > 13410000 And Idy(iii) < 13429999 _
									Or Idy(iii) = 1341 Or Idy(iii) = 1342 Then
								sumnegcharge(i) = sumnegcharge(i) - Spcz(iii) * C(iii)
							ElseIf Idy(iii) > 13430000 And Idy(iii) < 13449999 _
									Or Idy(iii) = 1343 Or Idy(iii) = 1344 Then
								sumnegcharge(8) = sumnegcharge(8) - Spcz(iii) * C(iii) '''' allow distinct humic and fulvic acid
							End If
						ElseIf i = 7 Then
							If Idy(iii) > 13510000 And Idy(iii) < 13529999 _
									Or Idy(iii) = 1351 Or Idy(iii) = 1352 Then
								sumnegcharge(i) = sumnegcharge(i) - Spcz(iii) * C(iii)
							ElseIf Idy(iii) > 13530000 And Idy(iii) < 13549999 _
									Or Idy(iii) = 1353 Or Idy(iii) = 1354 Then
								sumnegcharge(9) = sumnegcharge(9) - Spcz(iii) * C(iii) '''' allow distinct humic and fulvic acid
							End If
						End If
					Next iii
					' With a solid part the pair swaps, so slot i takes the 1343/1344 (or
					' 1353/1354) sum and slot i+2 takes the 1341/1342 (or 1351/1352) sum.
					If SC_Solcon2(i) > 0.0# Then
						value = sumnegcharge(i + 2)
						sumnegcharge(i + 2) = sumnegcharge(i)
						sumnegcharge(i) = value
						If DL_M998(i + 2) > 0 Then
							T(DL_M998(i + 2)) = sumnegcharge(i + 2)
							If T(DL_M998(i + 2)) = 0.0# Then T(DL_M998(i + 2)) = 1.0E-16
						End If
					End If
					If DL_M998(i) > 0 Then
						T(DL_M998(i)) = sumnegcharge(i)
						If T(DL_M998(i)) = 0.0# Then T(DL_M998(i)) = 1.0E-16
					End If
				End If
			Next i
		End If
		If Idom = 5 Then Call SHM_Gelcharge(nc)
	End Sub

	Function sinh(ByRef U5 As Double) As Double
		' Built from Math.Exp, so it overflows to infinity once |U5| passes about 709.
		sinh = (Math.Exp(U5) - Math.Exp(-U5)) / 2.0#
	End Function

	Function cosh(ByRef U5 As Double) As Double
		cosh = (Math.Exp(U5) + Math.Exp(-U5)) / 2.0#
	End Function

	''' <summary>
	''' Adds the electrostatic part of the Newton system for each surface with solids. For models 3
	''' and 6, the diffuse-layer charge goes into the d-plane residual. Each Jacobian term is the
	''' derivative of minus the total that SC_adsorb1 wrote into T, using d psi/d X = -mLambda/X;
	''' for code 2, T = SC_Cap1*psi0*mCnvft gives +SC_Cap1*mLambda/X*mCnvft on the diagonal.
	''' </summary>
	Sub SC_adsorb2()
		Dim i As Integer
		For i = 1 To 7
			If SC_Solcon(i) > 1.0E-310 Then
				If SC_Iads(i) = 3 Or SC_Iads(i) = 6 Then
					' Models 3 and 6 put only the Stern charge into T(mM2), so the Gouy-Chapman
					' charge of the diffuse layer is added to the residual here.
					mResid(mM2(i)) = mResid(mM2(i)) + (-SC_Ee * mShapecorr(i)) * System.Math.Sqrt(Xmu) * sinh(mW * mPsid(i)) * mCnvft(i)
				End If
			End If
		Next i
		For i = 1 To 7 '9/92
			If SC_Solcon(i) > 1.0E-310 Then
				If SC_Iads(i) = 2 Then
					Z(mM0(i), mM0(i)) = Z(mM0(i), mM0(i)) + SC_Cap1(i) * mLambda / X(mM0(i)) * mCnvft(i)
				ElseIf SC_Iads(i) = 5 Then '9/92 for constant-capacitance model, changed sign of Z(mM0(i), mM2(i))
					Z(mM0(i), mM0(i)) = Z(mM0(i), mM0(i)) + SC_Cap1(i) * mLambda / X(mM0(i)) * mCnvft(i)
					Z(mM0(i), mM2(i)) = Z(mM0(i), mM2(i)) - SC_Cap1(i) * mLambda / X(mM2(i)) * mCnvft(i)
					Z(mM2(i), mM0(i)) = Z(mM2(i), mM0(i)) - SC_Cap1(i) * mLambda / X(mM0(i)) * mCnvft(i)
					' The d-plane diagonal also carries the derivative of the diffuse charge,
					' mW*SC_Ee*sqrt(Xmu)*cosh(mW*psid).
					Z(mM2(i), mM2(i)) = Z(mM2(i), mM2(i)) + (SC_Cap1(i) + mW * SC_Ee * System.Math.Sqrt(Xmu) * cosh(mW * mPsid(i))) * mLambda / X(mM2(i)) * mCnvft(i)
				ElseIf SC_Iads(i) = 6 Then
					Z(mM0(i), mM0(i)) = Z(mM0(i), mM0(i)) + SC_Cap1(i) * mLambda / X(mM0(i)) * mCnvft(i)
					Z(mM1(i), mM2(i)) = Z(mM1(i), mM2(i)) - SC_Cap2(i) * mLambda / X(mM2(i)) * mCnvft(i)
					Z(mM2(i), mM1(i)) = Z(mM2(i), mM1(i)) - SC_Cap2(i) * mLambda / X(mM1(i)) * mCnvft(i)
					Z(mM2(i), mM2(i)) = Z(mM2(i), mM2(i)) + (SC_Cap2(i) + mW * SC_Ee * System.Math.Sqrt(Xmu) * cosh(mW * mPsid(i))) * mLambda / X(mM2(i)) * mCnvft(i)
					Z(mM0(i), mM1(i)) = Z(mM0(i), mM1(i)) - SC_Cap1(i) * mLambda / X(mM1(i)) * mCnvft(i)
					Z(mM1(i), mM0(i)) = Z(mM1(i), mM0(i)) - SC_Cap1(i) * mLambda / X(mM0(i)) * mCnvft(i)
					Z(mM1(i), mM1(i)) = Z(mM1(i), mM1(i)) + (SC_Cap1(i) + SC_Cap2(i)) * mLambda / X(mM1(i)) * mCnvft(i)
				ElseIf SC_Iads(i) = 3 Then
					Z(mM0(i), mM0(i)) = Z(mM0(i), mM0(i)) + SC_Cap1(i) * mLambda / X(mM0(i)) * mCnvft(i)
					Z(mM1(i), mM2(i)) = Z(mM1(i), mM2(i)) - SC_Cap2(i) * mLambda / X(mM2(i)) * mCnvft(i)
					Z(mM2(i), mM1(i)) = Z(mM2(i), mM1(i)) - SC_Cap2(i) * mLambda / X(mM1(i)) * mCnvft(i)
					Z(mM2(i), mM2(i)) = Z(mM2(i), mM2(i)) + (SC_Cap2(i) + mW * SC_Ee * System.Math.Sqrt(Xmu) * cosh(mW * mPsid(i))) * mLambda / X(mM2(i)) * mCnvft(i)
					Z(mM0(i), mM1(i)) = Z(mM0(i), mM1(i)) - SC_Cap1(i) * mLambda / X(mM1(i)) * mCnvft(i)
					Z(mM1(i), mM0(i)) = Z(mM1(i), mM0(i)) - SC_Cap1(i) * mLambda / X(mM0(i)) * mCnvft(i)
					Z(mM1(i), mM1(i)) = Z(mM1(i), mM1(i)) + (SC_Cap1(i) + SC_Cap2(i)) * mLambda / X(mM1(i)) * mCnvft(i)
				ElseIf SC_Iads(i) = 4 Then
					' Code 4 has only the 0 plane, with the Gouy-Chapman derivative.
					Z(mM0(i), mM0(i)) = Z(mM0(i), mM0(i)) + mW * SC_Ee * System.Math.Sqrt(Xmu) * cosh(mW * mPsi0(i)) * mLambda / X(mM0(i)) * mCnvft(i)
				End If
			End If
		Next i
	End Sub

	''' <summary>
	''' When Detout is 0, prints each active surface's model and electrostatic state to file 6. In
	''' every case it copies the potentials, in millivolts, into the sweep columns named for them.
	''' </summary>
	Sub SC_adsprnt()
		Dim i As Integer
		Dim i1, j As Short
		If Detout = 0 Then WriteLine(6, "---------------------------------------")
		For i = 1 To 7
			If SC_Solcon(i) > 1.0E-310 Or SC_Iabq(i) = 99 Then
				If Detout = 0 Then
					WriteLine(6, "Parameters for surface number ", i)
					If SC_Iabq(i) = 5 Then
						WriteLine(6, "Constant capacitance adsorption model")
					ElseIf SC_Iabq(i) = 6 Then
						WriteLine(6, "Triple-layer adsorption model")
					ElseIf SC_Iabq(i) = 7 Then
						WriteLine(6, "Diffuse-layer adsorption model")
					ElseIf SC_Iabq(i) = 8 Then
						WriteLine(6, "One-pK Basic Stern adsorption model")
					ElseIf SC_Iabq(i) = 9 Then
						WriteLine(6, "One-pK Three-Plane adsorption model")
					ElseIf SC_Iabq(i) = 50 Then
						WriteLine(6, "Two-pK Basic Stern adsorption model")
					ElseIf SC_Iabq(i) = 51 Then
						WriteLine(6, "Stockholm Humic Model - Humic and Fulvic acid")
					ElseIf SC_Iabq(i) = 52 Then
						WriteLine(6, "NICA-Donnan Model - Humic and Fulvic acid")
					ElseIf SC_Iabq(i) = 60 Then
						WriteLine(6, "Two-pK Three-Plane adsorption model")
					ElseIf SC_Iabq(i) = 99 Then
						WriteLine(6, "Fixed charge only")
					End If
					WriteLine(6, "Electrostatic variables: psi0= ", mPsi0(i), "sig0= ", mSig0(i), "psib= ", mPsib(i), "sigb= ", mSigb(i), "psid= ", mPsid(i), "sigd= ", mSigd(i), "sigddl= ", mSigddl(i))
				End If
				For i1 = 1 To Countess
					' A sweep column whose name starts with Psi takes its surface number from the
					' seventh character and its plane from the fifth.
					If Left(Coname(i1), 3) = "Psi" Then
						j = CInt(Mid(Coname(i1), 7, 1))
						If j = i Then
							If Left(Coname(i1), 5) = "Psi-o" Then
								Sweepvalue(i1) = 1000.0# * mPsi0(i)
							ElseIf Left(Coname(i1), 5) = "Psi-b" Then
								Sweepvalue(i1) = 1000.0# * mPsib(i)
							ElseIf Left(Coname(i1), 5) = "Psi-d" Then
								Sweepvalue(i1) = 1000.0# * mPsid(i)
							End If
						End If
					End If
				Next i1
				If Detout = 0 Then
					If DL_PermanentSurf = True Then WriteLine(6, "sigddl - DL_PermanentSurf charge =", mSigfix(i))
					If Idom = 6 And i >= 6 Then WriteLine(6, "Water ratio= ", mWaterratio(i, 1), mWaterratio(i, 2))
					WriteLine(6, "Adsorbent concentration (g / l): ", SC_Solcon(i))
					WriteLine(6, "Specific surface area (m2 / g): ", SC_Ssa(i))
					WriteLine(6, "")
				End If
			End If
		Next i
		If Detout = 0 Then WriteLine(6, "-------------------------------------")
	End Sub

	''' <summary>
	''' Sets the total T of component 140 from the row concentrations and the alkalinity factors,
	''' reading extra per-row factors from alk.mdb in Rundirectory at Iter 0. The doubled starting
	''' total dssman and the file entries are Static, so later problems reuse them.
	''' </summary>
	Sub alkcor()
		Static ddeb1(100) As Double
		Static nm1(100) As Integer
		Static dssman As Double
		Static noncr As Integer
		Dim ss As String
		Dim ss2 As String
		Dim tjoker2 As Double
		Dim ntoo As Integer '''' ID number for each component
		Dim kontal As Integer
		Dim j, noallk, nj As Integer
		Dim q As Short
		Dim ipos As Integer
		Dim kai As Integer
		Dim sume As Double
		iadxx(140)
		j = Iadx
		iadyy(140)
		nj = Iady
		iadyy(3301401)
		noallk = Iady
		' dssman is set only at Iter 0 of problem 1, so later problems start from the first
		' problem's total.
		If Iter = 0 And Iprob = 1 Then dssman = T(j) * 2.0# : Alkfct(nj) = 2.0# '''' 5/99
		sume = 0.0#
		kai = Nn(1) + Nn(2)
		For kontal = 1 To kai
			' Each row with a factor adds C times (Alkfct minus its stoichiometry in component
			' 140).
			If Alkfct(kontal) >= 0.00001 Then sume = sume + C(kontal) * (Alkfct(kontal) - a(kontal, j))
		Next kontal
		' ChDir changes the process working directory as a side effect.
		ChDir(Rundirectory)
		If Iter = 0 Then '''' alkalinity mineral file 4/17/02
			kontal = 0
			FileOpen(10, Rundirectory & "\alk.mdb", OpenMode.Input)
			' The first field is a header and is skipped. Each entry is then id, name and factor,
			' and id 0 ends the list.
			Input(10, ss)
			'''' at most 100 entries are read, to protect against a small alk.mdb file
			For q = 1 To 100
				Input(10, ntoo)
				Input(10, ss2)
				Input(10, tjoker2)
				If ntoo = 0 Then Exit For
				iadyy(ntoo)
				ipos = Iady
				' Only ids present in the run are kept; ddeb1 and nm1 have room for all 100.
				If ipos > 0 Then
					kontal = kontal + 1
					nm1(kontal) = ipos
					ddeb1(kontal) = tjoker2
				End If
			Next q
			FileClose(10)
			noncr = kontal
		End If
		Noncrb = 0 '''' initiate variable
		If noncr = 0 Then Exit Sub
		For kontal = 1 To noncr
			' Concentrations of 1e37 or more are left out of the sum.
			If System.Math.Abs(C(nm1(kontal))) < 1.0E+37 Then
				Noncrb = Noncrb + C(nm1(kontal)) * ddeb1(kontal)
			End If
		Next kontal
		' Example: dssman 2e-3, sume 5e-4, Noncrb 1e-4 and C(noallk) 0 give T = 1.4e-3. If either
		' sum has overflowed, T falls back to dssman.
		If sume < 1.0E+37 And C(noallk) < 1.0E+37 Then
			''' C(noallk) is the concentration of the other organic acids
			T(j) = dssman - sume - Noncrb + C(noallk)
		Else
			T(j) = dssman
		End If
	End Sub

	''' <summary>
	''' Applies the damped Newton step: each free concentration X moves by mYfacex*mYfact times its
	''' entry of mResid, the simq solution, and Gx is refreshed as log10 X. mYfact is chosen from
	''' the model options, Iter and citer, the number of iterations since the last charge
	''' adjustment. resid holds the worst residual excess of each iteration.
	''' </summary>
	Sub newx(ByRef citer As Integer, ByRef namnchange As String, ByRef resid() As Double)
		Dim i, i1 As Integer
		Dim blopp As Boolean
		Dim l As Integer

		' For Idom 5, blopp is True unless a group 3 row has id 330.
		If Idom = 5 Then
			blopp = True
			For i = Nn(1) + Nn(2) + 1 To Nn(1) + Nn(2) + Nn(3)
				If Idy(i) = 330 Then blopp = False
			Next i
		End If
		l = (Nnn - Nn(3)) - Nn(4)
		' Each pass starts at full step.
		If Iter = 1 Then mYfact = 1.0# : mYfactkoll = False
		If Isomodeltype = "Temkin" Then mYfact = 0.1#
		' These rules run in order, so the last condition that matches sets the factor.
		If Iter > 1000 And Chargeoption And Not Idom = 5 And Not Idom = 6 Then mYfact = 0.25
		If citer > 500 And Idom = 6 Then mYfact = 0.9
		If citer > 1000 And Idom = 6 Then mYfact = 0.8
		If citer > 2000 And Idom = 6 Then mYfact = 0.75
		If Idom = 5 And SHM_Mode = "Aqueous" And (blopp = True Or Chargeoption = True) Then
			mYfact = 0.3
		ElseIf Idom = 5 And SHM_Mode = "Aqueous" And Iter > 500 And Not Kkdav = 3 Then
			mYfact = 0.3
		End If
		For i1 = 1 To l
			' Diffuse-layer runs and SHM suspensions, except Idom 6, reselect a smaller factor for
			' each component from the iteration counts.
			If (DL_Diffuse = True Or (Idom = 5 And SHM_Mode = "Suspension")) And Not Idom = 6 Then
				If Iter < 50 Or citer < 10 Then
					mYfact = 0.3
				Else
					If Idom = 5 And DL_Diffuse = True And SC_Solcon(1) > 1.0E-310 And citer < 200 Then
						mYfact = 0.35
					ElseIf Idom = 5 And DL_Diffuse = True And SC_Solcon(1) > 1.0E-310 And citer < 500 Then
						mYfact = 0.32
					ElseIf Idom = 5 And DL_Diffuse = True And SC_Solcon(1) > 1.0E-310 Then
						mYfact = 0.44
					ElseIf citer < 300 And Not Idom = 5 And Not Idom = 6 Then
						mYfact = 1.0#
					Else
						If citer < 400 Then
							mYfact = 0.35
						End If
						If citer >= 400 Then
							mYfact = 0.32
						End If
					End If
					If Nn(4) + Nn(5) = 0 Then 'ndh 11/99 Originally outside above logic
						' If the worst residual excess grew over two iterations, component 1's
						' step is halved.
						If resid(Iter) > resid(Iter - 2) And i1 = 1 And citer < 300 Then
							If Not mYfactkoll Then mYfactkoll = True
							If mYfactkoll Then mYfact = mYfact * 0.5
						End If
					End If
				End If
				X(i1) = X(i1) - mYfacex * mYfact * mResid(i1)
			Else
				X(i1) = X(i1) - mYfacex * mYfact * mResid(i1)
			End If
			' A step that drives X negative is undone (fully when both factors are 1) and the
			' value is divided by Cnv_fact. For example, X 1e-4 with step 3e-4 becomes
			' 1e-4/Cnv_fact.
			If X(i1) <= -1.0E-310 Then
				X(i1) = (X(i1) + mResid(i1)) / Cnv_fact
				' A zero X gets Gx 0 so Log10 never sees 0; solve then restarts or stops when it
				' finds that X.
				If System.Math.Abs(X(i1)) <= 1.0E-310 Then Gx(i1) = 0.0# Else Gx(i1) = Log10(X(i1))
			ElseIf System.Math.Abs(X(i1)) <= 1.0E-310 Then
				Gx(i1) = 0.0#
			Else
				Gx(i1) = Log10(X(i1))
			End If
		Next i1
	End Sub

	Function Log10(ByRef U5 As Double) As Double
		' Natural logs divided by ln 10; 0 gives -Infinity and negatives give NaN.
		Log10 = Math.Log(U5) / Math.Log(10.0#)
	End Function

	''' <summary>
	''' Sets mShapecorr(i), the factor on the diffuse-layer charge of a cylindrical or spherical
	''' particle, from kappa times the radius (SC_Radius in nm); planes and zero ionic strength give
	''' 1. It reads mPsi0 for model 4 and mPsid otherwise, so SC_adsorb1 must set those potentials
	''' first.
	''' </summary>
	Sub SC_shapecorrection(ByRef i As Integer)
		Dim DEBey As Double
		Dim xk As Double
		Dim xk0 As Double
		Dim PHIKC As Double
		Dim PSIKC As Double
		Dim RSC As Double
		Dim PREALL As Double

		If SC_Shape(i) = "Plane" Then
			mShapecorr(i) = 1.0#
		ElseIf Xmu = 0.0# Then
			mShapecorr(i) = 1.0#
		Else
			' Nanometres to metres.
			RSC = SC_Radius(i) / 1000000000.0#
			If SC_Iads(i) = 4 Then PREALL = mPsi0(i) Else PREALL = mPsid(i)
			DEBey = Math.Sqrt(2.0# * Xmu * 1000000.0# * 9309741169.0# / (SC_Ere0 * 8.314F * Tempk))
			' xk is dimensionless: the inverse Debye length times the radius.
			xk = DEBey * RSC

			If SC_Shape(i) = "Cylinder" Then
				' Cylinder: sqrt(1 + sech^2(mW*psi/2)*((K1/K0)^2 - 1)). K0 and K1 come from tables
				' that SC_Besselk0 and SC_Besselk1 must already have filled.
				xk0 = SC_Besk0(xk) / SC_Besk1(xk)
				PHIKC = 1.0# / Math.Pow(cosh(mW * PREALL / 2.0#), 2.0#)
				PSIKC = (1.0# / Math.Pow(xk0, 2.0#)) - 1.0#
				'''' cylindrical shape factor
				mShapecorr(i) = Math.Sqrt(1.0# + PHIKC * PSIKC)
			ElseIf SC_Shape(i) = "Sphere" Then
				' Sphere: sqrt(1 + 2/(xk*cosh^2(mW*psi/2)) + 8*ln
				' cosh(mW*psi/2)/(xk^2*sinh^2(mW*psi))).
				PHIKC = 2.0# / (xk * Math.Pow(cosh(mW * PREALL / 2.0#), 2.0#))
				PSIKC = 8.0# * Math.Log(cosh(mW * PREALL / 2.0#)) / (Math.Pow(xk, 2.0#) * Math.Pow(sinh(mW * PREALL), 2.0#))
				'''' spherical shape factor
				mShapecorr(i) = Math.Sqrt(1.0# + PHIKC + PSIKC)
			End If
		End If
	End Sub

	''' <summary>
	''' Evaluates K0(x) for x &gt; 0 by pieces: a series with a log term below 0.86, interval
	''' polynomials up to 12.5, and above that a polynomial in 60/x times sqrt(60/x)*exp(-x).
	''' </summary>
	Function SC_Besk0(ByRef xk0 As Double) As Double
		Dim m As Integer
		Dim x0, y0, yy0 As Double
		If xk0 < 0.86 Then
			y0 = xk0 ^ 2.0#
			' yy0 first holds the I0 series in x^2; K0 is then the rest of the series minus I0*ln
			' x.
			yy0 = ((((((SC_Ak0(0) * y0 + SC_Ak0(1)) * y0 + SC_Ak0(2)) * y0 + SC_Ak0(3)) * y0 + SC_Ak0(4)) * y0 + SC_Ak0(5)) * y0 + SC_Ak0(6)) * y0 + SC_Ak0(7)
			yy0 = ((((((SC_Ak0(8) * y0 + SC_Ak0(9)) * y0 + SC_Ak0(10)) * y0 + SC_Ak0(11)) * y0 + SC_Ak0(12)) * y0 + SC_Ak0(13)) * y0 + SC_Ak0(14)) * y0 + SC_Ak0(15) - yy0 * Math.Log(xk0)
		ElseIf xk0 < 4.15 Then
			' x - 5/x picks one of 8 unit intervals of 14 coefficients each. For example, x = 2
			' gives -0.5, m = 4, local variable 0.5 and coefficients starting at 56.
			x0 = xk0 - 5.0# / xk0
			m = CInt(Int(x0 + 5.0#))
			x0 = m - 4 - x0
			m = m * 14
			yy0 = ((((((((((((SC_Bk0(m) * x0 + SC_Bk0(m + 1)) * x0 + SC_Bk0(m + 2)) * x0 + SC_Bk0(m + 3)) * x0 + SC_Bk0(m + 4)) * x0 + SC_Bk0(m + 5)) * x0 + SC_Bk0(m + 6)) * x0 + SC_Bk0(m + 7)) * x0 + SC_Bk0(m + 8)) * x0 + SC_Bk0(m + 9)) * x0 + SC_Bk0(m + 10)) * x0 + SC_Bk0(m + 11)) * x0 + SC_Bk0(m + 12)) * x0 + SC_Bk0(m + 13)
		ElseIf xk0 < 12.5 Then
			' One of 9 unit intervals from x = 4 to 13, with 15 coefficients each; x = 5.3 gives
			' local variable 0.7 and base 15.
			m = CInt(Int(xk0))
			x0 = m + 1 - xk0
			m = 15 * (m - 4)
			yy0 = (((((((((((((SC_Ck0(m) * x0 + SC_Ck0(m + 1)) * x0 + SC_Ck0(m + 2)) * x0 + SC_Ck0(m + 3)) * x0 + SC_Ck0(m + 4)) * x0 + SC_Ck0(m + 5)) * x0 + SC_Ck0(m + 6)) * x0 + SC_Ck0(m + 7)) * x0 + SC_Ck0(m + 8)) * x0 + SC_Ck0(m + 9)) * x0 + SC_Ck0(m + 10)) * x0 + SC_Ck0(m + 11)) * x0 + SC_Ck0(m + 12)) * x0 + SC_Ck0(m + 13)) * x0 + SC_Ck0(m + 14)
		Else
			' 60/x is below 4.8 here, so m picks one of 5 blocks of 8; x = 60 gives y = 1 and
			' coefficients starting at 8.
			y0 = 60.0# / xk0
			m = CInt(8.0# * Int(y0))
			yy0 = (((((((SC_Dk0(m) * y0 + SC_Dk0(m + 1)) * y0 + SC_Dk0(m + 2)) * y0 + SC_Dk0(m + 3)) * y0 + SC_Dk0(m + 4)) * y0 + SC_Dk0(m + 5)) * y0 + SC_Dk0(m + 6)) * y0 + SC_Dk0(m + 7)) * Math.Sqrt(y0) * Math.Exp(-xk0)
		End If
		SC_Besk0 = yy0
	End Function

	''' <summary>
	''' Evaluates K1(x) by the same scheme as SC_Besk0, with the pieces split at 0.8, 5.5 and 12.5.
	''' </summary>
	Function SC_Besk1(ByRef xk1 As Double) As Double
		Dim m As Integer
		Dim x1, y1, yy1 As Double
		If xk1 < 0.8 Then
			y1 = xk1 ^ 2.0#
			yy1 = ((((((SC_Ak1(0) * y1 + SC_Ak1(1)) * y1 + SC_Ak1(2)) * y1 + SC_Ak1(3)) * y1 + SC_Ak1(4)) * y1 + SC_Ak1(5)) * y1 + SC_Ak1(6)) * y1 + SC_Ak1(7)
			yy1 = yy1 * xk1
			' Below 0.8: the I1 series times x times ln x, plus the rest of the series over x.
			yy1 = (((((((SC_Ak1(8) * y1 + SC_Ak1(9)) * y1 + SC_Ak1(10)) * y1 + SC_Ak1(11)) * y1 + SC_Ak1(12)) * y1 + SC_Ak1(13)) * y1 + SC_Ak1(14)) * y1 + SC_Ak1(15)) / xk1 + yy1 * Math.Log(xk1)
		ElseIf xk1 < 5.5 Then
			' x - 3/x picks one of 8 intervals of 15 coefficients, and the polynomial is scaled by
			' 3/x. For example, x = 2 gives local variable 0.5 and base 45.
			x1 = 3.0# / xk1
			y1 = xk1 - x1
			m = CInt(Int(y1 + 3.0#))
			y1 = m - 2 - y1
			m = m * 15
			yy1 = ((((((((((((((SC_Bk1(m) * y1 + SC_Bk1(m + 1)) * y1 + SC_Bk1(m + 2)) * y1 + SC_Bk1(m + 3)) * y1 + SC_Bk1(m + 4)) * y1 + SC_Bk1(m + 5)) * y1 + SC_Bk1(m + 6)) * y1 + SC_Bk1(m + 7)) * y1 + SC_Bk1(m + 8)) * y1 + SC_Bk1(m + 9)) * y1 + SC_Bk1(m + 10)) * y1 + SC_Bk1(m + 11)) * y1 + SC_Bk1(m + 12)) * y1 + SC_Bk1(m + 13)) * y1 + SC_Bk1(m + 14)) * x1
		ElseIf xk1 < 12.5 Then
			m = CInt(Int(xk1))
			y1 = m + 1 - xk1
			' Unit intervals from x = 5 to 13, 15 coefficients each.
			m = 15 * (m - 5)
			yy1 = (((((((((((((SC_Ck1(m) * y1 + SC_Ck1(m + 1)) * y1 + SC_Ck1(m + 2)) * y1 + SC_Ck1(m + 3)) * y1 + SC_Ck1(m + 4)) * y1 + SC_Ck1(m + 5)) * y1 + SC_Ck1(m + 6)) * y1 + SC_Ck1(m + 7)) * y1 + SC_Ck1(m + 8)) * y1 + SC_Ck1(m + 9)) * y1 + SC_Ck1(m + 10)) * y1 + SC_Ck1(m + 11)) * y1 + SC_Ck1(m + 12)) * y1 + SC_Ck1(m + 13)) * y1 + SC_Ck1(m + 14)
		Else
			y1 = 60.0# / xk1
			m = CInt(8.0# * Int(y1))
			yy1 = (((((((SC_Dk1(m) * y1 + SC_Dk1(m + 1)) * y1 + SC_Dk1(m + 2)) * y1 + SC_Dk1(m + 3)) * y1 + SC_Dk1(m + 4)) * y1 + SC_Dk1(m + 5)) * y1 + SC_Dk1(m + 6)) * y1 + SC_Dk1(m + 7)) * Math.Sqrt(y1) * Math.Exp(-xk1)
		End If
		SC_Besk1 = yy1
	End Function

	''' <summary>
	''' Fills the tables that SC_Besk0 evaluates. SC_Ak0 holds the power series of I0 and of the rest
	''' of K0 in x^2 (x below 0.86); SC_Bk0 and SC_Ck0 hold, per interval, the polynomial in the local
	''' variable that SC_Besk0 forms; SC_Dk0 holds, per unit interval of 60/x, the polynomial in 60/x
	''' of K0(x)*exp(x)/sqrt(60/x).
	''' </summary>
	Sub SC_Besselk0()
		' Each Array.Copy fills slots from 0 of an array that must already hold at least the
		' copied count. The counts are 16 here, then 112 as 8 blocks of 14, 135 as 9 blocks of 15,
		' and 40 as 5 blocks of 8, matching the indexes SC_Besk0 forms.
		Array.Copy(New Double() { _
			2.4028075495244395E-12, 4.709502797067901E-10, 6.781684027777778E-08, 6.781684027777777E-06, _
			0.00043402777777777775, 0.015625, 0.25, 1.0, _
			6.508697838747355E-12, 1.2084261650077973E-09, 1.6271056104815983E-07, 1.4914719299260428E-05, _
			0.000846035090708223, 0.025248929932162694, 0.2789828789146031, 0.11593151565841245}, SC_Ak0, 16)
		Array.Copy(New Double() { _
			-4.656221337958005E-13, 1.0386496422919841E-11, -1.0300940854040822E-10, 5.363688052292E-10, _
			-2.1679098912152095E-10, -2.331603891202409E-08, 2.2557817943332318E-07, -9.232569407772435E-07, _
			-3.3569097794502645E-06, 8.735506130600272E-05, -0.0006802120211164743, 0.0002743465478132344, _
			0.1003178716995391, 0.42102443824070834, 4.1436488640955334E-12, -3.401951455734565E-11, _
			9.319696848015015E-12, 1.518451667166694E-09, -1.1364947475087053E-08, 2.061948341304198E-08, _
			3.0431016762560665E-07, -2.974973622145081E-06, 8.014366160176115E-06, 8.093752514968939E-05, _
			-0.001035634654961282, 0.0028534806627578645, 0.09736963447406044, 0.32175066577856454, _
			1.3938652359567283E-13, -8.30457985341057E-11, 9.470839153510327E-10, -3.584067506428347E-09, _
			-9.500861328645216E-09, 1.5200527620602556E-07, -3.866322855113481E-07, -3.335034199179907E-06, _
			2.9359886690617873E-05, -1.1266401826475509E-05, -0.0012113572742432149, 0.006315897367370122, _
			0.08829179025012818, 0.22833982383240511, -3.298768208184855E-11, 4.3264486971272767E-10, _
			-1.7475107662471963E-09, -3.240380927742736E-09, 4.739003521852981E-08, -1.192662675601746E-08, _
			-1.3177859081598102E-06, 3.3873380154513463E-06, 3.2729835777066476E-05, -0.00018367283881478042, _
			-0.0008283099645432155, 0.009551273222951486, 0.07223383211371927, 0.14753187103603405, _
			8.021290634470088E-11, -7.039671942248428E-10, 7.929952658430761E-10, 1.1288088863493739E-08, _
			-1.1353298550149386E-08, -3.034683667364425E-07, 3.2235849196356527E-07, 8.357560307913532E-06, _
			-8.516962602159255E-06, -0.00025740175235213506, 0.0001246273401495511, 0.010683232869192082, _
			0.0515156900336374, 0.08546586295354489, -8.632604601250549E-11, 5.200229029335804E-10, _
			7.54839265381829E-10, -6.394500320281367E-09, -4.1973405255804944E-08, 9.131154366003891E-08, _
			1.3573612052494545E-06, 4.868330299365476E-07, -3.880542481408611E-05, -0.00011838986465673486, _
			0.0009279621394748759, 0.008961105773732022, 0.031464453915862785, 0.04426764808753663, _
			4.4512365409729E-11, -1.1484124801205953E-10, -8.79913126123983E-10, -1.9721742350782622E-09, _
			1.9924895398350825E-08, 1.4543699769660198E-07, 1.823978926552112E-08, -4.536370507618275E-06, _
			-2.168806811540275E-05, 4.549606215096686E-05, 0.001043523807609425, 0.0058374528996419355, _
			0.016611210710425456, 0.020756008367065752, -6.551332211514888E-12, -5.834686988593964E-11, _
			1.5485631791878596E-10, 1.9537340636237086E-09, 9.262543816918638E-09, -1.4135620764823924E-08, _
			-4.302493821349935E-07, -2.3235610790613807E-06, 4.038061280815222E-07, 9.278376799779472E-05, _
			0.0007296488759777441, 0.003131624528222347, 0.007802823302206642, 0.009001480726379105}, SC_Bk0, 112)
		Array.Copy(New Double() { _
			5.7335935318192204E-11, -1.1895729695501058E-10, 8.22935725847506E-10, 1.6338593948638778E-09, _
			1.3475354497957634E-08, 7.422648621536659E-08, 4.290841388982309E-07, 2.390032254735292E-06, _
			1.2533486474538536E-05, 5.9693356741953645E-05, 0.0002477507068698762, 0.0008510670312966218, _
			0.0022500105115671786, 0.004044613445452155, 0.0036910983340425942, 3.5670312892917672E-12, _
			-3.246971664632345E-12, 7.073749238087472E-11, 2.9576359001631214E-10, 2.277393380132475E-09, _
			1.517571147268503E-08, 9.946234449300114E-08, 6.144876363301145E-07, 3.4869531717426593E-06, _
			1.7615836647941417E-05, 7.637353603748291E-05, 0.0002709857187120896, 0.0007339904738178881, _
			0.0013439197177355085, 0.0012439943280131232, 3.629899414071257E-13, 1.0111275967812259E-13, _
			1.017497228836676E-11, 6.151304388731683E-11, 5.023618313582228E-10, 3.749880327904712E-09, _
			2.668943525114013E-08, 1.7591900154131126E-07, 1.0486448295185829E-06, 5.498645846853329E-06, _
			2.4521456351722976E-05, 8.890094225914595E-05, 0.0002448394771406829, 0.00045418248688489695, _
			0.0004247957418692318, 5.241303496298246E-14, 7.513318237637415E-14, 2.000186629857214E-12, _
			1.4889205322758663E-11, 1.2946477222887338E-10, 1.0391647738129992E-09, 7.80911696092733E-09, _
			5.369422407061145E-08, 3.3063914792065803E-07, 1.7776972424663968E-06, 8.083314809842808E-06, _
			2.9755556304449042E-05, 8.294592834922063E-05, 0.00015536921180500112, 0.0001464707052228154, _
			9.746346020573478E-15, 2.4131829440748814E-14, 4.76401159819482E-13, 4.020367710369894E-12, _
			3.67262493413017E-11, 3.093903270626903E-10, 2.4122847414899643E-09, 1.7071884526417442E-08, _
			1.075223895384458E-07, 5.884419004153816E-07, 2.7136083303219666E-06, 1.0102477728604474E-05, _
			2.842049072153257E-05, 5.363701637945194E-05, 5.0881312956459246E-05, 2.1719778101370124E-15, _
			7.280588160792871E-15, 1.2800404080855998E-13, 1.1697318122647533E-12, 1.1083238991970911E-11, _
			9.653671009936294E-11, 7.724255100794011E-10, 5.579836638234635E-09, 3.572134529327149E-08, _
			1.9806931547256715E-07, 9.231296465531169E-07, 3.466625859086114E-06, 9.822469830775117E-06, _
			1.8648773453825585E-05, 1.778006231616765E-05, 5.4986119116097E-16, 2.2273190437470533E-15, _
			3.7181916154010187E-14, 3.5820643099145563E-13, 3.4865934130438195E-12, 3.110164394171717E-11, _
			2.535823505493765E-10, 1.8597629804248553E-09, 1.2052654738759997E-08, 6.75014173513076E-08, _
			3.1720052198652894E-07, 1.1993651363602995E-06, 3.4179130317623363E-06, 6.520860674580886E-06, _
			6.243020547653677E-06, 1.5218976213513609E-16, 6.987980705704301E-16, 1.1378778074154404E-14, _
			1.136974702218183E-13, 1.1291137637684134E-12, 1.0250760192497841E-11, 8.476528583407575E-11, _
			6.288662783986872E-10, 4.1142865596648775E-09, 2.3223773435665107E-08, 1.0985095234165984E-07, _
			4.176626095182037E-07, 1.1958609263543793E-06, 2.290757464767188E-06, 2.2008253973114916E-06, _
			4.484581269760479E-17, 2.244942068705262E-16, 3.610419750506794E-15, 3.703188626910297E-14, _
			3.7341469528250284E-13, 3.4355957001294045E-12, 2.8719942202323916E-11, 2.1499646860730066E-10, _
			1.4171810842994523E-09, 8.050111877296457E-09, 3.828188910632919E-08, 1.462167345843199E-07, _
			4.20298686964111E-07, 8.078588412202347E-07, 7.784543861420496E-07}, SC_Ck0, 135)
		Array.Copy(New Double() { _
			-7.97205962444586E-14, 1.95432348695539E-12, -4.723071187758222E-11, 1.400177322190647E-09, _
			-5.486455300080503E-08, 3.160198425011069E-06, -0.0003370878320409023, 0.1618021593796416, _
			-5.258497048136568E-14, 1.7724976158451416E-12, -4.667181661522984E-11, 1.3991643239352828E-09, _
			-5.486339865967877E-08, 3.1601976086935028E-06, -0.000337087831712741, 0.16180215937958423, _
			-3.613047342455245E-14, 1.5465360274866022E-12, -4.531960184981954E-11, 1.3945946899935768E-09, _
			-5.485398810589868E-08, 3.160185812833195E-06, -0.00033708782339181363, 0.16180215937704, _
			-2.563767145314365E-14, 1.3287346287827769E-12, -4.3367769463627185E-11, 1.38480589714612E-09, _
			-5.482432010374087E-08, 3.1601314848546176E-06, -0.00033708776775280807, 0.16180215935246514, _
			-1.8676457047350208E-14, 1.1353723633741582E-12, -4.105640518681577E-11, 1.3693931669971018E-09, _
			-5.4762402334049274E-08, 3.159981637744643E-06, -0.00033708756549040355, 0.16180215923501323}, SC_Dk0, 40)
	End Sub

	''' <summary>
	''' Fills the tables that SC_Besk1 evaluates, laid out as for SC_Besselk0: the series of I1/x and
	''' of x*K1 - x*I1*ln(x) in x^2 below 0.8, and the interval polynomials, those of SC_Bk1 giving
	''' K1(x)*x/3.
	''' </summary>
	Sub SC_Besselk1()
		' Same layout for K1: 16, then 120 as 8 blocks of 15, 120 as 8 blocks of 15, and 40 as 5
		' blocks of 8.
		Array.Copy(New Double() { _
			1.5017547184527747E-13, 3.363930569334215E-11, 5.651403356481481E-09, 6.781684027777778E-07, _
			5.425347222222222E-05, 0.0026041666666666665, 0.0625, 0.5, _
			-8.871896219293853E-11, -1.4030163700386776E-08, -1.5592887702038207E-06, -0.00011253607036630566, _
			-0.004642182766471561, -0.08537071972865078, -0.3079657578292062, 1.0}, SC_Ak1, 16)
		Array.Copy(New Double() { _
			-9.36974468950238E-12, 3.1057473281944004E-11, 4.208351296286544E-10, -4.165057847962061E-09, _
			1.4484755091292147E-08, 1.1659573255042801E-08, -3.502391410984013E-07, 1.4404275948125582E-06, _
			5.358157372312669E-07, -3.524975405704557E-05, 0.00017150324075861662, -4.1276362611411054E-05, _
			-0.004694311097963653, 0.035085369853392355, 0.2006357433990782, 3.3821017212990935E-11, _
			7.280130714638342E-11, -2.9265561369958004E-09, 1.4598718105876852E-08, -6.622671818493402E-09, _
			-1.9990401833289949E-07, 5.918543277104597E-07, 1.956289674841234E-06, -1.581436691418487E-05, _
			7.679168380020083E-06, 0.0002835467894722054, -0.00102179326694105, -0.0032205661865210367, _
			0.04349749484235464, 0.1611028430231509, -2.099069682707671E-10, 7.99022142442202E-10, _
			3.787484695955379E-09, -2.3052950781747044E-08, -2.3930944393679066E-08, 3.191683449908587E-07, _
			3.2638547777624964E-07, -5.3166938766519186E-06, -3.110954076244776E-06, 9.257590727934256E-05, _
			7.506370514136231E-07, -0.0017416491592595832, 0.001213856033517049, 0.04587968714465965, _
			0.11566544716132847, 3.1712157557588606E-10, -2.005033539623383E-09, 8.97937008184008E-10, _
			1.1590672419520433E-08, 4.361489231696542E-08, -1.5063150103535495E-07, -1.010142997887391E-06, _
			7.700078321317206E-07, 1.9580577697576075E-05, 1.9358461313322835E-05, -0.0003393233993416597, _
			-0.0009341667358494647, 0.005580008045591527, 0.03866868306247718, 0.072651643500517, _
			-1.1572362742118921E-10, 8.239329284790941E-10, -5.059204249342637E-10, -1.4859550463570442E-09, _
			-2.7116258682208037E-08, -4.219794610548534E-08, 3.7252706410870795E-07, 2.4374713054302486E-06, _
			1.4141937550065178E-06, -4.876638893447629E-05, -0.00021681387248575118, 0.00029325729929730715, _
			0.006408753450482694, 0.026054628289709454, 0.040156431128194184, 2.551756011679811E-11, _
			-1.3528780016922508E-10, -8.304617597936619E-11, -9.78075167487458E-10, 3.466688581335768E-09, _
			3.97602227402548E-08, 1.590293003305069E-07, -1.4919450603459176E-07, -5.377968473208122E-06, _
			-2.7513862301136537E-05, -9.788008971936082E-06, 0.000707876689645115, 0.004696819986234541, _
			0.01474574018166332, 0.020048622219583454, -3.487961868507553E-12, 1.554209867266628E-12, _
			8.410434012226495E-12, 3.3477417619706813E-10, 2.0223377899838044E-09, 5.313032566332296E-09, _
			-3.079944767236411E-08, -4.445540317881447E-07, -2.4293274771056278E-06, -3.2129079312447818E-06, _
			5.922540368273158E-05, 0.0005682296257678424, 0.002715244651640667, 0.007407587369184884, _
			0.009304445081573926, -2.7580980949057047E-13, 3.1915173302093426E-12, 9.436622877397945E-12, _
			6.789357386959701E-11, 3.490084613960295E-11, -2.5785655422223623E-09, -2.8310196475478725E-08, _
			-1.6384132072978126E-07, -3.252166307805874E-07, 4.038138875237215E-06, 5.191760697814278E-05, _
			0.00033420027947469636, 0.001369955062311825, 0.003440561914834227, 0.004104291910666576}, SC_Bk1, 120)
		Array.Copy(New Double() { _
			8.923971495078401E-12, -1.2341821794462691E-11, 1.523419648355962E-10, 4.898180593495301E-10, _
			3.6884694881887708E-09, 2.2409958758833326E-08, 1.3679655999290022E-07, 7.95608319518748E-07, _
			4.301440288981447E-06, 2.09217135252141E-05, 8.807918399183468E-05, 0.0003054941440856153, _
			0.0008129571561393704, 0.0014679809476357067, 0.001343919717735509, 7.591207587353064E-13, _
			-2.1862002278839816E-13, 1.7880916637095477E-11, 9.1510289301968E-11, 7.137338932308547E-10, _
			4.992568357826021E-09, 3.3767290707983754E-08, 2.1350775547651955E-07, 1.2314353054047276E-06, _
			6.291868505917635E-06, 2.7493229298708387E-05, 9.808582540137494E-05, 0.00026670282677770425, _
			0.0004896789542813599, 0.00045418248688489695, 9.408172375238548E-14, 7.66310547704842E-14, _
			3.031425920992415E-12, 2.020674141367071E-11, 1.683854622100432E-10, 1.2907914754089969E-09, _
			9.35476535106829E-09, 6.247197503157012E-08, 3.758598539685397E-07, 1.983834828861824E-06, _
			8.888486220360923E-06, 3.233325923868328E-05, 8.926666891338038E-05, 0.00016589185669844053, _
			0.00015536921180500115, 1.5413130173733458E-14, 2.876086265655668E-14, 6.505151440992936E-13, _
			5.094471030500374E-12, 4.497924238098852E-11, 3.666297493715221E-10, 2.7848875914497028E-09, _
			1.9298120175086267E-08, 1.1950323858691474E-07, 6.45134327587802E-07, 2.9422095033974573E-06, _
			1.0854433321174644E-05, 3.0307433185818897E-05, 5.684098144306502E-05, 5.363701637945195E-05, _
			3.105811138936476E-15, 8.703826669820603E-15, 1.6254229720561577E-13, 1.4105638881276742E-12, _
			1.3019359847900709E-11, 1.1070474268325239E-10, 8.689059927470354E-10, 6.179372236128142E-09, _
			3.9058865938468426E-08, 2.1432806981172215E-07, 9.903465776297052E-07, 3.692518586189576E-06, _
			1.039987757725945E-05, 1.964493966155021E-05, 1.8648773453825585E-05, 7.279288732547468E-16, _
			2.6104579577968336E-15, 4.48727577887913E-14, 4.1675881648869657E-13, 3.975991391661755E-12, _
			3.483599174974857E-11, 2.799325332169539E-10, 2.0286513313151886E-09, 1.3018343086087101E-08, _
			7.23159279751967E-08, 3.375070868192172E-07, 1.2688020879407373E-06, 3.5980954090811585E-06, _
			6.835826063524667E-06, 6.520860674580886E-06, 1.901767763641472E-16, 8.0134862663764E-16, _
			1.324384653513787E-14, 1.2885552370661944E-13, 1.2600087145604333E-12, 1.1283310321963574E-11, _
			9.226147929579817E-11, 6.781203325039548E-10, 4.402064530226372E-09, 2.4685719238346442E-08, _
			1.1611886719472552E-07, 4.394038093652318E-07, 1.2529878285546791E-06, 2.391721852708757E-06, _
			2.290757464767188E-06, 5.368747365938665E-17, 2.525464419652378E-16, 4.092833104822634E-15, _
			4.115366968604038E-14, 4.099873413792044E-13, 3.7319363409754275E-12, 3.092167119438944E-11, _
			2.2975898559366718E-10, 1.5049754445193547E-09, 8.503086471990261E-09, 4.025055939111701E-08, _
			1.531275564249189E-07, 4.386502037529789E-07, 8.405973739282215E-07, 8.078588412202347E-07}, SC_Ck1, 120)
		Array.Copy(New Double() { _
			9.235235903638568E-14, -2.3110663523385657E-12, 5.772861769958869E-11, -1.8002297497437961E-09, _
			7.681037498832678E-08, -5.266997375215674E-06, 0.00101126349612274, 0.1618021593796416, _
			6.137105609344208E-14, -2.103343980670441E-12, 5.708976076110918E-11, -1.7990712749750126E-09, _
			7.680905438678782E-08, -5.266996441063711E-06, 0.0010112634957471303, 0.1618021593797073, _
			4.2452436942990336E-14, -1.8434733050022543E-12, 5.553420737838305E-11, -1.7938131236599215E-09, _
			7.679822328430691E-08, -5.266982861539015E-06, 0.0010112634861660426, 0.16180215938263734, _
			3.0311375670872523E-14, -1.5914171094525932E-12, 5.3275028064008504E-11, -1.7824810886011711E-09, _
			7.676387255105295E-08, -5.266919948906013E-06, 0.001011263421725769, 0.16180215941110354, _
			2.2209370100137587E-14, -1.366341251730518E-12, 5.058426592710874E-11, -1.7645363989838186E-09, _
			7.669177498953938E-08, -5.266745446397572E-06, 0.0010112631861582734, 0.16180215954790975}, SC_Dk1, 40)
	End Sub

	''' <summary>
	''' Resets surface inputs and results between problems. mShapecorr returns to 1, and mGka and
	''' mResid are erased, so solve must size them again before use.
	''' </summary>
	Sub inite()
		Dim i As Integer
		Array.Clear(SC_Solcon, 0, SC_Solcon.Length)
		Array.Clear(SC_Solcon2, 0, SC_Solcon2.Length)
		Array.Clear(SC_Ssa, 0, SC_Ssa.Length)
		Array.Clear(SC_Cap1, 0, SC_Cap1.Length)
		Array.Clear(SC_Cap2, 0, SC_Cap2.Length)
		Array.Clear(mPsi0, 0, mPsi0.Length)
		Array.Clear(mPsib, 0, mPsib.Length)
		Array.Clear(mPsid, 0, mPsid.Length)
		Array.Clear(mM0, 0, mM0.Length)
		Array.Clear(mM1, 0, mM1.Length)
		Array.Clear(mM2, 0, mM2.Length)
		Array.Clear(mSig0, 0, mSig0.Length)
		Array.Clear(mSigb, 0, mSigb.Length)
		Array.Clear(mSigd, 0, mSigd.Length)
		Array.Clear(mSigddl, 0, mSigddl.Length)
		Array.Clear(mSigrest, 0, mSigrest.Length)
		Erase mGka
		For i = 1 To 7
			mShapecorr(i) = 1.0#
		Next i
		mYfact = 0.0#
		mYfactkoll = False
		Erase mResid
	End Sub

	Function arcsinh(ByRef U5 As Double) As Double
		' Inverse hyperbolic sine, ln(u + sqrt(u^2 + 1)).
		arcsinh = Math.Log(U5 + Math.Sqrt((Math.Pow(U5, 2.0#)) + 1.0#))
	End Function

	''' <summary>
	''' Moves the log K of the id-330 row, and of every other row in proportion to its id-330
	''' stoichiometry, to shrink Anionsum - Cationsum. The first call in a pass takes a fixed step
	''' and later calls try a secant step first. Returns citer 0 after a move; if the new log
	''' concentration passes 200 it sets tryagain and Converged "n" instead.
	''' </summary>
	Sub chargeoptimize(ByRef chargepass As String, ByRef citer As Integer, ByRef nc As Integer, ByRef notries As Short, ByRef tryagain As Boolean)
		'---    Adjustment for charge balance may be done with a frequency
		'   other than every iteration. variable  citer in the calling
		'   routine indicates whether charge balance has been done on
		'   the immediately preceding iteration (setting citer to 0 IF
		'   ADJUSTMENT WAS DONE; SETTING CITER =getcharge_freq IF ADJUSTMENT WAS NOT DONE)
		'----------------------------------------- charge balance correction

		Static cfsum As Double
		Static scorr As Double
		Dim cdskorr As Single
		Dim casq As Single
		Dim int1, int2, int3, int4 As Double
		Dim jaca As Integer
		Dim vari As Double
		Dim dskorr, vv, dsavk As Double
		Dim jota As Integer
		Dim i, j As Integer
		' Iter equals citer only before the first adjustment of a pass, since both restart at 0
		' and rise together; the secant history is cleared then.
		If Iter = citer Then
			scorr = 0.0#
			vari = 0.0#
		End If
		int1 = Diff
		If chargepass = "y" Then
			int2 = cfsum
			int3 = Anionsum
			int4 = Cationsum
			cfsum = int3 - int4
		Else
			cfsum = Anionsum - Cationsum
		End If
		'''' set cdskorr
		If Nn(3) + Nn(4) + Nn(5) > 0 Then
			cdskorr = 0.1
			casq = 0.1
		Else
			cdskorr = 1.0
			casq = 1.0
		End If

		If Nn(3) <= 2 And Nn(4) + Nn(5) = 0 And Idom = 5 And SHM_Mode = "Aqueous" Then
			'''' lowers the batch pH and speeds convergence 4/03
			cdskorr = 0.4
			casq = 0.4
		End If
		For i = 1 To nc
			If Idy(i) = 330 Then
				If chargepass = "y" Then
					vari = scorr
					scorr = Gk(i)
					' Secant on the imbalance. Log K -7.0 with imbalance 2e-4, then -7.1 with
					' 1e-4, gives -7.2, where the line through both points reaches zero.
					dskorr = scorr - (scorr - vari) * cfsum / (cfsum - int2)
					vv = dskorr - scorr
					dsavk = vv
					' The secant step is taken if it is shorter than casq, or shorter than 1
					' between Iter 200 and 300; otherwise the fixed step below is used.
					If System.Math.Abs(vv) < casq Then
						Gk(i) = dskorr
					ElseIf System.Math.Abs(vv) < 1.0# And Iter > 200 And Iter < 300 Then
						Gk(i) = dskorr
						dsavk = casq
					End If
					''' when chargepass = y, above code first tries to amend pH using
					''' secant method.  If that doesn't work then tries using the
					''' ratio of Anion/Cation sum at current and last iteration
				End If
				If Not chargepass = "y" Or System.Math.Abs(dsavk) > casq Then
					scorr = Gk(i)
					' The fixed step lowers log K by cdskorr when cations exceed anions, and
					' raises it otherwise.
					If Cationsum > Anionsum Then
						vv = -Diff / 3.0#
						If vv < -cdskorr Then vv = -cdskorr
						vv = -cdskorr
					Else
						vv = Diff / 3.0#
						If vv > cdskorr Then vv = cdskorr
						vv = cdskorr
					End If
					Gk(i) = scorr + vv
				End If
				' Gk1 moves by the same step and sets Gx, X and Systemph = -Gk1 for the id-330
				' component.
				Gk1(i) = Gk1(i) + vv
				Gc(i) = Gk(i)
				If Gc(i) > 200.0# Then
					If notries < 4 And Idom > 1 Then
						tryagain = True
					End If
					Converged = "n"
					Exit Sub
				End If
				C(i) = 10 ^ Gc(i)
				jaca = 330
				iadxx(jaca)
				Gx(Iadx) = Gk1(i)
				X(Iadx) = 10.0# ^ Gx(Iadx)
				Systemph = -Gk1(i)
			End If
		Next i
		citer = 0
		' jota is the id-330 row in this range. Every other row moves by
		' a(j,Iadx)*vv/a(jota,Iadx), so a row with twice the stoichiometry moves twice as far.
		For j = Nn(1) + Nn(2) To Nn(1) + Nn(2) + Nn(3)
			If Idy(j) = 330 Then jota = j
		Next j
		For j = 1 To nc
			If Idy(j) <> 330 Then
				int3 = a(j, Iadx) * vv / a(jota, Iadx)
				Gk(j) = Gk(j) + int3
				Gk1(j) = Gk1(j) + int3
			End If
		Next j
		Erase mResid '''' empty array in case newton = true and we go for another pass
		chargepass = "y"
		Chargeoptimized = True
	End Sub

	''' <summary>
	''' Returns in v, and also keeps in mGka(i), the log K of diffuse-layer row i. For Idom 6 humic
	''' rows it uses a Donnan form built from Gk, activity terms and the water ratio. Otherwise it
	''' adds to Gk terms from the counter-charge of the row's surface.
	''' </summary>
	Sub DL_GainesThomasK(ByRef i As Integer, ByRef v As Double, ByRef sumnegcharge() As Double, ByRef sumposcharge() As Double)
		' Diffuse-layer (Gaines-Thomas) correction of the log K of a surface complex.
		Dim kj As Short
		Dim dds As Single
		Dim ddsp As Double
		Dim hold1, hold2 As Double
		Dim ginttot As Double
		Dim hold3 As Double
		Dim tjoker1 As Single

		''' Following routine finds Gamma for H+1 in coefficient matrix
		For kj = 1 To Nn(1) + Nn(2)
			' ginttot is taken from the last row named H+1 among the first Nn(1)+Nn(2) rows, and
			' stays 0 if there is none.
			If Namn(kj) = "H+1" Then ginttot = Gamma(kj)
		Next kj
		'''' multiplied by the charge of the original reaction, found through DL_Origplace
		ginttot = ginttot * Spcz(DL_Origplace(i))
		If (Left(Namn(i), 3) = "(6)" Or Left(Namn(i), 3) = "(7)") And Idom = 6 Then
			v = Gk(i) - Gamma(DL_Origplace(i)) + ginttot
			If Right(Namn(i), 3) = "(s)" Then v = v + Log10(Maxgk(i))
			If Xmu > 0.0# Then
				' These branches act only once Iso_CorrectlogK has made the ratio nonzero.
				' Example: b 0.5 and Xmu 0.01 give hold3 0.5; with SC_Solcon 10 g/L the ratio is
				' 1/(3.162*0.01) = 31.6, and v gains (z-1)*1.5.
				If Left(Namn(i), 3) = "(6)" And Not mWaterratio(6, 2) = 0 And Right(Namn(i), 3) = "(s)" Then
					If NICA_fvd(6) > 0.0# Then '''' 6/17/02
						hold3 = Log10(NICA_fvd(6))
					Else
						hold3 = NICA_b(6) * (1.0# - Log10(Xmu)) - 1.0#
					End If
					mWaterratio(6, 2) = 1.0# / ((10.0# ^ hold3) * (SC_Solcon2(6) * 0.001))
					v = v + (Spcz(DL_Origplace(i)) - 1) * Log10(mWaterratio(6, 2))
				ElseIf Left(Namn(i), 3) = "(6)" And Not mWaterratio(6, 1) = 0 Then
					If NICA_Susp Then
						tjoker1 = NICA_b(8)
					Else
						tjoker1 = NICA_b(6)
					End If
					hold3 = tjoker1 * (1.0# - Log10(Xmu)) - 1.0#
					mWaterratio(6, 1) = 1.0# / ((10.0# ^ hold3) * (SC_Solcon(6) * 0.001))
					v = v + (Spcz(DL_Origplace(i)) - 1) * Log10(mWaterratio(6, 1))
				ElseIf Left(Namn(i), 3) = "(7)" And Not mWaterratio(7, 2) = 0 And Right(Namn(i), 3) = "(s)" Then
					If NICA_fvd(7) > 0.0# Then '''' 6/17/02
						hold3 = Log10(NICA_fvd(7))
					Else
						hold3 = NICA_b(7) * (1.0# - Log10(Xmu)) - 1.0#
					End If
					mWaterratio(7, 2) = 1.0# / ((10.0# ^ hold3) * (SC_Solcon2(7) * 0.001))
					v = v + (Spcz(DL_Origplace(i)) - 1) * Log10(mWaterratio(7, 2))
				ElseIf Left(Namn(i), 3) = "(7)" And Not mWaterratio(7, 1) = 0 Then
					If NICA_Susp Then
						tjoker1 = NICA_b(9)
					Else
						tjoker1 = NICA_b(7)
					End If
					hold3 = tjoker1 * (1.0# - Log10(Xmu)) - 1.0#
					mWaterratio(7, 1) = 1.0# / ((10.0# ^ hold3) * (SC_Solcon(7) * 0.001))
					v = v + (Spcz(DL_Origplace(i)) - 1) * Log10(mWaterratio(7, 1))
				End If
			End If
			Exit Sub
		End If
		' The surface number is the digit after the opening bracket of the name, e.g. 3 for a name
		' starting "(3)".
		kj = Val(Mid(Namn(i), 2, 1))
		''' Following code uses the actual charge of cation/anion in the diffuse layer
		If sumposcharge(kj) = 0.0# And sumnegcharge(kj) = 0.0# Then
			mGka(i) = 0.0#
			v = mGka(i)
			Exit Sub
		End If
		If Spcz(DL_Origplace(i)) > 0.0# Then
			' A row with zero charge uses its original row's charge.
			dds = System.Math.Abs(Spcz(i))
			If dds = 0.0# Then dds = System.Math.Abs(Spcz(DL_Origplace(i)))
			If sumnegcharge(kj) <= 0.0# Then
				mGka(i) = 0.0#
			Else
				' hold1 works out to (1-z)*log10 S - log10 z. For z 2 and S 1e-3, ddsp is 22.36
				' and hold1 is 2.699.
				ddsp = sumnegcharge(kj) ^ (1 / dds) / (dds ^ (1 / dds) * sumnegcharge(kj))
				hold1 = dds * Log10(ddsp)
				hold2 = dds * Log10(Maxgk(i))
				mGka(i) = Gk(i) + hold1 + hold2
				If System.Math.Abs(mGka(i)) < 0.0000000001 Then mGka(i) = 0.0#
			End If
			v = mGka(i)
			Exit Sub
		ElseIf Spcz(DL_Origplace(i)) < 0.0# Then
			dds = System.Math.Abs(Spcz(i))
			If sumposcharge(kj) = 0.0# Then
				mGka(i) = 0.0#
			Else
				ddsp = sumposcharge(kj) ^ (1 / dds) / (dds ^ (1 / dds) * sumposcharge(kj))
				hold1 = dds * Log10(ddsp)
				hold2 = dds * Log10(Maxgk(i))
				mGka(i) = Gk(i) + hold1 + hold2
				If System.Math.Abs(mGka(i)) < 0.0000000001 Then mGka(i) = 0.0#
			End If
			v = mGka(i)
			Exit Sub
		End If
	End Sub

	''' <summary>
	''' Returns in v the log K that makes row i's mass-action concentration equal the amount bound
	''' by the isotherm: v = log10 bound - log10 site - log10 ligand activity + Gk - Gk_Orig. For
	''' Idom 6 it also adds the bound amounts per site into the Static mxi, and writes log10 of the
	''' free sites into faact.
	''' </summary>
	Sub Iso_CorrectlogK(ByRef i As Integer, ByRef nc As Integer, ByRef v As Double, ByRef faact() As Double)
		Static mxi(8) As Double
		Static itx As Short
		Dim r2, komi As Integer
		Dim ids, idx As Short
		Dim x2, xact, dam As Double
		Dim hold4 As Double
		Dim brie2 As Double = 1.0#
		Dim diffco As Double
		Dim idx1, idx2 As Integer
		Dim j As Short
		Dim plaa, plaa1, plaa2, plaa3, plaa4 As Integer
		Dim sum2, brem As Double
		Dim Brie, plaka As Double
		Dim cd As Double
		Dim cdn As Single
		Dim ch As Single
		Dim hold As Single
		Dim x0 As Single
		Dim reboot2 As Double
		Dim dem, doj As Double
		Dim inju As Double
		Dim idabn, idtop As Short

		If Isomodeltype = "Langmuir-Freundlich" Then
			' Site id: the row id with its last four digits dropped, e.g. 13110025 gives 1311.
			komi = Idy(i) \ 10000
			sum2 = 0.0#
			iadxx(komi)
			x0 = T(Iadx)
			For j = 1 To nc
				If Idy(j) >= 13110000 And Idy(j) <= 13299999 Then
					ids = Idy(j) \ 10000
					iadyy(Iso_id1(j))
					plaa1 = Iady
					If i = j Then plaa2 = Iady '''' 11/21/01
					If Iso_ncomp(j) = 2 Then
						iadyy(Iso_id2(j))
						plaa3 = Iady
						If i = j Then plaa4 = Iady '''' 11/21/01
					End If
					If komi = ids Then
						If Iso_ncomp(j) = 1 Then
							' Ligand activity is C times 10^Gamma. Two-component rows use the rows
							' of ids 2113300 or 3613300 instead.
							Brie = C(plaa1) * 10 ^ Gamma(plaa1)
						ElseIf Iso_ncomp(j) = 2 Then
							If Iso_id1(j) = 211 Then
								iadyy(2113300)
								plaa = Iady
							ElseIf Iso_id1(j) = 361 Then
								iadyy(3613300)
								plaa = Iady
							End If
							Brie = C(plaa) * 10 ^ Gamma(plaa)
						End If
						sum2 = sum2 + 10 ^ Iso_logk(j) * Brie
					End If
				End If
			Next j
			hold4 = C(plaa2) * 10 ^ Gamma(plaa2)
			x2 = hold4
			If Iso_ncomp(i) = 2 Then
				If Iso_id1(i) = 211 Then
					iadyy(2113300)
					plaa = Iady
				ElseIf Iso_id1(i) = 361 Then
					iadyy(3613300)
					plaa = Iady
				End If
				x2 = C(plaa) * 10 ^ Gamma(plaa)
			End If
			plaka = 10 ^ Iso_logk(i) * x2
			brem = sum2 ^ Iso_Expm(i)
			' Example: x0 1e-3 and sum2 1, with row i's K*a 0.5 and exponent 1, give cd 0.5 and
			' 2.5e-4 bound.
			cd = brem / (1.0# + brem)
			diffco = x0 * (plaka / sum2) * cd
			If Iso_ncomp(i) = 2 Then diffco = diffco * 10 ^ Gk_Orig(plaa) '''' 9/24/92 bug fix
			' Leaves the site row in Iady for the final log K.
			iadyy(komi)
		ElseIf Isomodeltype = "NICA" Or Idom = 6 Then
			komi = Idy(i) \ 10000 '''' 1341 or 7411, etc.
			sum2 = 0.0#
			' mxi is cleared at the first call of each iteration, so it sums only this iteration's
			' bound amounts.
			If itx <> Iter Then
				Array.Clear(mxi, 0, mxi.Length)
				itx = Iter
			End If
			iadxx(komi)
			' With no site component, v is left as it was passed.
			If Iadx = 0 Then Exit Sub
			x0 = T(Iadx)
			If komi = 1321 Then
				ch = Iso_p(1)
			ElseIf komi = 1322 Then
				ch = Iso_p(2)
			ElseIf komi = 1341 And NICA_Susp Then
				ch = NICA_p1(8)
			ElseIf komi = 1341 Or komi = 1343 Then
				ch = NICA_p1(6)
			ElseIf komi = 1342 And NICA_Susp Then
				ch = NICA_p2(8)
			ElseIf komi = 1342 Or komi = 1344 Then
				ch = NICA_p2(6)
			ElseIf komi = 1351 And NICA_Susp Then
				ch = NICA_p1(9)
			ElseIf komi = 1351 Or komi = 1353 Then
				ch = NICA_p1(7)
			ElseIf komi = 1352 And NICA_Susp Then
				ch = NICA_p2(9)
			ElseIf komi = 1352 Or komi = 1354 Then
				ch = NICA_p2(7)
			End If
			''' Donnan water correction term for the NICA sites
			If Idom = 6 And Xmu > 0.0# Then
				' Donnan water ratio inju for the site's phase, computed as in DL_GainesThomasK.
				If komi = 1343 Or komi = 1344 Then
					'' Carboxylic acid, 1343 or 1344.
					If NICA_fvd(6) > 0.0# Then '''' 6/17/02
						reboot2 = Log10(NICA_fvd(6))
					Else
						reboot2 = NICA_b(6) * (1.0# - Log10(Xmu)) - 1.0#
					End If
					mWaterratio(6, 2) = 1.0# / ((10.0# ^ reboot2) * (SC_Solcon2(6) * 0.001))
					inju = mWaterratio(6, 2)
				ElseIf komi = 1341 Or komi = 1342 Then
					'' Carboxylic acid, 1341 or 1342.
					If NICA_Susp Then
						hold = NICA_b(8)
					Else
						hold = NICA_b(6)
					End If
					reboot2 = hold * (1.0# - Log10(Xmu)) - 1.0#
					mWaterratio(6, 1) = 1.0# / ((10.0# ^ reboot2) * (SC_Solcon(6) * 0.001))
					inju = mWaterratio(6, 1)
				ElseIf komi = 1353 Or komi = 1354 Then
					'' Phenolic acid, 1353 or 1354.
					If NICA_fvd(7) > 0.0# Then '''' 6/17/02
						reboot2 = Log10(NICA_fvd(7))
					Else
						reboot2 = NICA_b(7) * (1.0# - Log10(Xmu)) - 1.0#
					End If
					mWaterratio(7, 2) = 1.0# / ((10.0# ^ reboot2) * (SC_Solcon2(7) * 0.001))
					inju = mWaterratio(7, 2)
				ElseIf komi = 1351 Or komi = 1352 Then
					'' Phenolic acid, 1351 or 1352.
					If NICA_Susp Then
						hold = NICA_b(9)
					Else
						hold = NICA_b(7)
					End If
					reboot2 = hold * (1.0# - Log10(Xmu)) - 1.0#
					mWaterratio(7, 1) = 1.0# / ((10.0# ^ reboot2) * (SC_Solcon(7) * 0.001))
					inju = mWaterratio(7, 1)
				End If
			End If
			iadyy(Iso_id1(i))
			plaa2 = Iady
			If Iso_ncomp(i) = 2 Then
				iadyy(Iso_id2(i))
				plaa4 = Iady
			End If
			For j = 1 To nc
				If (Idy(j) >= 13110000 And Idy(j) <= 13299999) Or (Idy(j) >= 13410000 And Idy(j) <= 13599999) Then
					idx = Idy(j) \ 10000 '''' sets the 1311 or 1341 or 7421, etc. value to idx
					iadyy(Iso_id1(j))
					plaa1 = Iady
					If Iso_ncomp(j) = 2 Then
						iadyy(Iso_id2(j))
						plaa3 = Iady
					End If
					If komi = idx Then
						If Iso_ncomp(j) = 1 Then
							' For non-humic sites, and up to Iter 2, the bulk activity is used;
							' after that it is the Donnan-phase row's concentration times the
							' water ratio.
							If (idx < 1341 Or Iter < 3) Then
								Brie = C(plaa1) * 10 ^ Gamma(plaa1)
							Else
								If idx = 1343 Or idx = 1344 Or idx = 1353 Or idx = 1354 Then
									dem = C(DL_Donnanrow(DL_Diffuseplace2(plaa1), idx))
								Else
									dem = C(DL_Donnanrow(DL_Diffuseplace(plaa1), idx))
								End If
								doj = C(plaa1) * 10 ^ Gamma(plaa1)
								Brie = dem * inju
							End If
						ElseIf Iso_ncomp(j) = 2 Then
							If Iso_id1(j) = 211 Then
								iadyy(2113300)
								plaa = Iady
							ElseIf Iso_id1(j) = 361 Then
								iadyy(3613300)
								plaa = Iady
							End If
							If (idx < 1341 Or Iter < 3) Then
								Brie = C(plaa) * 10 ^ Gamma(plaa)
							Else
								If idx = 1343 Or idx = 1344 Or idx = 1353 Or idx = 1354 Then
									dem = C(DL_Donnanrow(DL_Diffuseplace2(plaa), idx))
								Else
									dem = C(DL_Donnanrow(DL_Diffuseplace(plaa), idx))
								End If
								doj = C(plaa) * 10 ^ Gamma(plaa)
								Brie = dem * inju
							End If
						End If
						plaka = Iso_logk(j) '''' 4/01
						sum2 = sum2 + (10 ^ Iso_logk(j) * Brie) ^ Iso_Expm(j)
					End If
				End If
			Next j
			If Iso_ncomp(i) = 2 Then
				If Iso_id1(i) = 211 Then
					iadyy(2113300)
					plaa = Iady
				ElseIf Iso_id1(i) = 361 Then
					iadyy(3613300)
					plaa = Iady
				End If
			End If
			If (komi < 1341 Or Iter < 4) Then
				x2 = C(plaa2) * 10 ^ Gamma(plaa2)
				If Iso_ncomp(i) = 2 Then
					x2 = C(plaa) * 10 ^ Gamma(plaa)
				End If
				xact = x2
			Else
				If Iso_ncomp(i) = 1 Then
					If komi = 1343 Or komi = 1344 Or komi = 1353 Or komi = 1354 Then
						dem = C(DL_Donnanrow(DL_Diffuseplace2(plaa2), komi))
					Else
						dem = C(DL_Donnanrow(DL_Diffuseplace(plaa2), komi))
					End If
					x2 = C(plaa2) * 10 ^ Gamma(plaa2)
					dam = C(plaa2)
					xact = dem * inju
				ElseIf Iso_ncomp(i) = 2 Then
					If komi = 1343 Or komi = 1344 Or komi = 1353 Or komi = 1354 Then
						dem = C(DL_Donnanrow(DL_Diffuseplace2(plaa), komi))
					Else
						dem = C(DL_Donnanrow(DL_Diffuseplace(plaa), komi))
					End If
					x2 = C(plaa) * 10 ^ Gamma(plaa)
					dam = C(plaa)
					xact = dem * inju
				End If
			End If
			' cd is the fraction of sites bound, sum2^p/(1+sum2^p). diffco splits it by row i's
			' share of sum2 and scales it by Iso_Expm/cdn and the total sites x0.
			plaka = (10 ^ Iso_logk(i) * xact) ^ Iso_Expm(i)
			brem = sum2 ^ ch
			cd = brem / (1.0# + brem)
			''________ maximum binding capacity of the site

			If komi = 1321 Or komi = 1322 Then
				cdn = Maxgk(i)
			ElseIf komi = 1341 And NICA_Susp Then
				cdn = NICA_mref1(8)
			ElseIf komi = 1341 Or komi = 1343 Then
				cdn = NICA_mref1(6)
			ElseIf komi = 1342 And NICA_Susp Then
				cdn = NICA_mref2(8)
			ElseIf komi = 1342 Or komi = 1344 Then
				cdn = NICA_mref2(6)
			ElseIf komi = 1351 And NICA_Susp Then
				cdn = NICA_mref1(9)
			ElseIf komi = 1351 Or komi = 1353 Then
				cdn = NICA_mref1(7)
			ElseIf komi = 1352 And NICA_Susp Then
				cdn = NICA_mref2(9)
			ElseIf komi = 1352 Or komi = 1354 Then
				cdn = NICA_mref2(7)
			End If

			diffco = Iso_Expm(i) / cdn * x0 * (plaka / sum2) * cd

			If Iso_ncomp(i) = 2 Then diffco *= (10 ^ Gk_Orig(plaa)) '''' 9/24/92 bug fix

			If Idom = 6 Then
				' Slot per site: 1341 to 1, 1342 to 2, 1351 to 3, 1352 to 4, 1343 to 5, 1344 to 6,
				' 1353 to 7 and 1354 to 8.
				r2 = komi - 1340
				''''  need to account for overlap
				If komi = 1351 Or komi = 1352 Then r2 = r2 - 8
				If komi = 1343 Or komi = 1344 Then r2 = r2 + 2
				If komi = 1353 Or komi = 1354 Then r2 = r2 - 6
				mxi(r2) = diffco + mxi(r2)

				' faact is updated only while the bound amount stays below the total sites.
				If mxi(r2) < x0 Then
					faact(r2) = Log10(x0 - mxi(r2))
				End If
			End If
			iadyy(komi)
		ElseIf Isomodeltype = "Temkin" Then
			iadyy(Iso_id1(i))
			plaa1 = Iady
			iadxx(Iso_id1(i))
			idx1 = Iadx
			hold4 = (C(plaa1) * 10 ^ Gamma(plaa1)) ^ a(i, idx1)
			xact = hold4
			If Iso_ncomp(i) = 2 Then
				iadyy(Iso_id2(i))
				plaa2 = Iady
				iadxx(Iso_id2(i))
				idx2 = Iadx
				brie2 = (C(plaa2) * 10 ^ Gamma(plaa2)) ^ a(i, idx2)
				xact = hold4 * brie2
			End If
			' Iady is set to 0 so that the final log K uses the activities hold4 and brie2 instead
			' of a site row.
			diffco = 10 ^ Iso_logk(i) * Math.Log(xact) + Iso_Expm(i)
			Iady = 0
		End If
		idabn = Nn(1) + Nn(2) + 1
		idtop = Nn(1) + Nn(2) + Nn(3)
		' Non-positive values are replaced by 1e-16 so that Log10 stays finite.
		If diffco <= 0.0# Then diffco = 1.0E-16
		If x2 < 0.0# Then x2 = 1.0E-16
		If brie2 < 0.0# Then brie2 = 1.0E-16
		If C(Iady) < 0.0# Then C(Iady) = 1.0E-16
		If Iady <> 0 Then
			v = Log10(diffco) - Log10(C(Iady)) - Log10(x2) + Gk(i) - Gk_Orig(i)
		Else
			v = Log10(diffco) - Log10(hold4) - Log10(brie2) + Gk(i) - Gk_Orig(i)
		End If
	End Sub

	''' <summary>
	''' The row of the Donnan species that site komi sees for the ion of the Donnan species at row d:
	''' the counter-ion databases number them 1000 times 6 for fulvic acid (1341, 1342), 7 for humic
	''' acid (1351, 1352), 8 and 9 for their solid parts (1343, 1344 and 1353, 1354) above the ion's
	''' own id.
	''' </summary>
	Function DL_Donnanrow(ByVal d As Integer, ByVal komi As Integer) As Integer
		Dim phase As Integer = 6
		If komi = 1351 Or komi = 1352 Then phase = 7
		If komi = 1343 Or komi = 1344 Then phase = 8
		If komi = 1353 Or komi = 1354 Then phase = 9
		' Only the last three digits of the ion's id are kept: Idy(d) 211 with komi 1353 looks up
		' id 9211.
		iadyy(1000 * phase + Idy(d) Mod 1000)
		DL_Donnanrow = Iady
	End Function

	Sub SHM_Gelcharge(ByRef nc As Integer)
		' calculates the gel surface charge from the number of moles
		' calculated for the gel surface.
		'    local variable: Vunn as number of moles
		Dim Vunn, Vuno As Double
		Dim i As Integer
		If SHM_M1398 <> 0 Then
			Vunn = 0.0#
			For i = 1 To nc
				If Idy(i) > 11000000 And Idy(i) < 11999999 Or Idy(i) = 1101 Then
					Vunn = Vunn + Spcz(i) * C(i)
				End If
			Next i
			' Example: summed charge -2e-4 with gel fraction 0.3 sets the total to 6e-5; a net
			' positive sum sets it to 1e-16 instead.
			If SHM_Gelfraction(6) > 0 Then
				T(SHM_M1398) = SHM_Gelfraction(6) * -Vunn
			End If
			If Vunn > 0.0# Then
				T(SHM_M1398) = 0.0000000000000001
			End If
		End If
		If SHM_M1399 <> 0 Then
			Vuno = 0.0#
			For i = 1 To nc
				If Idy(i) > 12000000 And Idy(i) < 12999999 Or Idy(i) = 1201 Then
					Vuno = Vuno + Spcz(i) * C(i)
				End If
			Next i
			If SHM_Gelfraction(7) > 0 Then
				T(SHM_M1399) = SHM_Gelfraction(7) * -Vuno
			End If
			If Vuno > 0.0# Then
				T(SHM_M1399) = 0.0000000000000001
			End If
		End If
	End Sub

	Sub SC_Particlecharge(ByRef sumnegcharge() As Double, ByRef sumposcharge() As Double)
		' Sums the positive and negative charge held in the diffuse layer of each surface.
		Dim i, ii, neko As Integer
		For i = 1 To 7 '9/92
			If SC_Solcon(i) <= 1.0E-310 Then GoTo 109
			If SHM_Mode = "Suspension" And i = 6 And DL_Counterionvalue(6) = 0 Then GoTo 109
			' For Idom 6, SC_adsorb1 handles surfaces 6 and 7, so the loop stops there.
			If i >= 6 And Idom = 6 Then Exit For
			If mSigddl(i) = 0.0# Then mSigddl(i) = 1.0E-16
			If DL_Diffuse = True And Xmu > 0.0# Then ''' not 0 4/03
				' DL_Counteracc 2 leaves out surfaces 1 to 5, and DL_Counteracc 1 leaves out
				' surfaces 6 and 7.
				If DL_Counterionvalue(i) <> 0 And Not (i < 5.5 And DL_Counteracc = 2) _
						And Not (i > 5.5 And DL_Counteracc = 1) And Not SC_Iads(i) = 99 Then
					sumposcharge(i) = 0.0#  '''' reinitialize variables
					sumnegcharge(i) = 0.0#
					neko = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
					' The negative sum starts at (mSigddl+mSigrest)*mCnvft when that is not
					' negative; otherwise the positive sum starts at |mSigddl*mCnvft|.
					If mSigrest(i) + mSigddl(i) < 0.0# Then
						sumposcharge(i) = Math.Abs(mSigddl(i) * mCnvft(i))
					Else
						sumnegcharge(i) = (mSigddl(i) + mSigrest(i)) * mCnvft(i)
					End If
					For ii = 1 To neko
						' D rows must come first in row order, because the scan stops at the first
						' name without the D suffix.
						If Right(Namn(ii), 1) <> "D" And Right(Namn(ii), 4) <> "D(s)" Then Exit For
						If Spcz(ii) <> 0.0# Then
							If Spcz(ii) > 0.0# Then
								sumposcharge(i) = sumposcharge(i) + Spcz(ii) * C(ii)
							ElseIf Spcz(ii) < 0.0# Then
								sumnegcharge(i) = sumnegcharge(i) + System.Math.Abs(Spcz(ii)) * C(ii)
							End If
						End If
					Next ii

					' A negative sum is moved to the positive side.
					If sumnegcharge(i) < 0.0# Then

						sumposcharge(i) = -sumnegcharge(i)
						sumnegcharge(i) = 1.0E-16

					End If

					If sumnegcharge(i) = 0.0# Then sumnegcharge(i) = 1.0E-16 '''' for variable not to be zero when exported to alk.mdb
					T(DL_M998(i)) = sumnegcharge(i)
					T(DL_M999(i)) = sumposcharge(i)
					If T(DL_M998(i)) = 0.0# Then T(DL_M998(i)) = 1.0E-16
					If T(DL_M999(i)) = 0.0# Then T(DL_M999(i)) = 1.0E-16
				End If
			End If
109:
		Next i
	End Sub
End Module

' Reads the NICA-Donnan setup from input channel 1 and from one parameter file per organic
' fraction (channel 15), resolving each file name with Dbnamecheck first. It converts fraction
' totals into site concentrations in mND_concsites, which NICA_AddHA later reads (entries 11 and
' 12), so that read must come first. The other routines pair diffuse-layer species with their base
' species, append extra components to the solver arrays, and build the series of values for a
' diagram axis.
Option Strict Off
Option Explicit On
Imports System.Math
Imports System.IO

Partial Module modMaindrive
	
	''' <summary>
	''' Channel 1 is read strictly in sequence. The first label picks the layout: "y" has two files,
	''' "y2" and "y3" have two totals per fraction, and "y3" also has four files and sets NICA_Susp.
	''' Any other label means "n", with one file.
	''' </summary>
	Public Sub NICA_ReadParam()
		
        Dim tfa, tha As Double
        Dim variants, tfa2, tha2 As Double
        Dim nicatype As String
        Dim ttt As Integer
        Dim pk1, pk2 As Single

        ' Scratch sink for the label lines between values; only its text is compared, in the
        ' header and optional-field checks.
        Dim NICA_version As Object

        Dim fname1, fname2, fname3, fname4 As String
		
		Dim cfn As Integer
		
		
        'Read the parameters

        Input(1, NICA_version)


        ' Exact string comparison, so the trailing space is the only thing that separates the "y3"
        ' header from the "y2" header.
        If NICA_version = "NICA-Donnan parameters read from: " Then
            nicatype = "y"
            Input(1, fname1)
            Input(1, fname2)
        ElseIf NICA_version = "NICA-Donnan version FD" Then
            nicatype = "y2"
            Input(1, NICA_version)
            Input(1, fname1)
            Input(1, fname2)
        ElseIf NICA_version = "NICA-Donnan version FD " Then
            nicatype = "y3"
            NICA_Susp = True
            Input(1, NICA_version)
            Input(1, fname1)
            Input(1, fname2)
            Input(1, fname3)
            Input(1, fname4)
        Else
            nicatype = "n"
            Input(1, fname1)
            ' Component names ending in "D" that lack the "(6)" prefix get it, so "CaD" becomes
            ' "(6)CaD". DL_diffuseplaces strips exactly three leading characters from such names.
            If (Countess > 1) Then
                For ttt = 1 To Countess
                    If Left(Coname(ttt), 3) <> "(6)" Then
                        If Right(Coname(ttt), 1) = "D" Then Coname(ttt) = "(6)" & Coname(ttt)
                    End If
                Next ttt
            End If
        End If
        Input(1, NICA_version)
        'tfa concentrations
        If (nicatype = "n") Then
            Input(1, tfa)
            ' With mIsolidoption = 1, totals are divided by mLsratio; for example, 2 with a ratio
            ' of 10 stores 0.2.
            If (mIsolidoption = 1) Then tfa = tfa / mLsratio
            SC_Solcon(6) = tfa
        ElseIf (nicatype = "y") Then
            Input(1, tfa)
            Input(1, tha)
            If (mIsolidoption = 1) Then
                tfa = tfa / mLsratio
                tha = tha / mLsratio
            End If
            SC_Solcon(6) = tfa
            SC_Solcon(7) = tha
        ElseIf (nicatype = "y2") Or (nicatype = "y3") Then
            Input(1, tfa)
            Input(1, tfa2)
            Input(1, tha)
            Input(1, tha2)
            If (mIsolidoption = 1) Then
                tfa = tfa / mLsratio
                tfa2 = tfa2 / mLsratio
                tha = tha / mLsratio
                tha2 = tha2 / mLsratio
            End If
            ' Worked case with tfa=1 and tfa2=0.4: variants=0.59999, tfa2 is floored at 0.00001,
            ' tfa drops to 0.00001 and tha gains 0.59999. With tfa2=3 instead, variants=0 and tfa2
            ' becomes 2, the excess over tfa.
            If tfa2 > tfa Then
                variants = 0
            Else
                variants = (tfa - tfa2) - tfa * 0.00001
            End If
            tfa2 = tfa2 - tfa
            If tfa2 < tfa * 0.00001 Then
                tfa2 = tfa * 0.00001
            End If
            If variants > 0 Then
                tfa = tfa - variants
                If tha = 0 Then mAddHA = True
                tha = variants + tha
            End If

            tha2 = tha2 - tha
            If tha2 < tha * 0.00001 Then
                tha2 = tha * 0.00001
            End If
            SC_Solcon(6) = tfa
            SC_Solcon(7) = tha
            SC_Solcon2(6) = tfa2
            SC_Solcon2(7) = tha2
            ' Keeps the first amount nonzero when only the second is present. 1E-16 still counts
            ' as empty under the loop's <= 1.0E-16 checks.
            If (SC_Solcon2(7) > 0) And (SC_Solcon(7) = 0) Then SC_Solcon(7) = 1E-16 * 1
            If (SC_Solcon2(6) > 0) And (SC_Solcon(6) = 0) Then SC_Solcon(6) = 1E-16 * 1
        End If
        'active damagenames
        If (nicatype = "n") Then
            Input(1, NICA_version)
            Input(1, mAdabase(6))
        ElseIf (nicatype = "y") Or (nicatype = "y2") Then
            Input(1, NICA_version)
            Input(1, mAdabase(6))
            Input(1, mAdabase(7))
        ElseIf (nicatype = "y3") Then
            Input(1, NICA_version)
            Input(1, mAdabase(6))
            Input(1, mAdabase(7))
            Input(1, mAdabase(8))
            Input(1, mAdabase(9))
            ' When the HA total was created from the FA excess (mAddHA) and no ninth name was
            ' given, the seventh name is reused.
            If (mAddHA = True) And (mAdabase(9) = vbNullString) Then
                mAdabase(9) = mAdabase(7)
            End If

        End If
        'counterion damagenames & concentrations
        Input(1, NICA_version)
        If (nicatype = "n") Then
            Input(1, DL_Counterionvalue(6))
            Input(1, mCounterdabase(6))
        ElseIf (nicatype = "y") Or (nicatype = "y2") Then
            Input(1, DL_Counterionvalue(6))
            Input(1, DL_Counterionvalue(7))
            Input(1, mCounterdabase(6))
            Input(1, mCounterdabase(7))
        ElseIf (nicatype = "y3") Then
            Input(1, DL_Counterionvalue(6))
            Input(1, DL_Counterionvalue(7))
            Input(1, DL_Counterionvalue(8))
            Input(1, DL_Counterionvalue(9))
            Input(1, mCounterdabase(6))
            Input(1, mCounterdabase(7))
            Input(1, mCounterdabase(8))
            Input(1, mCounterdabase(9))
        End If

        'Check the database names -> filename + path
        If fname1 <> vbNullString Then Dbnamecheck(fname1) '(A)
        If fname2 <> vbNullString Then Dbnamecheck(fname2) '(HA)
        If fname3 <> vbNullString Then Dbnamecheck(fname3) '(hfa+)
        If fname4 <> vbNullString Then Dbnamecheck(fname4) '(hfa-)
        ' Fractions 6 to 9. With Idom = 5 the loop stops before 8. Fractions 8 and 9 need their
        ' second amount (and, for "y3", their first amount) above 1E-16. In "y3", fractions 6 and
        ' 7 are never skipped. Type "n" exits at 7.
        For cfn = 6 To 9
            If (Idom = 5) And cfn = 8 Then Exit For
            If (cfn > 7.5#) AndAlso (SC_Solcon2(cfn - 2) <= 1.0E-16) Then Continue For
            If nicatype = "y3" Then
                If (cfn > 7.5#) AndAlso (SC_Solcon(cfn - 2) <= 1.0E-16) Then Continue For
            Else
                If (SC_Solcon(cfn) <= 1.0E-16) Then Continue For
            End If
            If (nicatype <> "y3") AndAlso (nicatype = "n" And cfn = 7) Then Exit For
            ttt = cfn - 5
            SC_Iabq(cfn) = 52
            SC_Iads(cfn) = 99
            ' Defaults apply only to names still empty, and they are opened as relative names
            ' without the Dbnamecheck lookup.
            If fname1 = vbNullString Then fname1 = "genFA.NPF.TXT"
            If fname2 = vbNullString Then fname2 = "genHA.npf.txt"
            If fname3 = vbNullString Then fname3 = "genFA.npf.txt"
            If fname4 = vbNullString Then fname4 = "genHA.npf.txt"
            If (cfn = 6) Then

                ' Leaving here sets Ierr = 14 and leaves the remaining sections of channel 1
                ' unread.
                If fname1 = "no" Then
                    Ierr = 14
                    Exit Sub
                Else
                    FileOpen(15, fname1, OpenMode.Input)
                End If

            ElseIf (cfn = 7) Then
                If fname2 = "no" Then
                    Ierr = 14
                    Exit Sub
                Else
                    FileOpen(15, fname2, OpenMode.Input)
                End If

            ElseIf cfn = 8 Then
                If fname3 = "no" Then
                    Ierr = 14
                    Exit Sub
                Else
                    FileOpen(15, fname3, OpenMode.Input)
                End If

            ElseIf cfn = 9 Then
                If fname4 = "no" Then
                    Ierr = 14
                    Exit Sub
                Else
                    FileOpen(15, fname4, OpenMode.Input)
                End If
            End If

            ' Label lines alternate with values. pk1 and pk2 are the two site densities that scale
            ' the totals. The fixed-VD value is read only when its label appears.
            Input(15, NICA_version)
            Input(15, NICA_version)
            Input(15, pk1)
            Input(15, NICA_version)
            Input(15, pk2)
            Input(15, NICA_version)
            Input(15, NICA_b(cfn))
            Input(15, NICA_version)
            If NICA_version = "Fixed VD (for solid HA/FA only)" Then
                Input(15, NICA_fvd(cfn))
                Input(15, NICA_version)
            End If
            Input(15, NICA_p1(cfn))
            Input(15, NICA_version)
            Input(15, NICA_p2(cfn))
            Input(15, NICA_version)
            Input(15, NICA_mref1(cfn))
            Input(15, NICA_version)
            Input(15, NICA_mref2(cfn))
            ' Closing frees channel 15 for the next fraction's file.
            FileClose(15)
            'form concentrations
            If ((cfn = 6) And (nicatype <> "y3")) Or (cfn = 8) Then
                mND_concsites(1) = pk1 * SC_Solcon(6)
                mND_concsites(2) = pk2 * SC_Solcon(6)
            ElseIf cfn = 6 Then
                mND_concsites(3) = pk1 * SC_Solcon2(6)
                mND_concsites(4) = pk2 * SC_Solcon2(6)
            ElseIf ((cfn = 7) And (nicatype <> "y3")) Or (cfn = 9) Then
                mND_concsites(11) = pk1 * SC_Solcon(7)
                mND_concsites(12) = pk2 * SC_Solcon(7)
            Else
                mND_concsites(13) = pk1 * SC_Solcon2(7)
                mND_concsites(14) = pk2 * SC_Solcon2(7)
            End If
        Next
        Input(1, NICA_version)
        Input(1, SHM_Mode)
        ' mLk2ind(1) is present only when this label matches; mLk2ind(2) is always read. Three
        ' label lines then close the section.
        If NICA_version = "Model mode and heterogeneity indices" Then
            Input(1, mLk2ind(1))
        End If
        Input(1, mLk2ind(2))
        Input(1, NICA_version)
        Input(1, NICA_version)
        Input(1, NICA_version)
        If Detout = 0 Then
            WriteLine(6, "NICA-Donnan Model is used in this run")
        End If
	End Sub
	
	
	''' <summary>
	''' For the first Nn(1)+Nn(2) names, records the index of each diffuse species at its base
	''' species' position. "(6)CaD" maps to "Ca" in DL_Diffuseplace, and "(6)CaD(s)" maps to "Ca" in
	''' DL_Diffuseplace2. Unmatched entries stay 0 after ReDim, and with several matches the last ix
	''' wins.
	''' </summary>
	Public Sub DL_diffuseplaces()
		Dim ix, jx As Integer
		Dim temp As String
		Dim lDp As Integer
		
		lDp = Nn(1) + Nn(2)
		ReDim DL_Diffuseplace(lDp)
		ReDim DL_Diffuseplace2(lDp)
		For ix = 1 To lDp
			If Right(Namn(ix), 1) = "D" Then
				temp = Right(Namn(ix), Len(Namn(ix)) - 3)
				temp = Left(temp, Len(temp) - 1)
				For jx = 1 To lDp
					If (jx <> ix) And temp = Namn(jx) Then
						DL_Diffuseplace(jx) = ix
					End If
				Next jx
			ElseIf Right(Namn(ix), 4) = "D(s)" Then 
				temp = Right(Namn(ix), Len(Namn(ix)) - 3)
				temp = Left(temp, Len(temp) - 4)
				For jx = 1 To lDp
					If (jx <> ix) And temp = Namn(jx) Then
						DL_Diffuseplace2(jx) = ix
					End If
				Next jx
			End If
		Next ix
	End Sub
	
	''' <summary>
	''' Appends three components after position j and advances j by 3. The array argument is a
	''' reference, so writes to cmpnam elements reach the caller.
	''' </summary>
	Public Sub SHM_AddHA(ByRef j As Integer, ByVal cmpnam() As String)
		j = j + 1
		Idx(j) = 1202
		cmpnam(j) = "/HHA(7)"
		T(j) = SHM_Sitconcha
		' A zero SHM_Sitconcha gives Log10 of negative infinity, so X becomes 0.
		Gx(j) = Log10(SHM_Sitconcha)
		X(j) = 10 ^ Gx(j)
		Reguess(j) = "y"
		Tdissolved(j) = "n"
		
        j = j + 1
		Idx(j) = 1203
		cmpnam(j) = "/PSIo(7)"
		' The two potential components start with tiny totals and Gx=0, so X=1.
		T(j) = 1.0E-16
		Gx(j) = 0
		X(j) = 10 ^ Gx(j)
		Reguess(j) = "y"
		Tdissolved(j) = "n"
		
		j = j + 1
		Idx(j) = 1205
		cmpnam(j) = "/PSId(7)"
		T(j) = 1.0E-16
		Gx(j) = 0
		X(j) = 10 ^ Gx(j)
		Reguess(j) = "y"
		Tdissolved(j) = "n"
	End Sub
	
	''' <summary>
	''' Appends two components whose totals come from site concentrations 11 and 12, and advances j
	''' by 2.
	''' </summary>
	Public Sub NICA_AddHA(ByRef j As Integer, ByVal cmpnam() As String)
		j = j + 1
		Idx(j) = 1351
		cmpnam(j) = "HA1-"
		T(j) = mND_concsites(11)
		Gx(j) = Log10(T(j))
		X(j) = 10 ^ Gx(j)
		Reguess(j) = "y"
		Tdissolved(j) = "n"
		
		j = j + 1
		Idx(j) = 1352
		cmpnam(j) = "HA2-"
		T(j) = mND_concsites(12)
		Gx(j) = Log10(T(j))
		X(j) = 10 ^ Gx(j)
		Reguess(j) = "y"
		Tdissolved(j) = "n"
			
	End Sub
	
	''' <summary>
	''' Fills mDvalue(1..mDI_Nopoints) as an arithmetic series: start 2, step 0.5 and 3 points give
	''' 2, 2.5, 3.
	''' </summary>
	Public Sub DI_Readvalues()
		Dim i As Short
		
		ReDim mDvalue(mDI_Nopoints)

        If (DI_Yaxis = "Eh") Or (DI_Yaxis = "pe") Then
            mDI_Compid = 1
            If (DI_Yaxis = "Eh") Then
                ' mDI_Start and mDI_Inc are overwritten in place, so a second call would convert
                ' them again. At Tempk=298.15, a start of 100 becomes about -1.6905.
                mDI_Start = -mDI_Start * 5040.24 / (1000 * Tempk)
                mDI_Inc = -mDI_Inc * 5040.24 / (1000 * Tempk)
            Else
                ' Titrate applies the value as log{e-}, which is -pe.
                mDI_Start = -mDI_Start
                mDI_Inc = -mDI_Inc
            End If
        End If
		
		For i = 1 To mDI_Nopoints
			
			mDvalue(i) = mDI_Start + (i - 1) * mDI_Inc
			
		Next i
	End Sub
	
    ''' <summary>
    ''' Keeps the name if Dir finds it, and treats an IOException as not found. Otherwise it retries
    ''' the part from the last backslash onward under Rundirectory, so "C:\x\genFA.txt" becomes
    ''' Rundirectory &amp; "\genFA.txt". A name without a backslash, or one that still is not found,
    ''' becomes "no".
    ''' </summary>
    Public Sub Dbnamecheck(ByRef dabase As String)
        Dim lTest As String
        Dim lDirPos As Short

        Try
            lTest = Dir(dabase)
        Catch ex As IOException
            lTest = vbNullString
        End Try
        'Not found with directory
        If lTest = vbNullString Then
            'Check without path
            lDirPos = InStrRev(dabase, "\")
            If lDirPos > 0 Then
                lTest = Mid(dabase, lDirPos)
                'rundirectory contains the path of main # of CDView
                dabase = Rundirectory & lTest
                lTest = Dir(dabase)
            End If
            If lTest = vbNullString Then
                dabase = "no"
                Exit Sub
            End If
        End If
	End Sub
	
End Module

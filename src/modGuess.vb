Option Strict Off
Module modGuess
    ''' <summary>
    ''' One flag per species row, across all six blocks. True means the row counts toward ionic
    ''' strength, gets activity coefficients and gets SIT parameters; False rows are skipped by
    ''' ion_str, act_coef and SIT_param. It stays unallocated until idypassfill runs, and act_coef
    ''' grows it with ReDim Preserve, which leaves the new entries False.
    ''' </summary>
    Dim mIdypass() As Boolean

    ''' <summary>
    ''' Refines starting activities for component pairs linked by a species row in block 3. For each
    ''' pair it divides the pair's pooled total by one plus the sum of that species' equilibrium
    ''' terms, written in powers of Acth1 and Acte1. The result becomes the activity of the second
    ''' component, and the first is then derived from it through the linking reaction. Entries whose
    ''' reguess is "n" are left alone.
    ''' </summary>
    Public Sub guess()

        Dim Acte1 As Double
        Dim Acth1 As Single
        Dim Aker, Bksm, Cksm As Double
        Dim lachyb3 As Boolean = False
        Dim lachyalsil2 As Boolean = False
        Dim nsml, N2, icl2, ic1 As Integer
        Dim N1 As Short
        Dim N5, icl1, icl3 As Integer
        Dim Actenp, Actenm, Actsi, Actal, Actal2, Actal3, Actal4, Actsi3i, Actsi3n As Double
        Dim Actalo3, Actalso4, Actalf, Actalf2, Actalo4, Actalo42, Actalppo4h, Actalppo4, Actalsio3 As Double
        Dim Actalh3sio4, Actalsio44f, Actalsio44, Actalsi3al1, Actal2lsio3, Actal2lhsio42, Actal2sio4 As Double
        Dim Actalphsio3, Actalof5, Actalph3po42, Actalphpo42, Actalsio42, Actalph2sio43, Actalph2po4, Actech, Actene3 As Double
        Dim Bunfe3phsi, Bunalphs, Bunalsi, Bunsic, Bunalpo4, Bunalph2po4, Bunalch4, Bunsio2 As Double
        Dim lafe3omm As Boolean = False
        Dim lafe3oalmg As Boolean = False

        ' Acth1 is 10^-systemph when the value is fixed. Otherwise it is the antilog of component
        ' 330's current log activity. The routine is abandoned when that component is absent,
        ' because every expression below raises Acth1 to a power or divides by it.
        If fxdph = "y" Then
            Acth1 = 10 ^ (-systemph)
        Else
            Call iadxx(330)
            If iadx = 0 Then
                Exit Sub
            End If
            Acth1 = 10 ^ (gx(iadx))
        End If

        If fxdpe = "y" Then
            Acte1 = 10 ^ (-systempe)
        Else
            ' When the value is not fixed and component 1 is absent, Acte1 keeps its default of 0.
            ' Then every term multiplied by Acte1 drops out, guess1 skips its id-360 branch, and
            ' the second pass below does not run at all.
            Call iadxx(1)
            If iadx <> 0 Then
                Acte1 = 10 ^ (gx(iadx))
            End If
        End If

        ' guess1 runs first, so the paired refinements below overwrite its single-component
        ' guesses for the components they touch. guess1 reads its ByRef arguments but never
        ' assigns them.
        Call guess1(Acte1, Acth1)
        ' N2 and icl2 bound the third block of rows, the block-3 species. The upper bound is
        ' evaluated once when the For loop starts.
        N2 = nn(1) + nn(2) + 1
        icl2 = nn(1) + nn(2) + nn(3)
        For nsml = N2 To icl2

            '           Fe(HCO3)3 complexes (id 3301403)
            If idy(nsml) = 3301403 Then
                Call iadxx(140)
                Call iadyy(3301403)
                icl1 = iadx
                Actenp = 10 ^ (gk(iady))
                If reguess(icl1) <> "n" Then
                    ' Activity is set from the reaction constant alone. For example, log K 12 with
                    ' Acth1 1e-7 gives 1/(1e12*1e-14) = 100. The log is stored in gx because the
                    ' solver works on log activities.
                    x(icl1) = 1 / (Actenp * (Acth1) ^ 2)
                    gx(icl1) = Log10(x(icl1))
                    reguess(icl1) = "r"
                End If
            End If

        Next nsml

        ' The second pass needs both component 1 and component 330 to be present; otherwise all
        ' the paired refinements are skipped.
        Call iadxx(1)
        '           ic1 is index of osh+ from electroneutrality
        ic1 = iadx
        Call iadxx(330)
        If ic1 <> 0 And iadx <> 0 Then
            N2 = nn(1) + nn(2) + 1
            ' icl2 is reassigned inside the loop body, but the loop's end value was fixed when the
            ' loop began, so the scan still covers all of block 3.
            icl2 = nn(1) + nn(2) + nn(3)
            For nsml = N2 To icl2
                '               ferric hydroxide complexes (id 7307320)
                If idy(nsml) = 7307320 Then
                    Call iadxx(730)
                    icl1 = iadx
                    Call iadxx(732)
                    icl2 = iadx
                    ' excol swaps every column-indexed entry of the two components (ids,
                    ' activities, totals and matrix columns). After a swap each id sits in the
                    ' other's position, so both indices are looked up again. From then on,
                    ' component 730 always occupies the lower column before any x or t is read.
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(730)
                        icl1 = iadx
                        Call iadxx(732)
                        icl2 = iadx
                    End If

                    Call iadyy(7307320)
                    ' Each constant is stored in gk as log10 K, so 10^gk gives the linear K used
                    ' in the activity ratios below.
                    Actenp = 10 ^ (gk(iady))
                    Call iadyy(3307320)
                    Actalsio3 = 10 ^ (gk(iady))
                    Call iadyy(3307300)
                    Actalo4 = 10 ^ (gk(iady))
                    ' The two components share one pooled mass balance, so the split between them
                    ' is decided entirely by the denominator below.
                    Bunfe3phsi = t(icl1) + t(icl2)

                    ' Totals at or below 1e-310 count as zero, which keeps Log10 away from zero or
                    ' denormal values. reguess "n" blocks any overwrite of that entry.
                    If Bunfe3phsi > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' The denominator is one plus each species' abundance relative to
                        ' component 732. For example, if the first term equals 3 and the rest are
                        ' negligible, a pooled total of 4e-6 gives x = 1e-6, and the partner below
                        ' gets 3e-6.
                        x(icl2) = Bunfe3phsi / (1 + Actenp * (Acth1) ^ 9 * Acte1 ^ 8 + Actalo4 * Actenp * Acth1 ^ 10 * Acte1 ^ 8 _
                                    + Actalsio3 * Acth1)
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"
                        ''     Inclusion of Neutral FeOH2 species
                        If reguess(icl1) <> "n" Then
                            ' The partner is derived from the refined activity through the same
                            ' term used in the denominator, so the pair stays consistent with the
                            ' pooled total.
                            x(icl1) = Actenp * x(icl2) * Acth1 ^ 9 * Acte1 ^ 8
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                '               ferrous hydroxide complexes (id 2802810)
                If idy(nsml) = 2802810 Then
                    Call iadxx(280)
                    icl1 = iadx
                    Call iadxx(281)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(280)
                        icl1 = iadx
                        Call iadxx(281)
                        icl2 = iadx
                    End If
                    ' Same pattern for the pair 280/281. There are eight constants, and the terms
                    ' divided by powers of Acth1 belong to species that rise as Acth1 falls.
                    Call iadyy(2802810)
                    Actenm = 10 ^ (gk(iady))
                    Call iadyy(2803300)
                    Actsi3i = 10 ^ (gk(iady))

                    Call iadyy(2803302)
                    Actsi3n = 10 ^ (gk(iady))

                    Call iadyy(2813300)
                    Actal = 10 ^ (gk(iady))

                    Call iadyy(2813301)
                    Actal2 = 10 ^ (gk(iady))

                    Call iadyy(2813302)
                    Actal3 = 10 ^ (gk(iady))

                    Call iadyy(2813303)
                    Actal4 = 10 ^ (gk(iady))

                    Bunfe3phsi = t(icl1) + t(icl2)
                    If Bunfe3phsi > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' The denominator spans one to four inverse powers of Acth1. A small Acth1
                        ' can make these terms dominate, driving x(281) far below the pooled
                        ' total.
                        x(icl2) = Bunfe3phsi / (1 + Actenm * Acte1 + Actsi3i * Actenm * Acte1 / Acth1 _
                                    + Actsi3n * Actenm * Acte1 / (Acth1 ^ 2) + Actal / Acth1 + Actal2 / (Acth1 ^ 2) _
                                    + Actal3 / (Acth1 ^ 3) + Actal4 / (Acth1 ^ 4))
                        reguess(icl2) = "r"

                        gx(icl2) = Log10(x(icl2))
                        If reguess(icl1) <> "n" Then
                            x(icl1) = Actenm * x(icl2) * Acte1
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                '               Cr(OH)3(-) complexes ( id 4704710)
                If idy(nsml) = 4704710 Then
                    ' Same pattern for the pair 470/471. The two 470002x constants enter through
                    ' Actenm divided by Acth1^8 and a power of Acte1, so they grow sharply as
                    ' either activity shrinks.
                    Call iadxx(470)
                    icl1 = iadx
                    Call iadxx(471)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(470)
                        icl1 = iadx
                        Call iadxx(471)
                        icl2 = iadx
                    End If
                    Call iadyy(4704710)
                    Actenm = 10 ^ (gk(iady))
                    Call iadyy(4703300)
                    Actsi3i = 10 ^ (gk(iady))
                    Call iadyy(4700020)
                    Actal = 10 ^ (gk(iady))
                    Call iadyy(4700021)
                    Actal2 = 10 ^ (gk(iady))
                    Bunfe3phsi = t(icl1) + t(icl2)
                    If Bunfe3phsi > 1.0E-310 And reguess(icl2) <> "n" Then
                        x(icl2) = Bunfe3phsi / (1 + Actenm * Acte1 + Actsi3i * Actenm * Acte1 / Acth1 _
                                    + Actal * Actenm / ((Acth1 ^ 8) * (Acte1 ^ 4)) + Actal2 * Actenm / ((Acth1 ^ 8) * (Acte1 ^ 3)))
                        reguess(icl2) = "r"
                        gx(icl2) = Log10(x(icl2))
                        If reguess(icl1) <> "n" Then
                            x(icl1) = Actenm * x(icl2) * Acte1
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If

                End If


                '               Based on a charge number of 1 (id 600610)
                If idy(nsml) = 600610 Then
                    ' The pair 60/61 uses eight constants read from species ids 600610 and
                    ' 33006xx.
                    Call iadxx(60)
                    icl1 = iadx
                    Call iadxx(61)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(60)
                        icl1 = iadx
                        Call iadxx(61)
                        icl2 = iadx
                    End If
                    Call iadyy(600610)
                    Actenm = 10 ^ (gk(iady))
                    Call iadyy(3300600)
                    Actalo3 = 10 ^ (gk(iady))
                    Call iadyy(3300601)
                    Actalso4 = 10 ^ (gk(iady))
                    Call iadyy(3300602)
                    Actalf = 10 ^ (gk(iady))
                    Call iadyy(3300603)
                    Actalf2 = 10 ^ (gk(iady))
                    Call iadyy(3300610)
                    Actalo42 = 10 ^ (gk(iady))
                    Call iadyy(3300611)
                    Actalppo4h = 10 ^ (gk(iady))
                    Call iadyy(3300612)
                    Actalppo4 = 10 ^ (gk(iady))
                    Bunalphs = t(icl1) + t(icl2)
                    If Bunalphs > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' The terms without Actenm depend on Acth1 alone, while the rest scale
                        ' with Actenm*Acte1^2 times a power of Acth1 between -1 and 3.
                        x(icl2) = Bunalphs / (1 + Actenm * Acte1 ^ 2 * Acth1 ^ 2 + Actalo3 * Actenm * Acte1 ^ 2 * Acth1 _
                                    + Actalso4 * Actenm * Acte1 ^ 2 + Actalf * Actenm * Acte1 ^ 2 / Acth1 _
                                    + Actalf2 * Actenm * Acte1 ^ 2 * Acth1 ^ 3 + Actalo42 * Acth1 + Actalppo4h * Acth1 ^ 2 _
                                    + Actalppo4 * Acth1 ^ 3)
                        reguess(icl2) = "r"
                        gx(icl2) = Log10(x(icl2))
                        If reguess(icl1) <> "n" Then
                            ' The partner uses Acth1^5, a different power from the Acth1^2 in the
                            ' matching denominator term.
                            x(icl1) = Actenm * x(icl2) * Acth1 ^ 5 * Acte1 ^ 2
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                ' The flag records that this species exists, so the three-component refinement
                ' after the loop can run only when its sibling 2112120 is also present.
                If idy(nsml) = 2102110 Then
                    lachyb3 = True

                    Call iadyy(2102110)
                    Actenm = 10 ^ (gk(iady))
                    Call iadyy(2113300)
                    Actalsio3 = 10 ^ (gk(iady))
                    Call iadyy(2113301)
                    Actalh3sio4 = 10 ^ (gk(iady))
                    Call iadyy(2113302)
                    Actalsio44f = 10 ^ (gk(iady))
                    Call iadyy(2113303)
                    Actalsio44 = 10 ^ (gk(iady))
                    Call iadyy(2113304)
                    Actalo4 = 10 ^ (gk(iady))
                    Call iadxx(210)
                    icl1 = iadx
                    Call iadxx(211)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(210)
                        icl1 = iadx
                        Call iadxx(211)
                        icl2 = iadx
                    End If
                    Bunalsi = t(icl1) + t(icl2)
                    If Bunalsi > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' Four of the terms depend only on Acth1, covering powers from 2 down to
                        ' -2. The leading term adds Acte1 and scales with Actenm.
                        x(icl2) = Bunalsi / (1 + Actenm * Acth1 ^ 2 * Acte1 + Actalsio3 * Acth1 ^ 2 + Actalh3sio4 * Acth1 _
                                    + Actalsio44f / Acth1 + Actalsio44 / (Acth1 ^ 2) + Actalo4 / (Acth1 ^ 2))
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"
                        If reguess(icl1) <> "n" Then
                            x(icl1) = Actenm * x(icl2) * Acth1 ^ 2 * Acte1
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If


                ' This reuses the five 21133xx constants read in the previous block but pairs
                ' component 212 with 211 instead of 210. The flag feeds the combined refinement
                ' after the loop.
                If idy(nsml) = 2112120 Then
                    lachyalsil2 = True

                    Call iadyy(2113300)
                    Actalsio3 = 10 ^ (gk(iady))
                    Call iadyy(2113301)
                    Actalh3sio4 = 10 ^ (gk(iady))
                    Call iadyy(2113302)
                    Actalsio44f = 10 ^ (gk(iady))
                    Call iadyy(2113303)
                    Actalsio44 = 10 ^ (gk(iady))
                    Call iadyy(2113304)
                    Actalo4 = 10 ^ (gk(iady))
                    Call iadyy(2112120)
                    Actalsi3al1 = 10 ^ (gk(iady))
                    Call iadyy(2123300)
                    Actal2lsio3 = 10 ^ (gk(iady))
                    Call iadyy(2123301)
                    Actal2lhsio42 = 10 ^ (gk(iady))
                    Call iadyy(2123302)
                    Actal2sio4 = 10 ^ (gk(iady))
                    Call iadxx(212)
                    icl1 = iadx
                    Call iadxx(211)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(212)
                        icl1 = iadx
                        Call iadxx(211)
                        icl2 = iadx
                    End If
                    Bunsic = t(icl1) + t(icl2)
                    If Bunsic > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' Several terms divide by Actalsi3al1*Acth1^n*Acte1^3, the same quantity
                        ' that links 212 to 211 below. They are therefore expressed relative to
                        ' x(211).
                        x(icl2) = Bunsic / (1 + Actalsi3al1 * Acth1 ^ 6 * Acte1 ^ 3 + Actalsio3 * Acth1 ^ 2 + Actalh3sio4 * Acth1 _
                                    + Actalsio44f / Acth1 + Actalsio44 / (Acth1 ^ 2) + Actalo4 / (Acth1 ^ 2) + Actal2lsio3 _
                                    / (Actalsi3al1 * Acth1 ^ 5 * Acte1 ^ 3) + Actal2lhsio42 / (Actalsi3al1 * Acth1 ^ 4 * Acte1 ^ 3) _
                                    + Actal2sio4 / (Actalsi3al1 * Acth1 ^ 4 * Acte1 ^ 3))
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"

                        If reguess(icl1) <> "n" Then
                            ' The partner is x(211) divided by the link term, the inverse of the
                            ' second denominator term, so both lines use one reaction.
                            x(icl1) = x(icl2) / (Actalsi3al1 * Acth1 ^ 6 * Acte1 ^ 3)
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                If idy(nsml) = 3603610 Then
                    Call iadyy(3603610)
                    Actalphsio3 = 10 ^ (gk(iady))
                    Call iadyy(3600000)
                    Actsi = 10 ^ (gk(iady))
                    Call iadyy(3613300)
                    Actalsio3 = 10 ^ (gk(iady))
                    Call iadyy(3613302)
                    Actalo4 = 10 ^ (gk(iady))
                    Call iadyy(3613303)
                    Actalso4 = 10 ^ (gk(iady))
                    '                   added guess for neutral dimer species
                    Call iadxx(360)
                    icl1 = iadx
                    Call iadxx(361)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(360)
                        icl1 = iadx
                        Call iadxx(361)
                        icl2 = iadx
                    End If

                    ' Here the pooled total counts component 360 twice, so the balance is
                    ' quadratic: Aker*x^2 + Bksm*x + Cksm = 0, with Cksm = -(2*t360 + t361). For
                    ' example, Aker 2, Bksm 1 and Cksm -1 give x = (-1 + 3)/4 = 0.5, and 2*0.25 +
                    ' 0.5 = 1 matches the total.
                    Aker = 2 * Actalphsio3 * Acth1 ^ 4 * Acte1 ^ 2
                    Bksm = 1 + Actsi * Math.Sqrt(Actalphsio3) * Acth1 ^ 2 * Acte1 ^ 2 + Actalsio3 * Acth1 ^ 2 _
                                + Actalo4 * Acth1 + Actalso4 / Acth1
                    Cksm = -1 * (2 * t(icl1) + t(icl2))
                    ' Cksm is minus the weighted total, so -Cksm is the positive total checked
                    ' against the zero threshold.
                    If -Cksm > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' The positive root of the quadratic is taken; Aker and Bksm are positive
                        ' whenever the constants and activities are.
                        x(icl2) = (-Bksm + Math.Sqrt(Bksm ^ 2 - 4 * Aker * Cksm)) / (2 * Aker)
                        ' When the root underflows or cancels to nothing, the linear estimate
                        ' -Cksm/Bksm, which ignores the squared term, is used instead.
                        If x(icl2) <= 1.0E-310 Then x(icl2) = -Cksm / Bksm
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"
                        If reguess(icl1) <> "n" Then
                            ' The partner is Aker/2 times x(361)^2. Twice this value is exactly
                            ' the quadratic term, so the pooled balance holds for both components.
                            x(icl1) = Actalphsio3 * (x(icl2) ^ 2) * Acth1 ^ 4 * Acte1 ^ 2
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                If idy(nsml) = 2302310 Then
                    Call iadyy(2302310)
                    Actal = 10 ^ (gk(iady))

                    Call iadyy(2313300)
                    Actalo3 = 10 ^ (gk(iady))

                    Call iadyy(2313301)
                    Actalso4 = 10 ^ (gk(iady))
                    Call iadyy(2313302)
                    Actalf = 10 ^ (gk(iady))
                    Call iadyy(2313303)
                    Actalf2 = 10 ^ (gk(iady))
                    Call iadyy(2313304)
                    Actalof5 = 10 ^ (gk(iady))

                    '   adding a guess for neutral AlFe(OH)4 species
                    Call iadxx(230)
                    icl1 = iadx
                    Call iadxx(231)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(230)
                        icl1 = iadx
                        Call iadxx(231)
                        icl2 = iadx
                    End If

                    ' The quadratic term for the pair 230/231 is Actalof5/Acth1^2, and Cksm here
                    ' is the plain sum of the two totals.
                    Aker = Actalof5 / (Acth1 ^ 2)
                    Bksm = 1 + Actal * Acte1 + Actalo3 / Acth1 + Actalso4 * Acth1 ^ 2 _
                                + Actalf / Acth1 ^ 3 + Actalf2 / Acth1 ^ 4
                    Cksm = -1 * (t(icl1) + t(icl2))
                    If -Cksm > 1.0E-310 And reguess(icl2) <> "n" Then
                        x(icl2) = (-Bksm + Math.Sqrt(Bksm ^ 2 - 4 * Aker * Cksm)) / (2 * Aker)
                        If x(icl2) <= 1.0E-310 Then x(icl2) = -Cksm / Bksm
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"
                        If reguess(icl1) <> "n" Then
                            ' The partner comes from Actal times x(231) times Acte1, matching the
                            ' Actal*Acte1 term in Bksm.
                            x(icl1) = Actal * x(icl2) * Acte1
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                ' This sets the flag for the combined 760/761/762 refinement and pairs 760 with
                ' 761 using four 33076xx constants.
                If idy(nsml) = 7607610 Then
                    lafe3omm = True
                    Call iadyy(7607610)
                    Actenp = 10 ^ (gk(iady))
                    Call iadyy(3307600)
                    Actalo3 = 10 ^ (gk(iady))
                    Call iadyy(3307601)
                    Actalso4 = 10 ^ (gk(iady))
                    Call iadyy(3307610)
                    Actalo42 = 10 ^ (gk(iady))
                    Call iadyy(3307611)
                    Actalppo4h = 10 ^ (gk(iady))

                    Call iadxx(760)
                    icl1 = iadx
                    Call iadxx(761)
                    icl2 = iadx

                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(760)
                        icl1 = iadx
                        Call iadxx(761)
                        icl2 = iadx
                    End If

                    Bunalsi = t(icl1) + t(icl2)

                    If Bunalsi > 1.0E-310 And reguess(icl2) > "n" Then
                        ' The denominator mixes terms in Acth1^5 to Acth1^7 times Acte1^6 with
                        ' terms in Acth1 and 1/Acth1.
                        x(icl2) = Bunalsi / (1 + Actenp * Acth1 ^ 6 * Acte1 ^ 6 + Actalo3 * Acth1 ^ 7 * Acte1 ^ 6 _
                                    + Actalso4 * Acth1 ^ 5 * Acte1 ^ 6 + Actalo42 * Acth1 + Actalppo4h / Acth1)
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"

                        If reguess(icl1) <> "n" Then
                            x(icl1) = Actenp * x(icl2) * Acth1 ^ 6 * Acte1 ^ 6
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If

                    End If
                End If

                ' This pairs 762 with 761, reusing the 761 constants, and sets the second flag
                ' needed for the combined refinement.
                If idy(nsml) = 7617620 Then
                    lafe3oalmg = True
                    Call iadyy(3307610)
                    Actalo42 = 10 ^ (gk(iady))
                    Call iadyy(3307611)
                    Actalppo4h = 10 ^ (gk(iady))
                    Call iadyy(7617620)
                    Actalph3po42 = 10 ^ (gk(iady))
                    Call iadyy(3307620)
                    Actalphpo42 = 10 ^ (gk(iady))

                    Call iadxx(762)
                    icl1 = iadx
                    Call iadxx(761)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(762)
                        icl1 = iadx
                        Call iadxx(761)
                        icl2 = iadx
                    End If

                    Bunalpo4 = t(icl1) + t(icl2)

                    If Bunalpo4 > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' Two of the terms divide by the link term Actalph3po42*Acth1^a*Acte1^2,
                        ' so they are expressed relative to x(761).
                        x(icl2) = Bunalpo4 / (1 + 1 / (Actalph3po42 * Acth1 ^ 3 * Acte1 ^ 2) + Actalo42 * Acth1 _
                                    + Actalppo4h / Acth1 + Actalphpo42 / (Actalph3po42 * Acth1 ^ 2 * Acte1 ^ 2))
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"

                        If reguess(icl1) <> "n" Then
                            ' The partner is x(761) over the link term with Acth1^3, the inverse
                            ' of the second denominator term.
                            x(icl1) = x(icl2) / (Actalph3po42 * Acth1 ^ 3 * Acte1 ^ 2)
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                ' The pair 740/741 takes eight constants; the pairing term for the 740 partner is
                ' Actenp*Acth1^3*Acte1^2.
                If idy(nsml) = 7407410 Then
                    Call iadyy(7407410)
                    Actenp = 10 ^ (gk(iady))
                    Call iadyy(7403302)
                    Actalsio42 = 10 ^ (gk(iady))

                    Call iadyy(7400020)
                    Actalo4 = 10 ^ (gk(iady))

                    Call iadyy(7403301)
                    Actalso4 = 10 ^ (gk(iady))
                    Call iadyy(7403300)
                    Actalf2 = 10 ^ (gk(iady))

                    Call iadyy(7400021)
                    Actalppo4 = 10 ^ (gk(iady))
                    Call iadyy(7413300)
                    Actalph2sio43 = 10 ^ (gk(iady))
                    Call iadyy(7410021)
                    Actalph2po4 = 10 ^ (gk(iady))

                    Call iadxx(740)
                    icl1 = iadx
                    Call iadxx(741)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(740)
                        icl1 = iadx
                        Call iadxx(741)
                        icl2 = iadx
                    End If
                    Bunalph2po4 = t(icl1) + t(icl2)
                    If Bunalph2po4 > 1.0E-310 And reguess(icl2) <> "n" Then
                        x(icl2) = Bunalph2po4 / (1 + Actenp * Acth1 ^ 3 * Acte1 ^ 2 + Actalsio42 * Actenp * Acth1 ^ 4 * Acte1 ^ 2 _
                                        + Actalo4 * Actenp * Acth1 ^ 2 * Acte1 ^ 2 + Actalso4 * Actenp * Acth1 ^ 2 * Acte1 ^ 2 _
                                        + Actalf2 * Actenp * Acth1 ^ 4 * Acte1 ^ 2 + Actalppo4 * Actenp * Acth1 ^ 3 * Acte1 ^ 2 _
                                        + Actalph2sio43 * Acth1 ^ 2 + Actalph2po4)
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"
                        If reguess(icl1) <> "n" Then
                            x(icl1) = Actenp * x(icl2) * Acth1 ^ 3 * Acte1 ^ 2
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

                ' The pair 870/871 takes six constants. Four of them depend on Acth1 alone, while
                ' Actene3 also scales with the pairing term.
                If idy(nsml) = 8708710 Then
                    Call iadyy(8708710)
                    Actech = 10 ^ (gk(iady))
                    Call iadyy(8703300)
                    Actene3 = 10 ^ (gk(iady))
                    Call iadyy(8713300)
                    Actal = 10 ^ (gk(iady))
                    Call iadyy(8713301)
                    Actal2 = 10 ^ (gk(iady))
                    Call iadyy(8713302)
                    Actal3 = 10 ^ (gk(iady))
                    Call iadyy(8713303)
                    Actal4 = 10 ^ (gk(iady))
                    Call iadxx(870)
                    icl1 = iadx
                    Call iadxx(871)
                    icl2 = iadx
                    If icl1 > icl2 Then
                        Call excol(icl1, icl2)
                        Call iadxx(870)
                        icl1 = iadx
                        Call iadxx(871)
                        icl2 = iadx
                    End If
                    Bunalch4 = t(icl1) + t(icl2)
                    If Bunalch4 > 1.0E-310 And reguess(icl2) <> "n" Then
                        ' The Actal..Actal4 terms decrease in Acth1 power from 3 down to -1.
                        x(icl2) = Bunalch4 / (1 + Actech * Acth1 ^ 3 * Acte1 ^ 2 + Actene3 * Actech * Acth1 ^ 2 * Acte1 ^ 2 _
                                    + Actal * Acth1 ^ 3 + Actal2 * Acth1 ^ 2 + Actal3 * Acth1 + Actal4 / Acth1)
                        gx(icl2) = Log10(x(icl2))
                        reguess(icl2) = "r"
                        If reguess(icl1) <> "n" Then
                            x(icl1) = Actech * x(icl2) * Acth1 ^ 3 * Acte1 ^ 2
                            gx(icl1) = Log10(x(icl1))
                            reguess(icl1) = "r"
                        End If
                    End If
                End If

            Next nsml

            '       added guess for AlFe(OH)7 species
            If lachyb3 And lachyalsil2 Then
                Call iadxx(210)
                icl1 = iadx
                Call iadxx(211)
                icl2 = iadx
                Call iadxx(212)
                icl3 = iadx
                Call iadyy(2102110)
                Actenm = 10 ^ (gk(iady))
                Call iadyy(2113300)
                Actalsio3 = 10 ^ (gk(iady))
                Call iadyy(2113301)
                Actalh3sio4 = 10 ^ (gk(iady))
                Call iadyy(2113302)
                Actalsio44f = 10 ^ (gk(iady))
                Call iadyy(2113303)
                Actalsio44 = 10 ^ (gk(iady))
                Call iadyy(2113304)
                Actalo4 = 10 ^ (gk(iady))
                Call iadyy(2112120)
                Actalsi3al1 = 10 ^ (gk(iady))
                Call iadyy(2123300)
                Actal2lsio3 = 10 ^ (gk(iady))
                Call iadyy(2123301)
                Actal2lhsio42 = 10 ^ (gk(iady))
                Call iadyy(2123302)
                Actal2sio4 = 10 ^ (gk(iady))
                ' Both checks leave components 210 and 212 in columns before 211, re-reading
                ' positions after any swap as in the pair blocks.
                If icl1 > icl2 Then
                    Call excol(icl1, icl2)
                    Call iadxx(210)
                    icl1 = iadx
                    Call iadxx(211)
                    icl2 = iadx
                End If
                If icl3 > icl2 Then
                    Call excol(icl3, icl2)
                    Call iadxx(212)
                    icl3 = iadx
                    Call iadxx(211)
                    icl2 = iadx
                End If
                ' This pools all three totals. After the swaps, t has moved with the columns, so
                ' the sum uses the current positions.
                Bunsio2 = t(icl1) + t(icl2) + t(icl3)
                If Bunsio2 > 1.0E-310 And reguess(icl2) <> "n" Then
                    x(icl2) = Bunsio2 / (1 + Actenm * Acth1 ^ 2 * Acte1 + Actalsio3 * Acth1 ^ 2 + Actalh3sio4 * Acth1 _
                                + Actalsio44f / Acth1 + Actalsio44 / Acth1 ^ 2 + Actalo4 / Acth1 ^ 2 _
                                + 1 / (Actalsi3al1 * Acth1 ^ 6 * Acte1 ^ 3) + Actal2lsio3 / (Actalsi3al1 _
                                * Acth1 ^ 5 * Acte1 ^ 3) + Actal2lhsio42 / (Actalsi3al1 * Acth1 ^ 4 * Acte1 ^ 3) _
                                + Actal2sio4 / (Actalsi3al1 * Acth1 ^ 4 * Acte1 ^ 3))
                    gx(icl2) = Log10(x(icl2))
                    reguess(icl2) = "r"
                End If
            End If

            ' This is the same three-component refinement for 760, 761 and 762, combining the two
            ' pair denominators over the pooled total. Only x(761) is replaced.
            If lafe3omm And lafe3oalmg Then
                Call iadyy(7607610)
                Actenp = 10 ^ (gk(iady))
                Call iadyy(3307600)
                Actalo3 = 10 ^ (gk(iady))
                Call iadyy(3307601)
                Actalso4 = 10 ^ (gk(iady))
                Call iadyy(3307610)
                Actalo42 = 10 ^ (gk(iady))
                Call iadyy(3307611)
                Actalppo4h = 10 ^ (gk(iady))
                Call iadyy(7617620)
                Actalph3po42 = 10 ^ (gk(iady))
                Call iadyy(3307620)
                Actalphpo42 = 10 ^ (gk(iady))

                Call iadxx(760)
                icl1 = iadx
                Call iadxx(761)
                icl2 = iadx
                Call iadxx(762)
                icl3 = iadx
                If icl1 > icl2 Then
                    Call excol(icl1, icl2)
                    Call iadxx(760)
                    icl1 = iadx
                    Call iadxx(761)
                    icl2 = iadx
                End If
                If icl3 > icl2 Then
                    Call excol(icl3, icl2)
                    Call iadxx(762)
                    icl3 = iadx
                    Call iadxx(761)
                    icl2 = iadx
                End If

                Bunalsi = t(icl1) + t(icl2) + t(icl3)

                If Bunalsi > 1.0E-310 And reguess(icl2) <> "n" Then
                    x(icl2) = Bunalsi / (1 + Actenp * Acth1 ^ 6 * Acte1 ^ 6 + 1 / (Actalph3po42 * Acth1 ^ 3 * Acte1 ^ 2) _
                                + Actalo3 * Acth1 ^ 7 * Acte1 ^ 6 + Actalso4 * Acth1 ^ 5 * Acte1 ^ 6 _
                                + Actalo42 * Acth1 + (Actalppo4h / Acth1) + (Actalphpo42 / (Actalph3po42 * Acth1 ^ 2 * Acte1 ^ 2)))
                    gx(icl2) = Log10(x(icl2))
                    reguess(icl2) = "r"
                End If
            End If

        End If

        ' The heading is printed once, on the first "r" entry, whatever detout is. Each name and
        ' log activity is written only when detout is 0.
        N1 = 0
        For N5 = 1 To nnn
            If reguess(N5) = "r" Then
                N1 = N1 + 1
                If N1 = 1 Then PrintLine(6, "Improved activity guesses prior to first iteration:")
                ' The species row carrying this component's id supplies the display name.
                Call iadyy(idx(N5))
                N2 = iady
                If detout = 0 Then WriteLine(6, "Log activity:", namn(N2), gx(N5))
            End If
        Next N5
    End Sub

    ''' <summary>
    ''' Makes a first activity guess for each component on its own. The component's total is divided
    ''' by one plus the sum of equilibrium terms, in powers of actH (and actE for component 60),
    ''' built from the constants of the species that id selects. Some ids then apply fixed scale
    ''' factors or caps in suspension mode (idom 5 or 6). Components with no total or with reguess
    ''' "n" are skipped, and components with ids not listed keep their current x.
    ''' </summary>
    Public Sub guess1(ByRef actE As Double, ByRef actH As Single)

        Dim A2, Aq, B0, Cq As Double
        Dim i44 As Integer
        Dim Acth1, Actsi, Actal, Actco12, Actco13, Actch4, Actfe, Actfe2, Actfe3, Actfe4, Actfe3w As Double
        Dim Actenm, Actalohw2, Actalohw3, Actsio3, Actso4, Actf, Actf2, Actf3, Actcl, Actbr, Actno3 As Double
        Dim Actalsio3, Actalso4, Actalf, Actalo3, Actfe9oh, Actoh, ActCO3 As Double
        Dim Actalo42, Actalppo4h, Actalppo4, Actalsio42, Actalo4, Actalf2 As Double
        Dim Bunsi, Bunch4, Bunch3, Bunfe3, Buncal, Buncalw, Bunfe2, Bunsio3, Bunal3, Bunsio4, bunai As Double
        Dim Bunoh4, bunal, bunY, Bunalo4, Bunno3, bunal4 As Double

        ' Components are visited in column order. That matters for the 281 branch, which reads x
        ' of component 732 as it stands at that moment.
        For i44 = 1 To nnn

            ' These locals are cleared on every pass, so values found for one component never leak
            ' into the next component's expressions.
            Acth1 = 0
            Actfe3w = 0
            Buncalw = 0
            Bunoh4 = 0
            Actalf = 0

            ' Zero totals, or totals at or below 1e-310, are skipped, as are entries the caller
            ' marked "n". Jumping to label 600 continues with the next component.
            If t(i44) <= 1.0E-310 Or reguess(i44) = "n" Then GoTo 600

            If idx(i44) = 140 Then
                Call iadyy(3301400)
                Acth1 = 10 ^ (gk(iady))
                Call iadyy(3301401)
                Actsi = 10 ^ (gk(iady))

                Bunsi = t(i44)
                If Bunsi > 1.0E-310 Then
                    ' For example, constants 10 and 100 with actH 0.1 give a denominator of 1 + 1
                    ' + 1 = 3, so x is one third of the total.
                    x(i44) = Bunsi / (1 + Acth1 * actH + Actsi * actH ^ 2)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 580 Then
                '           Setting initial guess for Si(OH)3O-
                Call iadyy(3305800)
                Acth1 = 10 ^ (gk(iady))
                Call iadyy(3305801)
                Actsi = 10 ^ (gk(iady))
                Call iadyy(3305802)
                Actal = 10 ^ (gk(iady))

                Bunsi = t(i44)
                If Bunsi > 1.0E-310 Then
                    x(i44) = Bunsi / (1 + Acth1 * actH + Actsi * actH ^ 2 + Actal * actH ^ 3)
                    '                   this is an attempt to correct an overestimate of Si(OH)3O- at pH <6
                    If sc_solcon(1) > 0 And Log10(actH) > -6 Then x(i44) = x(i44) * 0.001
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 903 Then
                ' Setting initial guess for C
                Call iadyy(9033301)
                Actco12 = 10 ^ (gk(iady))
                Call iadyy(9033302)
                Actco13 = 10 ^ (gk(iady))
                Call iadyy(9033303)
                Actch4 = 10 ^ (gk(iady))
                Bunch4 = t(i44)
                If Bunch4 > 1.0E-310 Then
                    ' This combines terms in actH, actH^3 and 1/actH over component 903's total.
                    x(i44) = Bunch4 / (1 + Actco12 * actH + Actco13 * actH ^ 3 + Actch4 / actH)
                    ' Above a total of 1e-4 the guess is rescaled in tiers. For example, a total
                    ' of 2e-3 with x 1e-3 becomes 1e-3*0.0005/2e-3 = 2.5e-4. Totals up to 1e-4
                    ' keep the plain mass-balance value.
                    If Bunch4 > 0.0001 And Bunch4 < 0.0005 Then
                        x(i44) = x(i44) * 0.0001 / Bunch4
                    ElseIf Bunch4 >= 0.0005 And Bunch4 < 0.001 Then
                        x(i44) = x(i44) * 0.0003 / Bunch4
                    ElseIf Bunch4 >= 0.001 Then
                        x(i44) = x(i44) * 0.0005 / Bunch4
                    End If
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 30 Then
                '           Setting initial guess for Fe3+
                Call iadyy(303300)
                Acth1 = 10 ^ (gk(iady))
                Call iadyy(303301)
                Actfe2 = 10 ^ (gk(iady))

                Call iadyy(303303)
                Actfe4 = 10 ^ (gk(iady))

                Call iadyy(303302)
                Actfe3 = 10 ^ (gk(iady))

                Bunfe3 = t(i44)
                If Bunfe3 > 1.0E-310 Then
                    x(i44) = Bunfe3 / (1 + Acth1 / actH + Actfe2 / actH ^ 2 + Actfe4 / actH ^ 3 + Actfe3 / actH ^ 4)
                    ' A2 is a cap that falls with actH cubed: actH 1e-5 gives 1e8*1e-15 = 1e-7. In
                    ' suspension mode (idom 5 or 6) the guess is capped there, and otherwise cut a
                    ' thousandfold.
                    A2 = 100000000.0# * actH ^ 3
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then
                        If x(i44) > A2 Then
                            x(i44) = A2
                        Else
                            x(i44) = x(i44) * 0.001
                        End If
                        ' This gives a further tenfold cut when actH is below 1e-6.
                        If Log10(actH) < -6 Then x(i44) = x(i44) * 0.1
                    End If
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 732 Then
                ' Setting initial guess for Fe(OH)3
                Call iadyy(3307320)
                Actfe2 = 10 ^ (gk(iady))
                Buncal = t(i44)
                If Buncal > 1.0E-310 Then
                    x(i44) = Buncal / (1 + Actfe2 * actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 730 Then
                ' Setting initial guess for Fe(OH)4
                Call iadyy(3307300)
                Actfe3 = 10 ^ (gk(iady))
                Bunfe3 = t(i44)
                If Bunfe3 > 1.0E-310 Then
                    x(i44) = Bunfe3 / (1 + Actfe3 * actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 281 Then
                ' Setting initial guess for Fe(OH)-
                Call iadyy(2813300)
                Actfe = 10 ^ (gk(iady))
                Call iadyy(2813301)
                Actfe2 = 10 ^ (gk(iady))
                Call iadyy(2813302)
                Actfe3 = 10 ^ (gk(iady))
                Call iadyy(2813303)
                Actfe4 = 10 ^ (gk(iady))
                Call iadyy(2813304)
                Actal = 10 ^ (gk(iady))
                Call iadyy(2813305)
                Actsi = 10 ^ (gk(iady))
                Call iadyy(2817320)
                Actfe3w = 10 ^ (gk(iady))
                ' When constant 2817320 is positive, the current activity of component 732 enters
                ' the denominator as an extra sink for this component.
                If Actfe3w > 0 Then
                    Call iadxx(732)
                    Buncalw = x(iadx)
                End If

                Bunfe2 = t(i44)
                If Bunfe2 > 1.0E-310 Then
                    ' actH^(4/3) is a fractional power, because 4/3 is floating division in Visual
                    ' Basic.
                    x(i44) = Bunfe2 / (1 + Actfe / actH + Actfe2 / actH ^ 2 + Actfe3 / actH ^ 3 + Actfe4 / actH ^ 4 _
                                + Actal / actH + Actsi / actH ^ (4 / 3) + Actfe3w * Buncalw)
                    ' The cap here is 100*actH^3, a million times lower than the one used for
                    ' component 30.
                    A2 = 100.0# * actH ^ 3
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then
                        If x(i44) > A2 Then
                            x(i44) = A2
                        Else
                            x(i44) = x(i44) * 0.001
                        End If
                        If Log10(actH) < -6 Then x(i44) = x(i44) * 0.1
                    End If
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 280 Then
                ' Setting initial guess for Fe(OH)2
                Call iadyy(2803300)
                Actfe3 = 10 ^ (gk(iady))
                Call iadyy(2803302)
                Actsi = 10 ^ (gk(iady))
                Bunfe2 = t(i44)
                If Bunfe2 > 1.0E-310 Then
                    x(i44) = Bunfe2 / (1 + Actfe3 / actH + Actsi / actH ^ 2)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 470 Then
                '           Setting initial guess for Cr(OH)3-
                Call iadyy(4703300)
                Actfe3 = 10 ^ (gk(iady))
                Call iadyy(4703301)
                ' When species 4703301 is absent, iady is 0 and its term is dropped by setting the
                ' constant to 0. Later branches use the same guard for optional constants.
                If iady <> 0 Then
                    Actsi = 10 ^ (gk(iady))
                Else
                    Actsi = 0
                End If

                Bunfe2 = t(i44)
                If Bunfe2 > 1.0E-310 Then
                    x(i44) = Bunfe2 / (1 + Actfe3 / actH + Actsi / actH ^ 3)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 61 Then
                '           Setting initial guess for AlSiO3+
                Call iadyy(3300610)
                Actenm = 10 ^ (gk(iady))
                Call iadyy(3300611)
                Actalohw2 = 10 ^ (gk(iady))
                Call iadyy(3300612)
                Actalohw3 = 10 ^ (gk(iady))

                Bunsio3 = t(i44)
                If Bunsio3 > 1.0E-310 Then
                    x(i44) = Bunsio3 / (1 + Actenm * actH + Actalohw2 * actH ^ 2 + Actalohw3 * actH ^ 3)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 60 Then
                ' Setting initial guess for Al+3
                Call iadyy(3300600)
                Actsio3 = 10 ^ (gk(iady))
                Call iadyy(3300601)
                Actso4 = 10 ^ (gk(iady))
                Call iadyy(3300602)
                Actf = 10 ^ (gk(iady))
                Call iadyy(3300603)
                Actf2 = 10 ^ (gk(iady))

                Bunal3 = t(i44)
                If Bunal3 > 1.0E-310 Then
                    ' Acth1 is the loop-local variable, not an activity. It was cleared at the
                    ' start of this pass and is not set in this branch.
                    x(i44) = Bunal3 / (1 + Acth1 * actE ^ 2 * actH ^ 2 + Actsio3 / actH + Actso4 / actH ^ 2 _
                                + Actf / actH ^ 3 + Actf2 * actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 211 Then
                ' Setting initial guess for AlOH+2
                Call iadyy(2113300)
                Actsio3 = 10 ^ (gk(iady))
                Call iadyy(2113301)
                Actso4 = 10 ^ (gk(iady))
                Call iadyy(2113302)
                Actf = 10 ^ (gk(iady))
                Call iadyy(2113303)
                Actf3 = 10 ^ (gk(iady))

                Bunsio4 = t(i44)
                If Bunsio4 > 1.0E-310 Then
                    x(i44) = Bunsio4 / (1 + Actsio3 * actH ^ 2 + Actso4 * actH + Actf / actH + Actf3 / actH ^ 2)
                    ' In suspension mode the cap is linear in actH (0.01*actH), with a hundredfold
                    ' cut once actH is below 1e-7.
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then
                        A2 = 0.01 * actH
                        If x(i44) > A2 Then
                            x(i44) = A2
                        Else
                            x(i44) = x(i44) * 0.001
                        End If
                        If Log10(actH) < -7 Then x(i44) = x(i44) * 0.01
                    End If
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 212 Then
                ' Setting initial guess for AlOH2+
                Call iadyy(2123300)
                Actcl = 10 ^ (gk(iady))
                Call iadyy(2123301)
                Actbr = 10 ^ (gk(iady))
                Call iadyy(2123302)
                Actno3 = 10 ^ (gk(iady))

                bunai = t(i44)
                If bunai > 1.0E-310 Then
                    x(i44) = bunai / (1 + Actcl * actH + Actbr * actH ^ 2 + Actno3 * actH ^ 2)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 361 Then
                ' Setting initial guess for HSiO3-
                Call iadyy(3613300)
                Actalsio3 = 10 ^ (gk(iady))
                Call iadyy(3613302)
                Actalso4 = 10 ^ (gk(iady))

                Bunsio3 = t(i44)
                If Bunsio3 > 1.0E-310 Then
                    x(i44) = Bunsio3 / (1 + Actalsio3 * actH ^ 2 + Actalso4 * actH + Actalf / actH)
                    ' In suspension mode the guess is cut by seven orders of magnitude.
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then x(i44) = x(i44) * 0.0000001
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 360 And actE <> 0# Then
                '           Setting initial guess for Si(OH)4
                Call iadyy(3600000)
                If iady = 0 Then GoTo 600
                Actsi = 10 ^ (gk(iady))
                ' This solves Aq*r^2 + 2*r - 2*t = 0 for r and then stores r squared. For example,
                ' Aq 1 and t 4 give r = (-2 + 6)/2 = 2 and x = 4.
                Aq = Actsi * actE
                B0 = 2
                Cq = -2 * t(i44)
                x(i44) = (-B0 + Math.Sqrt(B0 ^ 2 - 4 * Aq * Cq)) / (2 * Aq)
                ' When the root vanishes numerically, the linear estimate t is used; squaring it
                ' gives t^2.
                If Math.Abs(x(i44)) <= 1.0E-310 Then x(i44) = -Cq / B0
                x(i44) = x(i44) ^ 2
                gx(i44) = Log10(x(i44))
                reguess(i44) = "r"
            ElseIf idx(i44) = 231 Then
                '           Setting initial guess for AlFe(OH)4-
                Call iadyy(2313300)
                Actalo3 = 10 ^ (gk(iady))
                Call iadyy(2313301)
                If iady <> 0 Then
                    Actalso4 = 10 ^ (gk(iady))
                Else
                    Actalso4 = 0
                End If
                Call iadyy(2313302)
                If iady <> 0 Then
                    Actf = 10 ^ (gk(iady))
                Else
                    Actf = 0
                End If
                Call iadyy(2313303)
                If iady <> 0 Then
                    Actf2 = 10 ^ (gk(iady))
                Else
                    Actf2 = 0
                End If
                Call iadyy(2311400)
                If iady <> 0 Then
                    Actfe9oh = 10 ^ (gk(iady))
                Else
                    Actfe9oh = 0
                End If


                ' Bunoh4 is 0 unless Actfe3w is positive, and in that case the current activity of
                ' component 140 is added as a sink.
                If Actfe3w > 0 Then
                    Call iadxx(140)
                    Bunoh4 = x(iadx)
                End If

                bunal = t(i44)
                If bunal > 1.0E-310 Then
                    x(i44) = bunal / (1 + Actalo3 / actH + Actalso4 / actH ^ 2 + Actf / actH ^ 3 + Actf2 / actH ^ 4 _
                                + Actfe9oh * Bunoh4)
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then

                        ' The suspension-mode cap is 1e7*actH^2.
                        A2 = 10000000.0# * actH ^ 2
                        If x(i44) > A2 Then
                            x(i44) = A2
                        Else
                            x(i44) = x(i44) * 0.001
                        End If
                        If Log10(actH) < -7 Then x(i44) = x(i44) * 0.01
                    End If
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 950 Then
                '           Setting initial guess for Y+2
                Call iadyy(9503300)
                Actoh = 10 ^ (gk(iady))
                Call iadyy(9503301)
                If iady <> 0 Then
                    Actf = 10 ^ (gk(iady))
                Else
                    Actf = 0
                End If
                Call iadyy(9503302)
                If iady <> 0 Then
                    Actso4 = 10 ^ (gk(iady))
                Else
                    Actso4 = 0
                End If
                Call iadyy(9503303)
                If iady <> 0 Then
                    ActCO3 = 10 ^ (gk(iady))
                Else
                    ActCO3 = 0
                End If

                bunY = t(i44)
                If bunY > 1.0E-310 Then
                    x(i44) = bunY / (1 + Actoh / actH + Actf / actH ^ 2 + Actso4 / actH ^ 3 + ActCO3 / actH ^ 4)
                    ' In suspension mode the guess is cut a hundredfold; nothing else is capped.
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then x(i44) = x(i44) * 0.01
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If

            ElseIf idx(i44) = 600 Then
                '           Setting initial guess for Al3-
                If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then x(i44) = x(i44) * 0.01
                gx(i44) = Log10(x(i44))
                reguess(i44) = "r"
            ElseIf idx(i44) = 600 Then
                '           Setting initial guess for AlOH2-
                Call iadyy(6003300)
                Actoh = 10 ^ (gk(iady))
                Call iadyy(6003301)
                If iady <> 0 Then
                    Actcl = 10 ^ (gk(iady))
                Else
                    Actcl = 0
                End If
                Call iadyy(6003302)
                If iady <> 0 Then
                    Actno3 = 10 ^ (gk(iady))
                Else
                    Actno3 = 0
                End If

                bunal = t(i44)
                If bunal > 1.0E-310 Then
                    x(i44) = bunal / (1 + Actoh / actH + Actcl / actH ^ 2 + Actno3 / actH ^ 3)
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then
                        A2 = 1000000.0# * actH ^ 2
                        If x(i44) > A2 Then
                            x(i44) = A2
                        Else
                            x(i44) = x(i44) * 0.01
                        End If
                        If Log10(actH) < -7 Then x(i44) = x(i44) * 0.1
                    End If
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 760 Then
                '           Setting initial guesses for alo4-
                Call iadyy(3307600)
                Actalo3 = 10 ^ (gk(iady))
                Call iadyy(3307601)
                Actalso4 = 10 ^ (gk(iady))

                Bunalo4 = t(i44)
                If Bunalo4 > 1.0E-310 Then
                    ' Terms in actH and 1/actH only.
                    x(i44) = Bunalo4 / (1 + Actalo3 * actH + Actalso4 / actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 761 Then
                '           Setting initial guesses for alo42-
                Call iadyy(3307610)
                Actalo42 = 10 ^ (gk(iady))
                Call iadyy(3307611)
                Actalppo4h = 10 ^ (gk(iady))

                Bunalo4 = t(i44)
                If Bunalo4 > 1.0E-310 Then
                    x(i44) = Bunalo4 / (1 + Actalo42 * actH + Actalppo4h / actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 762 Then
                Call iadyy(3307620)
                Actalppo4 = 10 ^ (gk(iady))
                '           Setting initial guesses for alo4+
                Bunalo4 = t(i44)
                If Bunalo4 > 1.0E-310 Then
                    x(i44) = Bunalo4 / (1 + Actalppo4 * actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 740 Then
                '           Setting initial guesses for Al3+
                Call iadyy(7403302)
                Actalsio42 = 10 ^ (gk(iady))
                Call iadyy(7400020)
                Actalo4 = 10 ^ (gk(iady))
                Call iadyy(7403301)
                Actalso4 = 10 ^ (gk(iady))
                Call iadyy(7403300)
                Actalf2 = 10 ^ (gk(iady))
                Call iadyy(7400021)
                Actalppo4 = 10 ^ (gk(iady))

                Bunalo4 = t(i44)
                If Bunalo4 > 1.0E-310 Then
                    ' The final term is a plain constant, independent of actH.
                    x(i44) = Bunalo4 / (1 + Actalsio42 * actH + Actalo4 / actH + Actalso4 / actH + Actalf2 * actH _
                                + Actalppo4)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 741 Then
                '           Setting initial guesses for al(oh)2+
                Call iadyy(7413300)
                Actalo42 = 10 ^ (gk(iady))
                Call iadyy(7410021)
                Actalppo4h = 10 ^ (gk(iady))

                Bunalo4 = t(i44)
                If Bunalo4 > 1.0E-310 Then
                    x(i44) = Bunalo4 / (1 + Actalo42 * actH ^ 2 + Actalppo4h)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 870 Then
                ' Setting initial guess for Ch4
                Call iadyy(8703300)
                Actoh = 10 ^ (gk(iady))
                Bunch4 = t(i44)
                If Bunch4 > 1.0E-310 Then
                    x(i44) = Bunch4 / (1 + Actoh / actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 871 Then
                ' Setting initial guess for Ch3
                Call iadyy(8713300)
                Actcl = 10 ^ (gk(iady))
                Call iadyy(8713301)
                Actbr = 10 ^ (gk(iady))
                Call iadyy(8713302)
                Actno3 = 10 ^ (gk(iady))
                Call iadyy(8713303)
                Actso4 = 10 ^ (gk(iady))
                Bunch3 = t(i44)
                If Bunch3 > 1.0E-310 Then
                    x(i44) = Bunch3 / (1 + Actcl * actH ^ 3 + Actbr * actH ^ 2 + Actno3 * actH + Actso4 / actH)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 891 Then
                '           Setting initial guess for Y-
                Call iadyy(8913300)
                Actcl = 10 ^ (gk(iady))
                Call iadyy(8913301)
                Actbr = 10 ^ (gk(iady))
                Bunno3 = t(i44)
                If Bunno3 > 1.0E-310 Then
                    x(i44) = Bunno3 / (1 + Actcl / actH + Actbr / actH ^ 4)
                    ' Dividing by 0.0001 raises the suspension-mode guess ten-thousandfold.
                    If (idom = 5 Or idom = 6) And SHM_Mode = "Suspension" Then x(i44) = x(i44) / 0.0001
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            ElseIf idx(i44) = 770 Then
                '           Setting initial guess for al(oh)4-
                Call iadyy(3307701)
                Actoh = 10 ^ (gk(iady))
                bunal4 = t(i44)
                If bunal4 > 1.0E-310 Then
                    ' A single term in actH squared.
                    x(i44) = bunal4 / (1 + Actoh / actH ^ 2)
                    gx(i44) = Log10(x(i44))
                    reguess(i44) = "r"
                End If
            End If

600:    Next i44

    End Sub

    ''' <summary>
    ''' Swaps two component columns in every shared array indexed by column: id, activity, log
    ''' activity, total, dissolved flag, and the a and B columns over all rows of the six blocks.
    ''' Callers re-query indices by id afterwards, because the ids have moved. The ByRef arguments
    ''' themselves are not changed.
    ''' </summary>
    Public Sub excol(ByRef Jjex As Integer, ByRef J0ex As Integer)
        Dim Ianumr, isis, NH As Integer
        Dim ts As Double
        Dim tg As String

        ' The row count covers every block so that no matrix row keeps stale coefficients for the
        ' moved columns.
        Ianumr = nn(1) + nn(2) + nn(3) + nn(4) + nn(5) + nn(6)

        isis = idx(J0ex) : idx(J0ex) = idx(Jjex) : idx(Jjex) = isis
        ts = x(J0ex) : x(J0ex) = x(Jjex) : x(Jjex) = ts
        ts = gx(J0ex) : gx(J0ex) = gx(Jjex) : gx(Jjex) = ts
        ts = t(J0ex) : t(J0ex) = t(Jjex) : t(Jjex) = ts
        tg = tdissolved(J0ex) : tdissolved(J0ex) = tdissolved(Jjex) : tdissolved(Jjex) = tg
        For NH = 1 To Ianumr
            ts = a(NH, J0ex) : a(NH, J0ex) = a(NH, Jjex) : a(NH, Jjex) = ts
            ts = B(NH, J0ex) : B(NH, J0ex) = B(NH, Jjex) : B(NH, Jjex) = ts
        Next NH
    End Sub

    ''' <summary>
    ''' Decides which component each fixed-activity row (blocks 3 and 4) will eliminate. Rows whose
    ''' only contributing component is unfixed take it directly, and the choice spreads through rows
    ''' left with one unfixed component. Remaining ties are broken greedily according to fix_mthd.
    ''' Idfixed and Bklut end up as parallel lists of component id and row id, in the order they
    ''' were fixed, and AqTransform uses them to eliminate.
    ''' </summary>
    Public Sub solid()
        Dim Minm As Double
        Dim Mfl, Lyz, Iu As Integer
        Dim Nsml, Im2, Lnn As Integer
        Dim Nin As Short
        Dim L(,) As Integer
        Dim Jcxt1(100) As Integer
        Dim Ibcxt(100) As Integer
        Dim Bklut(100) As Integer
        Dim Ia, Isp, Jj As Integer
        Dim Lylk As Boolean
        Dim Ix, Mm, Jclnn As Integer
        Dim Jcxt(100) As Integer
        Dim Ifrmcn2 As Boolean
        Dim Kfx, Ncomp As Integer
        Dim Ll(100) As Integer
        Dim Ibcxt1(100) As Integer
        Dim Kclnn As Integer
        Dim Dlkmin As Integer
        Dim Icrtn As Double

        ' This resets all working lists. Idfixed is shared and must be cleared because AqTransform
        ' reads it by position.
        Array.Clear(Bklut, 0, Bklut.Length)
        Array.Clear(Idfixed, 0, Idfixed.Length)
        Array.Clear(Ibcxt, 0, Ibcxt.Length)
        Array.Clear(Jcxt, 0, Jcxt.Length)
        Erase L
        Array.Clear(Jcxt1, 0, Jcxt1.Length)
        Array.Clear(Ibcxt1, 0, Ibcxt1.Length)
        Array.Clear(Ll, 0, Ll.Length)

        ' With no rows in blocks 3 and 4 there is nothing to eliminate, so only the index lists
        ' are rebuilt.
        Jclnn = nn(3) + nn(4)
        If Jclnn = 0 Then
            Call pointer()
            Exit Sub
        End If

        Im2 = nn(1) + nn(2) + 1
        Lnn = nn(1) + nn(2) + nn(3) + nn(4)
        Nxf = 0
        Ix = 0
        Mm = Lnn - Im2 + 1
        ' Each row holds at most 18 contributing components; a row with more would overrun L.
        ReDim L(Mm, 18)
        For Nsml = Im2 To Lnn
            Ix = Ix + 1
            Ibcxt(Ix) = idy(Nsml)
            Jcxt(Ix) = 0
            For Ia = 1 To nnn
                ' Coefficients below 0.001 in magnitude are treated as absent when deciding which
                ' components a row touches.
                If Math.Abs(a(Nsml, Ia)) >= 0.001 Then
                    Jcxt(Ix) = Jcxt(Ix) + 1
                    Jj = Jcxt(Ix)
                    L(Ix, Jj) = idx(Ia)
                End If
            Next Ia
        Next Nsml
        Jj = 0
        For Ix = 1 To Jclnn
            ' A row with exactly one component fixes that component outright, and the row is
            ' retired by zeroing its count.
            If Jcxt(Ix) = 1 Then
                Jj = Jj + 1
                Idfixed(Jj) = L(Ix, 1)
                Bklut(Jj) = Ibcxt(Ix)
                Jcxt(Ix) = 0
            End If
        Next Ix
        Nxf = Jj
        '   iterate to get as large a set of fixed activities as possible
        If Nxf <> 0 Then
            ' This repeats until a sweep fixes nothing. For example, row A touches only P, so P is
            ' fixed; row B touches P and Q, so on the next sweep Q is fixed through B. Rows whose
            ' components are all already fixed stay untouched.
            Do
                Ifrmcn2 = False
                For Ix = 1 To Jclnn
                    If Jcxt(Ix) <> 0 Then
                        Kclnn = Jcxt(Ix)
                        Nin = 0
                        For Ia = 1 To Kclnn
                            Lylk = False
                            For Jj = 1 To Nxf
                                If L(Ix, Ia) = Idfixed(Jj) Then Lylk = True
                            Next Jj
                            If Not Lylk Then
                                Nin = Nin + 1
                                Mfl = L(Ix, Ia)
                            End If
                        Next Ia
                        If Nin = 1 Then
                            Nxf = Nxf + 1
                            Idfixed(Nxf) = Mfl
                            Bklut(Nxf) = Ibcxt(Ix)
                            Ifrmcn2 = True
                            Jcxt(Ix) = 0
                        End If
                    End If
                Next Ix
            Loop While Ifrmcn2
        End If
        'look for active constraints
        If Nxf <> Jclnn Then
            Ix = 0
            For Nsml = Im2 To Lnn
                Ix = Ix + 1
                Jcxt(Ix) = 0
                For Ia = 1 To nnn
                    For Jj = 1 To Nxf
                        If idx(Ia) = Idfixed(Jj) Then GoTo 1400
                    Next Jj
                    If Math.Abs(a(Nsml, Ia)) >= 0.001 Then
                        Jcxt(Ix) = Jcxt(Ix) + 1
                        Jj = Jcxt(Ix)
                        L(Ix, Jj) = idx(Ia)
                    End If
1400:           Next Ia
            Next Nsml
            Kfx = 0
            For Ix = 1 To Jclnn
                If Jcxt(Ix) <> 0 Then
                    ' This seeds the candidate list with the first unfixed component of the first
                    ' unresolved row.
                    Jcxt1(1) = L(Ix, 1)
                    Kfx = 1
                    Ibcxt1(1) = 0
                    Exit For
                End If
            Next Ix
            If Kfx <> 0 Then
                ' The candidate list is extended to the distinct union of every unresolved row's
                ' unfixed components; Kfx counts them.
                For Ix = 1 To Jclnn
                    Kclnn = Jcxt(Ix)
                    If Kclnn > 0 Then
                        For Jj = 1 To Kclnn
                            Lylk = False
                            For Ia = 1 To Kfx
                                If L(Ix, Jj) = Jcxt1(Ia) Then Lylk = True
                            Next Ia
                            If Not Lylk Then
                                Kfx = Kfx + 1
                                Jcxt1(Kfx) = L(Ix, Jj)
                                Ibcxt1(Kfx) = 0
                            End If
                        Next Jj
                    End If
                Next Ix

                ' Ibcxt1 counts how many unresolved rows contain each candidate, which fix_mthd 3
                ' uses.
                For Ix = 1 To Jclnn
                    Kclnn = Jcxt(Ix)
                    If Kclnn > 0 Then
                        For Ia = 1 To Kfx
                            Lylk = False
                            For Jj = 1 To Kclnn
                                If L(Ix, Jj) = Jcxt1(Ia) Then Lylk = True
                            Next Jj
                            If Lylk Then Ibcxt1(Ia) = Ibcxt1(Ia) + 1
                        Next Ia
                    End If
                Next Ix

                ' Ll counts how many species rows in blocks 1 and 2 involve each candidate, which
                ' fix_mthd 2 uses.
                For Ia = 1 To Kfx
                    Ncomp = nn(1) + nn(2)
                    For Nsml = 1 To Ncomp
                        Call iadxx(Jcxt1(Ia))
                        Isp = iadx
                        If a(Nsml, Isp) <> 0 Then Ll(Ia) = Ll(Ia) + 1
                    Next Nsml
                Next Ia

                Do
                    ' This picks the unresolved row with the fewest unfixed components. Starting
                    ' at 10 means rows with more than 10 are never chosen, and the <= test makes
                    ' ties go to the later row.
                    Dlkmin = 10
                    For Ix = 1 To Jclnn
                        If Jcxt(Ix) > 0 And Jcxt(Ix) <= Dlkmin Then
                            Dlkmin = Jcxt(Ix)
                            Iu = Ix
                        End If
                    Next Ix
                    If Jcxt(Iu) = 1 Then
                        Nxf = Nxf + 1
                        Idfixed(Nxf) = L(Iu, 1)
                        Bklut(Nxf) = Ibcxt(Iu)
                        Jcxt(Iu) = 0
                    Else
                        Kclnn = Jcxt(Iu)
                        ' Method 1 picks the row's candidate with the smallest total t.
                        If fix_mthd = 1 Then
                            Icrtn = 10000000000.0#
                            For Jj = 1 To Kclnn
                                Call iadxx(L(Iu, Jj))
                                Isp = iadx
                                For Ia = 1 To Kfx
                                    If L(Iu, Jj) = Jcxt1(Ia) And Jcxt1(Ia) <> 0 Then
                                        If t(Isp) < Icrtn Then
                                            Icrtn = t(Isp)
                                            Lyz = Jj
                                        End If
                                    End If
                                Next Ia
                            Next Jj
                        End If

                        ' Method 2 picks the candidate that appears in the most species rows.
                        If fix_mthd = 2 Then
                            Dlkmin = 0
                            For Jj = 1 To Kclnn
                                For Ia = 1 To Kfx
                                    If L(Iu, Jj) = Jcxt1(Ia) And Jcxt1(Ia) <> 0 Then
                                        If Ll(Ia) > Dlkmin Then
                                            Dlkmin = Ll(Ia)
                                            Lyz = Jj
                                        End If
                                    End If
                                Next Ia
                            Next Jj
                        End If

                        ' Method 3 picks the candidate shared by the fewest unresolved rows,
                        ' starting from the largest possible count.
                        If fix_mthd = 3 Then
                            Dlkmin = Jclnn
                            For Jj = 1 To Kclnn
                                For Ia = 1 To Kfx
                                    If L(Iu, Jj) = Jcxt1(Ia) And Jcxt1(Ia) <> 0 Then
                                        If Ibcxt1(Ia) < Dlkmin Then
                                            Dlkmin = Ibcxt1(Ia)
                                            Lyz = Jj
                                        End If
                                    End If
                                Next Ia
                            Next Jj
                        End If

                        'if most positive or most negative, calculate minimum and maximum values
                        If fix_mthd = 4 Then
                            ' The starting extremes of 999 and -999 lie outside any log activity
                            ' the comparisons expect, so the first candidate always replaces them.
                            Minm = 999.0#
                        ElseIf fix_mthd = 5 Then
                            Minm = -999.0#
                        End If

                        If fix_mthd >= 4 Then
                            For Jj = 1 To Kclnn
                                Call iadxx(L(Iu, Jj))
                                Isp = iadx
                                For Ia = 1 To Kfx
                                    If L(Iu, Jj) = Jcxt1(Ia) And Jcxt1(Ia) <> 0 Then
                                        If fix_mthd = 4 Then
                                            If gx(Isp) < Minm Then
                                                Minm = gx(Isp)
                                                Lyz = Jj
                                            End If
                                        ElseIf fix_mthd = 5 Then
                                            If gx(Isp) > Minm Then
                                                Minm = gx(Isp)
                                                Lyz = Jj
                                            End If
                                        End If
                                    End If
                                Next Ia
                            Next Jj
                        End If

                        ' The chosen component is recorded with the row id, and the row is
                        ' retired.
                        Nxf = Nxf + 1
                        Idfixed(Nxf) = L(Iu, Lyz)
                        Bklut(Nxf) = Ibcxt(Iu)
                        Jcxt(Iu) = 0
                    End If

                    ' The newly fixed component is removed from the candidate list by zeroing its
                    ' slot and shifting later entries left, with Kfx shrinking by one each round.
                    For Ia = 1 To Kfx
                        If Jcxt1(Ia) = Idfixed(Nxf) Then Jcxt1(Ia) = 0
                    Next Ia

                    For Ia = 1 To Kfx - 1
                        If Jcxt1(Ia) = 0 Then
                            For Jj = Ia To Kfx - 1
                                Jcxt1(Jj) = Jcxt1(Jj + 1)
                                Ibcxt1(Jj) = Ibcxt1(Jj + 1)
                            Next Jj
                        End If
                    Next Ia

                    Kfx = Kfx - 1
                Loop While Nxf < Jclnn
            End If
        End If

        Call AqTransform(Idfixed, Bklut) 'actually solves system of linear equations
        '   set array of fixed and free species
        Call pointer()
    End Sub

    ''' <summary>
    ''' Builds sparse index lists from B over the columns that are still free. For each species row
    ''' in blocks 1 and 2, Jpta lists the columns with a nonzero coefficient and Jmax counts them;
    ''' Ipta and Imax hold the transpose. The diss variants keep only rows whose aqflag2 suits the
    ''' dissolved flags in use.
    ''' </summary>
    Public Sub pointer()

        Dim ndiss As Boolean
        Dim nutdiss As Boolean
        Dim icl As Integer
        Dim N1, N2, N3 As Integer


        ndiss = False : nutdiss = False
        icl = nn(1) + nn(2)
        ' The free columns come first, because AqTransform moved the eliminated components to the
        ' last nn(3)+nn(4) positions.
        N1 = nnn - nn(3) - nn(4)

        ' A tdissolved value of "y" or "t" on any free component decides whether the diss lists
        ' are built at all.
        For N2 = 1 To N1
            If tdissolved(N2) = "y" Then ndiss = True
            If tdissolved(N2) = "t" Then nutdiss = True
        Next N2

        ' ReDim on each call discards earlier lists, so counts start from zero.
        ReDim Jpta(icl, N1)
        If (ndiss Or nutdiss) Then
            ReDim Jptadiss(icl, N1)
        End If
        ReDim Jmax(icl)
        If (ndiss Or nutdiss) Then
            ReDim Jmaxdiss(icl)
        End If

        For N2 = 1 To icl


            Jmax(N2) = 0
            If ndiss Then Jmaxdiss(N2) = 0

            For N3 = 1 To N1

                ' Coefficients below 1e-8 in magnitude are treated as absent.
                If Math.Abs(B(N2, N3)) >= 0.00000001 Then

                    Jmax(N2) = Jmax(N2) + 1
                    Jpta(N2, Jmax(N2)) = N3
                    ' A row joins the diss list when aqflag2 is 0 and some component is flagged
                    ' "y", or when aqflag2 is 2 and some component is flagged "t".
                    If (aqflag2(N2) = 0 And ndiss) Or (aqflag2(N2) = 2 And nutdiss) Then
                        Jmaxdiss(N2) = Jmaxdiss(N2) + 1
                        Jptadiss(N2, Jmaxdiss(N2)) = N3

                    End If
                End If
            Next N3
        Next N2


        ReDim Ipta(N1, icl)
        If (ndiss Or nutdiss) Then
            ReDim Iptadiss(N1, icl)
        End If

        ReDim Imax(N1)
        If (ndiss Or nutdiss) Then
            ReDim Imaxdiss(N1)
        End If

        For N3 = 1 To N1

            Imax(N3) = 0
            If ndiss Then Imaxdiss(N3) = 0

            For N2 = 1 To icl

                If Math.Abs(B(N2, N3)) >= 0.00000001 Then

                    Imax(N3) = Imax(N3) + 1
                    Ipta(N3, Imax(N3)) = N2
                    If (aqflag2(N2) = 0 And ndiss) Or (aqflag2(N2) = 2 And nutdiss) Then
                        Imaxdiss(N3) = Imaxdiss(N3) + 1
                        Iptadiss(N3, Imaxdiss(N3)) = N2

                    End If
                End If
            Next N2
        Next N3

    End Sub

    ''' <summary>
    ''' Base-10 logarithm by dividing natural logs. Math.Log returns -Infinity for 0 and NaN for
    ''' negative input, and those values pass straight into gx. Visual Basic resolves unqualified
    ''' Log10 calls in this module to this function.
    ''' </summary>
    Public Function Log10(ByRef X As Double) As Double
        Log10 = Math.Log(X) / Math.Log(10)
    End Function

    ''' <summary>
    ''' Runs the per-pass activity chain in a required order. Optional humic and SIT set-up comes
    ''' first, then ion_str (which needs the current gk and gx), then act_coef (which needs Xmu),
    ''' then kcorr (which needs gamma). Swapping the order would compute coefficients from stale
    ''' ionic strength.
    ''' </summary>
    Public Sub actvty()

        '        activity coefficient calculations
        If idom > 0 And idom < 4.5 Then
            ' Gaussian DOM routines run when idom lies between 1 and 4; the 4.5 bound also admits
            ' non-integer values up to it.
            Call GAU_cligz()
        End If

        ' SIT parameters are built once, on the first iteration, and only for kkdav 3, which is
        ' the only mode whose act_coef branch reads them.
        If iter <= 1 And kkdav = 3 Then
            Call SIT_param()
        End If

        If idom = 5 And SHM_Mode = "Suspension" And SHM_FAmode = "Calculated" Then
            Call SHM_wssr9()
            ' The ratio feeds the charge scaling that ion_str applies to ids 1101–1199 and
            ' 11000000–11999999.
            SHM_DissFArat = 0.001 * SHM_Faconc / sc_solcon(6)

        End If

        If SHM_Humoxcomplex > 0.5 Then
            Call SHM_BoundHSligand()
        End If

        '  calculate ionic strength
        Call ion_str()

        '  matter calculations

        If idom > 0 And idom < 4.5 Then
            ' This runs after ion_str, so it sees this pass's concentrations and ionic strength.
            Call GAU_clmact()
        End If

        Call act_coef() '  get activity coefficients
        '  correct gk
        Call kcorr()

    End Sub

    Public Sub kcorr()
        Dim i As Integer
        Dim icl As Integer

        ' gk is rebuilt from the saved gk1 before gamma is subtracted, so corrections never
        ' accumulate from pass to pass. gk1 must first be filled by kcorr2.
        icl = nn(1) + nn(2)

        For i = 1 To icl
            gk(i) = gk1(i)
        Next

        For i = 1 To icl
            gk(i) = gk(i) - gamma(i)
        Next

    End Sub

    '********************************************************

    Public Sub kcorr2()
        Dim i As Integer
        Dim icl As Integer

        ' Saves the current gk of the rows in blocks 1 and 2 into a freshly sized gk1, which
        ' becomes the uncorrected baseline that kcorr restores.
        icl = nn(1) + nn(2)
        ReDim gk1(icl)
        For i = 1 To icl
            gk1(i) = gk(i)
        Next

    End Sub

    ''' <summary>
    ''' Computes ionic strength Xmu as half the sum of concentration times charge squared. First it
    ''' recomputes log concentration for every species row from gk plus the coefficient-weighted log
    ''' activities of its components. The log concentration is clamped to the range -200 to 300, and
    ''' the C and gc arrays are updated for later use. With isopt 1 the strength is set once from
    ''' fions.
    ''' </summary>
    Public Sub ion_str()
        ' calculates ionic strength
        Dim logc, zeff As Single
        Dim i, icl, kz, ISdomfirst, ISsibl, ISsifi As Integer
        Dim Y, Xsum As Double

        icl = nn(1) + nn(2)
        Xsum = 0
        ISsibl = nn(1) + nn(2) + nn(3)
        ' Ids from 1440000 to 1499999 are treated separately as DOM species, both here and in the
        ' mIdypass exclusion.
        ISdomfirst = 1440000
        ISsifi = 1499999
        ' mIdypass is filled only on the first iteration and reused afterwards, so rows must not
        ' be reordered between passes.
        If iter = 1 Then
            Call idypassfill(ISdomfirst, ISsifi)
        End If

        If isopt = 1 Then
            If iter = 1 Then
                Xmu = fions
            End If

        Else
            For i = 1 To icl
                If Not (idy(i) >= ISdomfirst And idy(i) <= ISsifi) Then
                    logc = gk(i)
                    ' jmax and jpta are the Jmax and Jpta lists built by pointer, since Visual
                    ' Basic names are case-insensitive.
                    For kz = 1 To jmax(i)
                        logc = logc + a(i, jpta(i, kz)) * gx(jpta(i, kz))
                    Next kz
                    ' The clamp keeps 10^gc within Double range. For example, a computed log of
                    ' 400 becomes 300.
                    If logc < -200 Then
                        gc(i) = -200
                    ElseIf logc > 300 Then
                        gc(i) = 300
                    Else
                        gc(i) = logc
                    End If
                    C(i) = 10 ^ (gc(i))
                End If
            Next i
            For i = icl + 1 To ISsibl
                ' Rows in block 3 with a positive aqflag get a concentration from their activity
                ' coefficient and aqflag alone.
                If aqflag(i) > 0 Then
                    gc(i) = -(gamma(i) + aqflag(i))
                    C(i) = 10 ^ (gc(i))
                End If
            Next i
            If idom > 0.5 And idom < 4.5 Then
                For i = 1 To icl
                    If idy(i) >= ISdomfirst And idy(i) <= ISsifi Then
                        ' With the Gaussian model, DOM-range rows take their log concentration
                        ' from GAU_composit instead of the mass-action sum.
                        Call GAU_composit(i, GAU_Gclig)
                        gc(i) = GAU_Gclig
                        C(i) = 10 ^ (GAU_Gclig)
                    End If
                Next
            End If

            For i = 1 To ISsibl
                ' The sum covers blocks 1 and 2 plus block-3 rows with a positive aqflag;
                ' uncharged rows add nothing.
                If Not (i > icl And aqflag(i) <= 0) Then
                    If spcz(i) <> 0 Then
                        ' For DOM rows, charge counts only when GAU_Domchrg is "VARIABLE", with
                        ' concentration divided by GAU_Domr. Otherwise they fall through to the
                        ' mIdypass test, which is False for both DOM ranges, so they are skipped.
                        If idy(i) >= 144 And idy(i) <= 149 Then
                            If GAU_Domchrg = "VARIABLE" Then
                                Y = C(i) / GAU_Domr : zeff = spcz(i)
                            Else
                                GoTo ISnotdom
                            End If
                        ElseIf idy(i) >= ISdomfirst And idy(i) <= ISsifi Then
                            If GAU_Domchrg = "VARIABLE" Then
                                Y = C(i) / GAU_Domr : zeff = spcz(i)
                            Else
                                GoTo ISnotdom
                            End If
                        Else
ISnotdom:
                            If Not mIdypass(i) Then GoTo ion_strP3
                            zeff = spcz(i)
                            ' For these ids the charge is scaled by the dissolved fraction times
                            ' the non-gel fraction before squaring.
                            If ((idy(i) >= 1101 And idy(i) <= 1199) Or (idy(i) >= 11000000 And idy(i) <= 11999999)) Then zeff = spcz(i) * SHM_DissFArat * (1 - SHM_Gelfraction(6))
                            Y = C(i)
                        End If
                        Xsum = Xsum + Y * zeff * zeff
                    End If
ion_strP3:
                End If
            Next
            ' For example, 0.01 of a +1 and 0.01 of a -1 species give Xsum 0.02 and Xmu 0.01.
            Xmu = Xsum / 2

            ' Outside SIT mode, strengths above 4 are replaced by Tis.
            If Xmu > 4 And kkdav < 3 Then Xmu = Tis
        End If

    End Sub

    Public Sub act_coef()
        '       the activities in gk are actually molal quotients which
        '       must be corrected to the bdot activity coeffcient
        '       scale.  this sub calculates the correction terms.
        Dim i, kz, icl, ISall, ISsifi As Integer
        Dim sfi, ISlgx, ISbdot, Gmo() As Double
        Dim v As Single

        ' After five iterations in idom 5, the activity fraction is the ratio of species 1398's
        ' concentration to its total, capped at 1.
        If idom = 5 And SHM_M1398 <> 0 And iter > 5 Then
            Call iadyy(1398)
            If C(iady) < t(SHM_M1398) Then
                SHM_Actfraction(6) = C(iady) / t(SHM_M1398)
            Else
                SHM_Actfraction(6) = 1
            End If
        End If

        ' Setup indexes
        icl = nn(1) + nn(2)
        ISall = icl + nn(3) + nn(4) + nn(5) + nn(6)
        ISsifi = 1499999

        ' Setup activity coefficient relationships
        ' Davies (1962)

        ISlgx = Math.Sqrt(Xmu)
        ' This is the Davies term. For example, Xmu 0.01 gives 0.1/1.1 = 0.0909 minus
        ' DaviesB*0.01. The log coefficient is then -Aa*z^2 times this.
        ISbdot = ISlgx / (1 + ISlgx) - DaviesB * Xmu

        ' Rows beyond the current flag array are added as False, which excludes them from the loop
        ' below.
        If ISall > UBound(mIdypass) Then
            ReDim Preserve mIdypass(ISall)
        End If
        For i = 1 To ISall
            If Not mIdypass(i) Then GoTo act_coef_P3
            If spcz(i) = 0 Then
                gamma(i) = 0
            Else
                ' coefficient
                sfi = -Aa * (spcz(i)) * (spcz(i))
                ' gamma holds log10 of the activity coefficient, which kcorr subtracts from log K.
                gamma(i) = sfi * ISbdot

                ' dissolved species without hydration attract less water
                ' of hydration so have distinctly higher activity
                ' coefficients.  This is the adjustment
                If ((idy(i) >= 1101 And idy(i) <= 1199) Or (idy(i) >= 11000000 And idy(i) <= 11999999) Or (SHM_Mode = "Aqueous" And (idy(i) >= 1201 And idy(i) <= 1299) Or (idy(i) >= 12000000 And idy(i) <= 12999999))) Then
                    ' These ids use the charge scaled by the activity fraction. And binds tighter
                    ' than Or here, so the Aqueous mode test limits only the 1201–1299 range,
                    ' while 12000000–12999999 qualifies in any mode.
                    v = spcz(i) * SHM_Actfraction(6)
                    sfi = -Aa * v * v
                    gamma(i) = sfi * ISbdot

                End If
            End If
act_coef_P3:
        Next

        ' Neutral included rows in blocks 1 and 2, apart from the listed humic ranges, get a
        ' linear term 0.1*Xmu. For example, Xmu 0.5 gives 0.05.
        For i = 1 To icl
            If Not (idy(i) > 1110 And idy(i) < 1199) Then
                If Not (idy(i) > 1210 And idy(i) < 1299) Then
                    If idy(i) <> 1101 Then
                        If Not (idy(i) >= 11000000 And idy(i) <= 12999999) Then
                            If mIdypass(i) Then
                                If spcz(i) = 0 Then
                                    gamma(i) = 0.1 * Xmu
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'Establish a kkdav = 3 choice for the  Stumm and Morgan, (1981 pp. 95-97)
        '   debye-huckel:  log gamma = -a*zi*zi*sqrt(mu)/(1+1.5*sqrt(mu)) + sum(ei*mj)
        '   over all solutes in solution of total ionic strength mu
        '   where e(i,j) is the coefficient matrix detailing the interaction
        '   of each solute pair.
        '   e(i,j) coefficients are stored in file sit_eta.txt

        If kkdav = 3 Then
            ReDim Gmo(icl)
            For i = 1 To icl
                ' The whole scratch array is cleared per row, but only Gmo(i) is used.
                Array.Clear(Gmo, 0, Gmo.Length)
                If Not (idy(i) > 1110 And idy(i) < 1199) Then
                    If Not (idy(i) > 1210 And idy(i) < 1299) Then
                        If idy(i) <> 1101 Then
                            If Not (idy(i) >= 11000000 And idy(i) <= 12999999) Then
                                If mIdypass(i) Then

                                    ' The SIT form uses 1.5 in the denominator and adds the sum of
                                    ' Sitparam(i,k)*C(k) over the rows in blocks 1 and 2. For
                                    ' neutral rows the first term is 0, so only the interaction
                                    ' sum remains.
                                    sfi = -Aa * (spcz(i)) * (spcz(i)) * ISlgx / (1 + 1.5 * ISlgx)

                                    For kz = 1 To icl
                                        Gmo(i) = Gmo(i) + Sitparam(i, kz) * (C(kz))
                                    Next kz

                                    gamma(i) = sfi + Gmo(i)

                                End If 'idypass
                            End If 'idy
                        End If 'idy
                    End If 'idy
                End If 'idy
            Next 'i
        End If 'kkdav

        'Establishes a kkdav = 2 choice of the Truesdell-Jones equation
        '       the following calculates the gamma terms for the davies equation using
        '       the truesdell-jones equation for the non-coulombic interactions.
        If kkdav = 2 Then
            ' With Truesdell-Jones, rows with both a charge and a nonzero dha get an ion-size
            ' denominator and the linear term dhb*Xmu. Other rows keep the values set above.
            For i = 1 To ISall
                If Not (idy(i) > 1110 And idy(i) < 1199) Then
                    If Not (idy(i) > 1210 And idy(i) < 1299) Then
                        If idy(i) <> 1101 Then
                            If Not (idy(i) >= 11000000 And idy(i) <= 12999999) Then
                                If mIdypass(i) Then
                                    If Not (spcz(i) = 0 Or dha(i) = 0) Then
                                        gamma(i) = -Aa * (spcz(i)) * (spcz(i)) * ISlgx / (1 + Bb * dha(i) * ISlgx) + dhb(i) * Xmu
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Splits humic site capacity between bound and free. For each complex it finds the site among
    ''' eight whose matching species carry the highest total concentration, and takes the ratio of
    ''' that concentration to the summed totals of its components. That ratio is then applied to the
    ''' other sites and to free components with ids 1111–1189. The leftover share of SHM_Sitconcfa
    ''' becomes SHM_Fractdiss.
    ''' </summary>
    Public Sub SHM_BoundHSligand()
        Dim cc, Sr1, cmact As Double
        Dim m1 As Short
        Dim chsite(,) As Double
        Dim cQhsite(,) As Double
        Dim chsite1 As Double
        Dim chsite2() As Double
        Dim Sty1() As Double
        Dim Sr As Double
        Dim Orb3() As Double
        Dim ICslc(,) As Integer
        Dim NH2, Ixz, Jj, m, N, N1, Jy, ichg, ix4 As Integer
        Dim Orb As Double

        ' These fixed sizes allow up to 10 complexes and 4 heterogeneous site entries each.
        ReDim chsite(10, 8)
        ReDim cQhsite(10, 8)
        ReDim chsite2(10)
        ReDim Sty1(10)
        ReDim Orb3(10)
        ReDim ICslc(10, 4)
        ichg = nn(1) + nn(2)
        ' SHM_Fractnsb is re-created on every call, so per-component fractions start from zero.
        ReDim SHM_Fractnsb(nnn)

        For NH2 = 1 To SHM_Humoxcomplex
            For Ixz = 1 To 8

                For Jj = 1 To SHM_Hetsitei

                    ' A zero id ends the list of species for that site.
                    If SHM_Idyh(NH2, Ixz, Jj) = 0 Then Exit For

                    For N1 = 1 To ichg

                        If idy(N1) = SHM_Idyh(NH2, Ixz, Jj) Then
                            chsite2(NH2) = chsite2(NH2) + C(N1)
                        End If

                    Next N1

                Next Jj
                ' Sty1 keeps the largest site concentration seen so far, and ICslc the component
                ' ids of that site.
                If chsite2(NH2) > Sty1(NH2) Then

                    Sty1(NH2) = chsite2(NH2)
                    For Jj = 1 To SHM_Hetsitei
                        ICslc(NH2, Jj) = SHM_Comp2(NH2, Ixz, Jj)
                    Next Jj
                End If

                chsite2(NH2) = 0.0#
1000:       Next Ixz
            Orb = 0.0#
            For Jj = 1 To SHM_Hetsitei
                For N = 1 To nnn
                    If idx(N) = ICslc(NH2, Jj) Then
                        Orb = t(N) + Orb
                    End If
                Next N

            Next Jj
            ' Orb3 is the bound-to-total ratio for the busiest site. With no component total it
            ' falls back to 1000.
            If Orb > 0 Then
                Orb3(NH2) = Sty1(NH2) / Orb
            Else
                Orb3(NH2) = 1000
            End If
        Next NH2
        For NH2 = 1 To SHM_Humoxcomplex
            Sr = Sty1(NH2)
            For Ixz = 1 To 8
                Orb = 0.0#
                For Jj = 1 To SHM_Hetsitei
                    ' There are three cases per entry. A component that matches the busiest site
                    ' is taken at its concentration. A zero id contributes nothing. Any other
                    ' entry adds species concentrations and component totals.
                    If SHM_Comp2(NH2, Ixz, Jj) = ICslc(NH2, Jj) Then
                        chsite(NH2, Ixz) = Sr

                        m1 = 0

                    ElseIf SHM_Idyh(NH2, Ixz, Jj) = 0 Then
                        m1 = 1

                    Else
                        m1 = 2
                        For Jy = 1 To ichg
                            If idy(Jy) = SHM_Idyh(NH2, Ixz, Jj) Then

                                chsite(NH2, Ixz) = chsite(NH2, Ixz) + C(Jy)
                                Sr1 = C(Jy)

                            End If
                        Next Jy
                        For m = 1 To nnn
                            If idx(m) = SHM_Comp2(NH2, Ixz, Jj) Then

                                Orb = Orb + t(m)

                                ' This is the component's share left unbound at the site ratio,
                                ' floored at 0. For example, ratio 0.5, total 2e-3 and bound 4e-4
                                ' give (1e-3 - 4e-4)/2e-3 = 0.3.
                                chsite1 = (Orb3(NH2) * t(m) - Sr1) / t(m)
                                If chsite1 < 0.0 Then chsite1 = 0.0
                                SHM_Fractnsb(m) = SHM_Fractnsb(m) + chsite1

                            End If
                        Next m
                    End If


                Next Jj
                ' m1 reflects only the last entry examined for this site.
                If m1 = 0 Then

                    cQhsite(NH2, Ixz) = 0.0#

                Else
                    cQhsite(NH2, Ixz) = Orb3(NH2) * Orb - chsite(NH2, Ixz)
                    Sty1(NH2) = Sty1(NH2) + chsite(NH2, Ixz)
                End If
                cc = cc + cQhsite(NH2, Ixz)


            Next Ixz
            For ix4 = 1 To nnn
                ' Components with ids 1111–1189 that appear in no site of this complex are charged
                ' at the site ratio times their total.
                If idx(ix4) > 1110 And idx(ix4) < 1190 Then
                    For Ixz = 1 To 8
                        For Jj = 1 To SHM_Hetsitei
                            If idx(ix4) = SHM_Comp2(NH2, Ixz, Jj) Then
                                GoTo 1100
                            End If
                        Next Jj
                    Next Ixz
                    cc = cc + Orb3(NH2) * t(ix4)
                    SHM_Fractnsb(ix4) = SHM_Fractnsb(ix4) + Orb3(NH2)
                End If
1100:       Next ix4
            cmact = Sty1(NH2) + cmact

        Next NH2
        ' The dissolved fraction is what remains of the site concentration after removing the site
        ' capacity and the bound concentrations.
        SHM_Fractdiss = (SHM_Sitconcfa - cc - cmact) / SHM_Sitconcfa


    End Sub

    ''' <summary>
    ''' Eliminates each fixed component chosen by solid. Working upward from the last row of block
    ''' 4, it finds that row's component through the matching id in idyfxer, moves the column to the
    ''' tail, and records the link in Idepend. It then pivots on that row and column to remove the
    ''' component from the rows above, from the totals and from log K. Every processed row's id must
    ''' appear in idyfxer.
    ''' </summary>
    Public Sub AqTransform(ByRef Idfixed() As Integer, ByRef idyfxer() As Integer)
        Dim Tmp As Double
        Dim Ii, Ll, Irow, Icol, Ifx, Kr, Ks, Kt, Ku, Kv As Integer

        ' Irow starts one past the last row of block 4 and moves up one row per pass.
        Irow = nn(1) + nn(2) + nn(3) + nn(4) + 1
        For Kr = 1 To Nxf
            Kt = Nxf - Kr + 1
            Irow = Irow - 1
            For Ks = 1 To Nxf
                If idy(Irow) = idyfxer(Ks) Then
                    Call iadxx(Idfixed(Ks))
                    Ifx = iadx
                End If
            Next Ks
            ' The k-th pass moves its column to position nnn-k+1, so the fixed components end up
            ' in the last Nxf columns.
            Icol = nnn - Kr + 1
            Call excol(Ifx, Icol)
            ' Kt counts down while rows are walked upward, so Idepend lists links in row order.
            ' The first nn(4) passes are tagged 4, and the later ones, from block 3, are tagged 3.
            Idepend(Kt, 1) = idy(Irow)
            Idepend(Kt, 2) = idx(Icol)
            Idepend(Kt, 3) = 4
            If Kr > nn(4) Then Idepend(Kt, 3) = 3
            Kv = Icol - 1
            Ku = Irow - 1
            ' This is a Gaussian elimination step on every row above the pivot and every column
            ' left of it. For example, pivot 1, row entry 2 and column entry 3 reduce B(Ii,Ll) by
            ' 6. Zero factors are skipped to save work.
            For Ii = 1 To Ku
                For Ll = 1 To Kv
                    If Math.Abs(B(Irow, Ll)) > 0 And Math.Abs(B(Ii, Icol)) > 0 Then
                        B(Ii, Ll) = B(Ii, Ll) - B(Irow, Ll) * B(Ii, Icol) / B(Irow, Icol)
                    End If
                    If Math.Abs(a(Irow, Ll)) > 1.0E-39F And Math.Abs(a(Ii, Icol)) > 1.0E-39F Then
                        a(Ii, Ll) = a(Ii, Ll) - a(Irow, Ll) * a(Ii, Icol) / a(Irow, Icol)
                    End If
                Next Ll
            Next Ii
            ' Totals of the remaining components absorb the fixed component's total in proportion
            ' to the pivot row.
            For Ll = 1 To Kv
                If B(Irow, Icol) <> 0 Then
                    Tmp = B(Irow, Ll) * t(Icol) / B(Irow, Icol)
                Else
                    Tmp = 0
                End If
                t(Ll) = t(Ll) - Tmp
            Next Ll
            ' Log K of each row above the pivot is adjusted by the pivot row's log K scaled by the
            ' ratio of stoichiometric coefficients.
            For Ii = 1 To Ku
                If a(Irow, Icol) <> 0 Then
                    gk(Ii) = gk(Ii) - a(Ii, Icol) * gk(Irow) / a(Irow, Icol)
                End If
            Next Ii
        Next Kr
    End Sub

    ''' <summary>
    ''' Marks each row as included in or excluded from ionic strength and activity corrections.
    ''' Every row starts included; ids in fixed ranges, names ending in "D" or "D(s)", the id range
    ''' id1..id2, and suspension-mode ids 12000000–12999999 are excluded. The array is re-created
    ''' here, so earlier flags are discarded.
    ''' </summary>
    Public Sub idypassfill(ByRef id1 As Integer, ByRef id2 As Integer)
        Dim i, nrows As Integer


        nrows = nn(1) + nn(2) + nn(3) + nn(4) + nn(5) + nn(6)
        ' The array covers all six blocks, so act_coef and SIT_param can index any row.
        ReDim mIdypass(nrows)
        For i = 1 To nrows
            mIdypass(i) = True

            If idy(i) >= 127 And idy(i) <= 129 Then mIdypass(i) = False

            If idy(i) >= 811 And idy(i) <= 859 Then mIdypass(i) = False

            If idy(i) = 1100 Or idy(i) = 1340 Then mIdypass(i) = False

            If idy(i) = 1201 Or (idy(i) >= 1211 And idy(i) < 1299) Then mIdypass(i) = False
            If idy(i) >= 1301 And idy(i) <= 1359 Then mIdypass(i) = False
            If idy(i) >= 1398 And idy(i) <= 1410 Then mIdypass(i) = False
            If idy(i) = 2 Then mIdypass(i) = False

            ' Names are tested by suffix, so any name ending in D is excluded regardless of its
            ' id.
            If Right(namn(i), 1) = "D" Or Right(namn(i), 4) = "D(s)" Then mIdypass(i) = False

            If idy(i) >= 1270000 And idy(i) <= 1299999 Then mIdypass(i) = False

            If idy(i) >= 8110000 And idy(i) <= 8599999 Then mIdypass(i) = False

            If idy(i) >= 9990000 And idy(i) <= 9999999 Then mIdypass(i) = False
            If idy(i) >= 12000000 And idy(i) <= 12999999 And SHM_Mode = "Suspension" Then mIdypass(i) = False
            If idy(i) >= 13010000 And idy(i) <= 13599999 Then mIdypass(i) = False
            If idy(i) >= 13980000 And idy(i) <= 13999999 Then mIdypass(i) = False

            '  don't bother with dom species that are calculated thru chelation algorithm

            If idy(i) >= 144 And idy(i) <= 149 Then mIdypass(i) = False

            ' Callers pass 1440000 and 1499999, excluding the DOM-range rows that ion_str handles
            ' separately.
            If idy(i) >= id1 And idy(i) <= id2 Then mIdypass(i) = False

        Next i

    End Sub
    ''' <summary>
    ''' Fills the symmetric SIT interaction matrix. Opposite-charge pairs of included rows get a
    ''' default value from their net charge, and same-sign or neutral pairs get 0. Values read from
    ''' sit_eta.txt then override entries by species name. If the file is missing or unreadable, the
    ''' defaults stand.
    ''' </summary>
    Public Sub SIT_param()
        Dim Osum As Single
        Dim Id1, Ip1 As Integer
        Dim On1, nrows, Ian1, Ianp, Ij As Integer
        Dim epsilon As Single
        Dim name1, source, name2 As String


        nrows = nn(1) + nn(2) + nn(3) + nn(4) + nn(5) + nn(6)
        ' The matrix is re-created each call, so pairs not covered below stay 0.
        ReDim Sitparam(nrows, nrows)
        Dim chktr(nrows, nrows) As Boolean
        Id1 = 1440000
        Ip1 = 1499999
        ' This has the same flag set-up as ion_str, since on the first iteration SIT_param runs
        ' before ion_str.
        If iter = 1 Then Call idypassfill(Id1, Ip1)
        For Ij = 1 To nrows
            If idy(Ij) > 1110 And idy(Ij) < 1199 Then GoTo 1550
            If idy(Ij) > 1210 And idy(Ij) < 1299 Then GoTo 1550
            If idy(Ij) = 1101 Then GoTo 1550
            If idy(Ij) >= 11000000 And idy(Ij) <= 12999999 Then GoTo 1550
            If mIdypass(Ij) Then
                For Ianp = 1 To nrows
                    If idy(Ianp) > 1110 And idy(Ianp) < 1199 Then GoTo 1500
                    If idy(Ianp) > 1210 And idy(Ianp) < 1299 Then GoTo 1500
                    If idy(Ianp) = 1101 Then GoTo 1500
                    If idy(Ianp) >= 11000000 And idy(Ianp) <= 12999999 Then GoTo 1500
                    If Not mIdypass(Ianp) Then GoTo 1500
                    'check for 2:1 or 1:2 interactions
                    If ((spcz(Ij) > 0 And spcz(Ianp) > 0) Or (spcz(Ij) < 0 And spcz(Ianp) < 0)) Or spcz(Ij) = 0 Or spcz(Ianp) = 0 Then
                        Sitparam(Ij, Ianp) = 0
                        GoTo 1500
                    End If
                    ' For example, +1/-1 gives sum 0 and 0.2 + 0.2*(-1) = 0; +2/-1 gives 0.2;
                    ' +3/-1 gives 0.4; +1/-2 gives 0.15*0 = 0; +1/-3 gives -0.15.
                    Osum = spcz(Ij) + spcz(Ianp)
                    If Osum < 0 Then
                        Sitparam(Ij, Ianp) = 0.15 * (Osum + 1)
                    Else
                        Sitparam(Ij, Ianp) = 0.2 + 0.2 * (Osum - 1)
                    End If

1500:           Next Ianp
            End If
1550:   Next Ij

        ' The file is found relative to the run directory, and the current drive and directory
        ' stay changed after this call.
        ChDrive(driv)
        ChDir(rundirectory)
        ' Any failure from here, including a missing file, jumps to the handler, leaving the
        ' defaults in place.
        On Error GoTo nofileerr

        FileOpen(34, "sit_eta.txt", OpenMode.Input)

        ' At most 4000 records are read. Each record holds two names, the coefficient and a source
        ' field that is not used.
        For Ip1 = 1 To 4000
            If EOF(34) Then Exit For
            Input(34, name1)
            Input(34, name2)
            Input(34, epsilon)
            Input(34, source)
            For On1 = 1 To nrows
                ' Only the first row carrying each name is matched, and the coefficient is written
                ' in both orders so the matrix stays symmetric.
                If name1 = namn(On1) Then
                    For Ian1 = 1 To nrows
                        If name2 = namn(Ian1) Then
                            Sitparam(On1, Ian1) = epsilon
                            chktr(On1, Ian1) = True
                            Sitparam(Ian1, On1) = epsilon
                            chktr(Ian1, On1) = True
                            ' The jump leaves both name loops and moves to the next record.
                            GoTo 100
                        End If
                    Next Ian1
                End If
            Next On1
100:    Next Ip1
        Call FileClose(34)
        GoTo 120
nofileerr:
        Call FileClose(34)
120:    On Error GoTo 0
    End Sub

End Module

''' <summary>
''' Job 20: the Stockholm Humic Model with shm_fa.txt, shm_ha.txt, shm_sites.txt, shm_fa.dat and
''' shm_ha.dat, 10 mg/L of each humic substance, 1 uM Cu+2, pH 5. The dissociated sites are
''' checked against the model: for each of the eight sites j, c = K(j) c(site j) / a(H+) times
''' 10^(psi0 / (ln 10 RT/F)), with log K(j) = log K - dpK (2j - 5)/6 for the carboxylic sites
''' (j 1 to 4) and log K - dpK (2j - 13)/6 for the phenolic ones, and psi0 of the humic surface.
''' </summary>
Public Class HumicModelTests

    Function LogK(ByVal carboxylic As Double, ByVal phenolic As Double, ByVal spread1 As Double, ByVal spread2 As Double) As Double()
        Return Enumerable.Range(1, 8).Select(Function(j) If(j <= 4, carboxylic - spread1 * (2 * j - 5) / 6, phenolic - spread2 * (2 * j - 13) / 6)).ToArray()
    End Function

    ReadOnly Fulvic() As Double = LogK(-3.24, -9.52, 3.46, 3.51)
    ReadOnly Humic() As Double = LogK(-4.1, -8.8, 3.5, 3.5)

    ''' <summary>
    ''' The free concentration of a site component in the component table; the species listing
    ''' merges the sites of one name.
    ''' </summary>
    Function Free(ByVal lines() As String, ByVal id As Integer) As Double
        Return Num(Array.Find(lines, Function(l) l.StartsWith(id & ",""")).Split(","c)(3))
    End Function

    ''' <summary>
    ''' The dissociated sites (mol/L) of a humic surface whose site components are first + 20 g + j,
    ''' for the heterogeneity groups g (three in shm_sites.txt) and the eight sites j, which share
    ''' the proton constants.
    ''' </summary>
    Function Dissociated(ByVal lines() As String, ByVal first As Integer, ByVal k() As Double, ByVal surface As Integer, Optional ByVal groups As Integer = 3) As Double
        Dim psi0 As Double = Electrostatics(lines, surface)(0)
        Dim factor As Double = 10 ^ (psi0 / (Math.Log(10) * 8.314 * 298.16 / 96487)) / Num(Row(lines, 330)(3))
        Return Enumerable.Range(0, 8 * groups).Sum(Function(n) 10 ^ k(n Mod 8) * Free(lines, first + 20 * (n \ 8) + n Mod 8) * factor)
    End Function

    ''' <summary>
    ''' CuCl+, fixed at log activity -11, is also written at the end of Type II, after the merged
    ''' humic species.
    ''' </summary>
    <Fact>
    Public Sub FulvicAcid()
        Dim lines() As String = Problem("humic_fa.dat")
        Near(Dissociated(lines, 1111, Fulvic, 0), Conc(lines, 11113301), 0.0001)
        Dim typeIII As Integer = Array.IndexOf(lines, """Type III - Species with fixed activity""")
        Assert.Equal("2311800,""CuCl+""", String.Join(",", lines(typeIII - 2).Split(","c).Take(2)))
    End Sub

    ''' <summary>
    ''' shm_fa2.txt names shm_sites2.txt, whose two groups take a base site each and no third.
    ''' </summary>
    <Fact>
    Public Sub TwoHeterogeneityGroups()
        Dim lines() As String = Problem("humic_groups2.dat")
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("1151,"))
        Near(Dissociated(lines, 1111, Fulvic, 0, 2), Conc(lines, 11113301), 0.0001)
    End Sub

    <Fact>
    Public Sub FulvicAndHumicAcid()
        Dim lines() As String = Problem("humic_fa_ha.dat")
        Near(Dissociated(lines, 1111, Fulvic, 0), Conc(lines, 11113301), 0.0001)
        Near(Dissociated(lines, 1211, Humic, 1), Conc(lines, 12113301), 0.0001)
    End Sub

    ''' <summary>
    ''' Humic acid with counter-ions from clay_gt.cdb and no fulvic acid component: Na+D (7601)
    ''' carries the charge of the humic surface's diffuse layer, sigddl x 1000 m2/g x 0.01 g/L / F.
    ''' </summary>
    <Fact>
    Public Sub HumicAcidCounterIons()
        Dim lines() As String = Problem("humic_ha_counter.dat")
        Dim sigddl As Double = Electrostatics(lines, 1)(6)
        Near(sigddl * 1000 * 0.01 / 96487, Conc(lines, 7601), 0.0001)
    End Sub

    ''' <summary>
    ''' The gel of fulvic acid (component 1398) takes a proton by gelbase.txt with the log K gel of
    ''' shm_fa.txt, 0, times the coefficient 1 on the gel component.
    ''' </summary>
    <Fact>
    Public Sub FulvicAcidGel()
        Dim lines() As String = Problem("humic_gel.dat")
        Near(10 ^ 0 * Num(Row(lines, 330)(3)) * Num(Row(lines, 1398)(3)), Conc(lines, 13983300), 0.0001)
    End Sub

    ''' <summary>
    ''' Humic acid without fulvic acid has its own charge-potential relation: the Stern layer of
    ''' shm_ha.txt, 2 F/m2, holds sig0 = C (psi0 - psid).
    ''' </summary>
    <Fact>
    Public Sub HumicAcidAlone()
        Dim e() As Double = Electrostatics(Problem("humic_ha_only.dat"))
        Assert.InRange(e(0), -1, -0.01)
        Near(2 * (e(0) - e(4)), e(1), 0.0001)
    End Sub

    ''' <summary>
    ''' In suspension the dissolved humic matter (surface 6) takes its constants from the
    ''' dissolved fulvic and humic acid weighted by their sites, 0.005 g/L x 7.13 and x 4.99 mmol/g.
    ''' A fulvic acid database of 51 records, 48 of them for a component not in the problem, gives
    ''' the same result.
    ''' </summary>
    <Fact>
    Public Sub Suspension()
        Dim lines() As String = Problem("humic_susp.dat")
        Dim w As Double = 7.13 / (7.13 + 4.99)
        Dim mixed() As Double = Enumerable.Range(0, 8).Select(Function(j) w * Fulvic(j) + (1 - w) * Humic(j)).ToArray()
        Near(Dissociated(lines, 1111, mixed, 0), Conc(lines, 11113301), 0.0001)
        Assert.Equal(Conc(lines, 11113301), Conc(Problem("humic_susp51.dat"), 11113301))
    End Sub

    ''' <summary>
    ''' With Iprint 2 the listing written before calcite precipitates gives the humic shares of Cu
    ''' and of the fulvic acid in /FA-Cu+, as the final listing does.
    ''' </summary>
    <Fact>
    Public Sub ListingBeforePrecipitationHasHumicShares()
        Dim lines() As String = Problem("humic_calcite.dat")
        Assert.Equal(4, lines.Count(Function(l) l.Contains(""" % bound in species """) AndAlso l.EndsWith("""/FA-Cu+""")))
    End Sub

    <Fact>
    Public Sub MissingParameterFileEndsWithError14()
        Dim lines() As String = Problem("humic_error14.dat")
        Aborted(lines, 14)
    End Sub
End Class

''' <summary>
''' Jobs 6, 7 and 8: fixed activities, solids and gases, checked against the log K values of
''' thermo.dat and solids.dat.
''' </summary>
Public Class SolidsTests

    Function LogActivity(ByVal lines() As String, ByVal id As Integer) As Double
        Return Num(Row(lines, id)(4))
    End Function

    ''' <summary>
    ''' Fixed pH 3, pe 12 and SO4-2 activity 1e-3; Fe+3 + e- = Fe+2 (log K 13.02) sets the ratio
    ''' of the iron activities, and FeSO4 (aq) follows from log K 2.25.
    ''' </summary>
    <Fact>
    Public Sub FixedPhPeAndActivityHold()
        Dim lines() As String = Problem("redox.dat")
        Assert.Equal(3, Value(lines, "Equilibrium pH= "), 1E-6)
        Assert.Equal(12, Value(lines, "Equilibrium pe= "), 1E-6)
        Assert.Equal(-3, LogActivity(lines, 732), 1E-6)
        Assert.Equal(1.02, LogActivity(lines, 280) - LogActivity(lines, 281), 1E-4)
        Assert.Equal(2.25 + LogActivity(lines, 280) - 3, LogActivity(lines, 2807320), 1E-4)
    End Sub

    ''' <summary>
    ''' Calcite as a type III solid: log IAP = -8.48, and the amount that dissolved (a negative
    ''' calculated amount) is the calcium in solution.
    ''' </summary>
    <Fact>
    Public Sub InfiniteSolidHoldsTheSolutionAtSaturation()
        Dim lines() As String = Problem("co2calcite.dat")
        Assert.Equal(-8.48, LogActivity(lines, 150) + LogActivity(lines, 140), 1E-3)
        Dim calcium As Double = Conc(lines, 150) + Conc(lines, 1501400) + Conc(lines, 1501401) + Conc(lines, 1503300)
        Near(calcium, -Conc(lines, 5015000), 0.001)
    End Sub

    ''' <summary>
    ''' With a surface in the problem, the fixed species are reordered; gypsum, whose SO4-2 is
    ''' not a component, gets no row, and calcite must keep its own.
    ''' </summary>
    <Fact>
    Public Sub InfiniteSolidKeepsItsRowBesideASurface()
        Dim lines() As String = Problem("solid_surface.dat")
        Assert.Equal(-8.48, LogActivity(lines, 150) + LogActivity(lines, 140), 0.001)
        Assert.Equal(8, Value(lines, "Equilibrium pH= "), 0.000001)
    End Sub

    ''' <summary>
    ''' CO2 (g) at log p = -3.5: log a(H2CO3*) = 16.681 - 18.149 - 3.5.
    ''' </summary>
    <Fact>
    Public Sub GasAtFixedPartialPressureSetsTheCarbonateSystem()
        Dim lines() As String = Problem("co2calcite.dat")
        Assert.Equal(-4.968, LogActivity(lines, 3301401), 1E-4)
        Dim i As Integer = Array.IndexOf(lines, """Partial pressures of gases:"",1")
        Assert.Equal("""CO2 (g)"",0.000316227766016838", lines(i + 1))
    End Sub

    ''' <summary>
    ''' Gypsum, calcite and brucite are dissolved into the totals; gypsum and calcite precipitate
    ''' back to saturation, brucite stays dissolved.
    ''' </summary>
    <Fact>
    Public Sub FiniteSolidsArePredissolvedThenPrecipitateBack()
        Dim lines() As String = Problem("finite.dat")
        Assert.Contains("""The following TYPE 4 solids have been pre-dissolved:""", lines)
        Dim calcium() As String = Mass(lines, 150)
        Near(0.031, Num(calcium(2)) + Num(calcium(6)), 0.0001)
        Near(Conc(lines, 5015003) + Conc(lines, 5015000), Num(calcium(6)), 0.0001)
        Assert.Equal(-8.48, LogActivity(lines, 150) + LogActivity(lines, 140), 1E-3)
        Assert.True(Num(Row(lines, 5046001)(3)) < 0)
        Near(0.0001, Conc(lines, 460) + Conc(lines, 4607320) + Conc(lines, 4603300) + Conc(lines, 4601400) + Conc(lines, 4601401), 0.001)
    End Sub

    ''' <summary>
    ''' Calcite precipitates first, then dolomite; aragonite stays undersaturated. The status line
    ''' names each mineral as it precipitates.
    ''' </summary>
    <Fact>
    Public Sub PossibleSolidsPrecipitateAndTheStatusLineNamesThem()
        Dim status As New List(Of String)
        Dim record As EventHandler = Sub(s, e) status.Add(frmMain.DefInstance.lblWork.Text)
        AddHandler frmMain.DefInstance.lblWork.TextChanged, record
        Dim lines() As String
        Try
            lines = Problem("possible.dat")
        Finally
            RemoveHandler frmMain.DefInstance.lblWork.TextChanged, record
        End Try
        Assert.Equal({"The mineral Calcite has precipitated!", "The mineral Dolomite has precipitated!"}, status.FindAll(Function(t) t.StartsWith("The mineral")))
        Dim types As Integer = Array.IndexOf(lines, """Type IV - Finite solids (present at equilibrium)""")
        Assert.True(Array.FindIndex(lines, Function(l) l.StartsWith("5015000,")) > types)
        Assert.True(Array.FindIndex(lines, Function(l) l.StartsWith("5015002,")) > types)
        Assert.Equal(-8.48, LogActivity(lines, 150) + LogActivity(lines, 140), 1E-3)
        Assert.Equal(-17.09, LogActivity(lines, 150) + LogActivity(lines, 460) + 2 * LogActivity(lines, 140), 1E-3)
        Assert.True(Num(Row(lines, 5015001)(3)) < 0)
    End Sub

    <Fact>
    Public Sub ExcludedSpeciesLeaveTheMassBalance()
        Dim lines() As String = Problem("exclude.dat")
        Dim excluded As Integer = Array.IndexOf(lines, """Type VI - Excluded species (not present in mole balance)""")
        Assert.True(Array.FindIndex(lines, Function(l) l.StartsWith("1501400,")) > excluded)
        Near(0.001, Conc(lines, 150) + Conc(lines, 1501401) + Conc(lines, 1503300), 0.0001)
    End Sub

    ''' <summary>
    ''' Species below 1e-6 M and saturation indices outside -1..1 are not listed.
    ''' </summary>
    <Fact>
    Public Sub ListingCriteriaFilterSpeciesAndSaturationIndices()
        Dim lines() As String = Problem("criteria.dat")
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("1503300,"))
        Assert.Contains(lines, Function(l) l.StartsWith("3300020,"))
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("5015004,") Or l.StartsWith("5050000,"))
        Dim calcite() As String = Array.Find(lines, Function(l) l.StartsWith("5015000,")).Split(","c)
        Assert.Equal(LogActivity(lines, 150) + LogActivity(lines, 140) + 8.48, Num(calcite(3)), 1E-3)
    End Sub

    <Fact>
    Public Sub MissingSpeciesEndsWithError3()
        Dim lines() As String = Problem("error3.dat")
        Aborted(lines, 3)
        Assert.Contains("""A species named in the input file is not in the species database of the problem.""", lines)
    End Sub
End Class

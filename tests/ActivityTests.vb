''' <summary>
''' Jobs 3, 4 and 5: the extended Debye-Hückel and SIT activity models, a fixed ionic strength, and
''' log K at a temperature other than 25 C. The constants A = 0.51084 and B = 0.32865 are prep's
''' Debye-Hückel parameters at 25 C.
''' </summary>
Public Class ActivityTests
    Const A As Double = 0.51084, B As Double = 0.32865

    ''' <summary>
    ''' log gamma = -A z^2 sqrt(I) / (1 + B a sqrt(I)) + b I, with a and b of Ca+2 from comp.dat
    ''' and of HCO3- from thermo.dat.
    ''' </summary>
    <Fact>
    Public Sub DebyeHuckelUsesTheSizeParametersOfTheDatabases()
        Dim lines() As String = Problem("dh.dat")
        Dim s As Double = Math.Sqrt(Value(lines, "Equilibrium ionic strength(m)= "))
        Near(-4 * A * s / (1 + B * 5 * s) + 0.165 * s * s, LogGamma(lines, 150), 0.001)
        Near(-A * s / (1 + B * 5.4 * s), LogGamma(lines, 3301400), 0.001)
    End Sub

    ''' <summary>
    ''' log gamma = -A z^2 sqrt(I) / (1 + 1.5 sqrt(I)) + sum of epsilon times the concentration of
    ''' each anion, with epsilon from sit_eta.txt, else 0.2 for a 2:1 pair and 0 otherwise. The
    ''' precipitation of gypsum makes a second pass, which sets the water activity from the state
    ''' the first pass left, that of the same solution without gypsum: log K(H2O) = phi ws /
    ''' (55.5084 ln 10), with ws the sum of the concentrations and phi = 1 - 2 ln 10 A (1 + 1.5 s -
    ''' 1 / (1 + 1.5 s) - 2 ln(1 + 1.5 s)) / (1.5^3 ws) + ln 10 (sum of epsilon c+ c-) / (2 ws).
    ''' </summary>
    <Fact>
    Public Sub SitUsesTheInteractionFileAndSetsTheWaterActivity()
        Dim lines() As String = Problem("sit.dat")
        Dim s As Double = Math.Sqrt(Value(lines, "Equilibrium ionic strength(m)= "))
        Dim dh As Double = -A * s / (1 + 1.5 * s)
        Near(dh + 0.03 * Conc(lines, 180) - 0.12 * Conc(lines, 732) - 0.01 * Conc(lines, 3307320) + 0.04 * Conc(lines, 3300020), LogGamma(lines, 500), 0.001)
        Near(4 * dh + 0.14 * Conc(lines, 180) + 0.2 * (Conc(lines, 3307320) + Conc(lines, 3300020)), LogGamma(lines, 150), 0.001)
        Dim open() As String = Problem("sit_open.dat")
        Dim c As Func(Of Integer, Double) = Function(id) Conc(open, id)
        Dim ws As Double = {330, 500, 150, 180, 732, 1503300, 1507320, 3300020, 3307320}.Sum(c)
        s = Math.Sqrt(Value(open, "Equilibrium ionic strength(m)= "))
        Dim eps As Double = (0.03 * c(180) - 0.12 * c(732)) * c(500) + 0.14 * c(150) * c(180)
        Dim phi As Double = 1 - 2 * Math.Log(10) * A * (1 + 1.5 * s - 1 / (1 + 1.5 * s) - 2 * Math.Log(1 + 1.5 * s)) / (3.375 * ws) + Math.Log(10) * eps / (2 * ws)
        Near(phi * ws / (55.5084 * Math.Log(10)), Num(Row(lines, 2)(4)), 0.0001)
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("5007320,"))
    End Sub

    <Fact>
    Public Sub SitWithoutTheInteractionFileUsesTheChargeDefaults()
        Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sit_eta.txt")
        Dim lines() As String
        System.IO.File.Move(file, file & ".away")
        Try
            lines = Problem("sit.dat")
        Finally
            System.IO.File.Move(file & ".away", file)
        End Try
        Dim s As Double = Math.Sqrt(Value(lines, "Equilibrium ionic strength(m)= "))
        Dim dh As Double = -A * s / (1 + 1.5 * s)
        Near(dh, LogGamma(lines, 500), 0.001)
        Near(4 * dh + 0.2 * (Conc(lines, 180) + Conc(lines, 3307320) + Conc(lines, 3300020)), LogGamma(lines, 150), 0.001)
    End Sub

    ''' <summary>
    ''' Surface components listed before the ions take no part in SIT, and Cu+2, which
    ''' sit_eta.txt lacks, still gets the 2:1 default of 0.2 with Cl-.
    ''' </summary>
    <Fact>
    Public Sub SitDefaultsReachPastSurfaceComponents()
        Dim lines() As String = Problem("sit_surface.dat")
        Dim s As Double = Math.Sqrt(Value(lines, "Equilibrium ionic strength(m)= "))
        Near(-4 * A * s / (1 + 1.5 * s) + 0.2 * (Conc(lines, 180) + Conc(lines, 3300020)), LogGamma(lines, 231), 0.001)
    End Sub

    ''' <summary>
    ''' With Fions 0.1 the Davies coefficients are those at I = 0.1, although the solution's own
    ''' ionic strength is about 0.007.
    ''' </summary>
    <Fact>
    Public Sub FixedIonicStrengthSetsTheActivityCoefficients()
        Dim lines() As String = Problem("fixedi.dat")
        Assert.Equal(0.1, Value(lines, "Equilibrium ionic strength(m)= "), 1E-6)
        Near(-4 * A * (Math.Sqrt(0.1) / (1 + Math.Sqrt(0.1)) - 0.3 * 0.1), LogGamma(lines, 150), 0.001)
    End Sub

    ''' <summary>
    ''' At 35 C, Vh = -0.0056852: MgSO4(aq) 2.37 - 19.0372 Vh by van 't Hoff; HCO3- 10.329 plus the
    ''' change of its power function from 298.16 K; gypsum 4.58 - 0.4561 Vh; calcite its power
    ''' function at 308.16 K.
    ''' </summary>
    <Fact>
    Public Sub TemperatureCorrectsLogK()
        Dim lines() As String = Problem("temp35.dat")
        Assert.Equal(2.47823, Num(Row(lines, 4607320)(6)) + LogGamma(lines, 4607320), 1E-4)
        Assert.Equal(10.25244, Num(Row(lines, 3301400)(6)) + LogGamma(lines, 3301400), 1E-4)
        Dim gypsum() As String = Array.Find(lines, Function(l) l.StartsWith("5015003,")).Split(","c)
        Assert.Equal(4.58259, Num(gypsum(3)) - Num(gypsum(2)), 1E-4)
        Dim calcite() As String = Array.Find(lines, Function(l) l.StartsWith("5015000,")).Split(","c)
        Assert.Equal(8.5431, Num(calcite(3)) - Num(calcite(2)), 1E-4)
    End Sub
End Class

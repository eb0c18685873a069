''' <summary>
''' Jobs 13 and 14: sweeps, titrations, lists of values, evaporation and diagrams, read from the
''' sweep table (one row per point, the last included) and vmint.out.
''' </summary>
Public Class SweepTests

    ''' <summary>
    ''' The data rows of the sweep table, each split into its fields.
    ''' </summary>
    Function Rows() As String()()
        Dim lines() As String = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sweep.out"))
        Return lines.Skip(3).Select(Function(l) l.Split(","c)).ToArray()
    End Function

    ''' <summary>
    ''' Columns: pH, log a(CO3-2), log a(HCO3-); log a(HCO3-) - log a(CO3-2) = 10.329 - pH.
    ''' </summary>
    <Fact>
    Public Sub PhSweepStepsThePh()
        Dim lines() As String = Problem("sweep_ph.dat")
        Dim table()() As String = Rows()
        Assert.Equal(5, table.Length)
        For k As Integer = 0 To 4
            Assert.Equal(7 + 0.5 * k, Num(table(k)(0)), 0.000001)
            Assert.Equal(10.329 - Num(table(k)(0)), Num(table(k)(2)) - Num(table(k)(1)), 0.0001)
        Next k
        Assert.Contains("""The fixed pH is "",9", lines)
    End Sub

    ''' <summary>
    ''' Columns: CO2 (g) pressure, pH, dissolved Ca+2 over calcite; the pressure steps by 10^0.5,
    ''' vmint.out lists each point's pressure, and more CO2 dissolves more calcite.
    ''' </summary>
    <Fact>
    Public Sub GasSweepStepsThePartialPressure()
        Dim lines() As String = Problem("sweep_gas.dat")
        Dim table()() As String = Rows()
        Assert.Equal(4, table.Length)
        For k As Integer = 0 To 3
            Near(10 ^ (-3.5 + 0.5 * k), Num(table(k)(0)), 0.000001)
            If k > 0 Then Assert.True(Num(table(k)(2)) > Num(table(k - 1)(2)))
        Next k
        Assert.Contains("""CO2 (g)"",0.01", lines)
    End Sub

    ''' <summary>
    ''' Columns: Ca+2 total, CaCO3 (aq); the total steps by 1 mM from the input's 1 mM.
    ''' </summary>
    <Fact>
    Public Sub TotalSweepStepsTheTotal()
        Problem("sweep_total.dat")
        Dim table()() As String = Rows()
        Assert.Equal(4, table.Length)
        For k As Integer = 0 To 3
            Near(0.001 * (k + 1), Num(table(k)(0)), 0.000001)
            If k > 0 Then Assert.True(Num(table(k)(1)) > Num(table(k - 1)(1)))
        Next k
    End Sub

    ''' <summary>
    ''' 100 mL of 4 mM Na+ take 0.5 mL of 0.1 M HCl per point: Na+ is diluted and Cl- added, and
    ''' the pH falls. With a second titration the first point is the solution before any titrant.
    ''' </summary>
    <Fact>
    Public Sub TitrationAddsTitrantWithDilution()
        Problem("titration.dat")
        Dim table()() As String = Rows()
        Assert.Equal(4, table.Length)
        For k As Integer = 1 To 4
            Dim volume As Double = 100 + 0.5 * k
            Near(0.004 * 100 / volume, Num(table(k - 1)(0)), 0.000001)
            Near(0.1 * 0.5 * k / volume, Num(table(k - 1)(1)), 0.0001)
            If k > 1 Then Assert.True(Num(table(k - 1)(3)) < Num(table(k - 2)(3)))
        Next k
        Problem("titration2.dat")
        Dim second()() As String = Rows()
        Assert.Equal(0.004, Num(second(0)(0)), 0.000000001)
        Near(Num(table(2)(0)), Num(second(3)(0)), 0.000001)
    End Sub

    ''' <summary>
    ''' A list of totals sets the Ca+2 total of each point; a list of pH values sets the pH.
    ''' </summary>
    <Fact>
    Public Sub ListSweepAppliesEachValue()
        Problem("list_total.dat")
        Dim table()() As String = Rows()
        Assert.Equal({0.001, 0.002, 0.004}, table.Select(Function(r) Num(r(0))))
        Assert.True(Num(table(2)(1)) > Num(table(1)(1)) And Num(table(1)(1)) > Num(table(0)(1)))
        Problem("list_ph.dat")
        table = Rows()
        Assert.Equal({7.0, 8.0, 9.5}, table.Select(Function(r) Num(r(0))))
        Assert.Equal(10.329 - 9.5, Num(table(2)(2)) - Num(table(2)(1)), 0.0001)
    End Sub

    ''' <summary>
    ''' Concentration factors 1, 2 and 5 multiply the totals of 1 mM CaCl2.
    ''' </summary>
    <Fact>
    Public Sub EvaporationConcentratesTheTotals()
        Problem("evaporation.dat")
        Dim table()() As String = Rows()
        Dim factors() As Double = {1, 2, 5}
        Assert.Equal(3, table.Length)
        For k As Integer = 0 To 2
            Near(0.003 * factors(k), Num(table(k)(0)), 0.001)
            Near(0.001 * factors(k), Num(table(k)(1)), 0.000001)
            Near(0.002 * factors(k), Num(table(k)(2)), 0.000001)
        Next k
    End Sub

    ''' <summary>
    ''' 1 g/L of hydrous ferric oxide evaporated by 2 has the surface charge of the suspension
    ''' written out at 2 g/L with twice the totals.
    ''' </summary>
    <Fact>
    Public Sub EvaporationConcentratesTheSolidsToo()
        Dim lines() As String = Problem("evaporation_hfo.dat")
        Near(Electrostatics(lines, 2)(1), Electrostatics(lines, 1)(1), 0.0001)
    End Sub

    ''' <summary>
    ''' The pH sweep 2, 2.5, 3 is repeated at pe 10, 12 and 14; Fe+3 + e- = Fe+2 (log K 13.02)
    ''' sets log a(Fe+2) - log a(Fe+3) = 13.02 - pe.
    ''' </summary>
    <Fact>
    Public Sub DiagramRepeatsTheSweepForEachPe()
        Problem("diagram.dat")
        Dim table()() As String = Rows()
        Assert.Equal(9, table.Length)
        For k As Integer = 0 To 8
            Assert.Equal(2 + 0.5 * (k Mod 3), Num(table(k)(0)), 0.000001)
            Assert.Equal(10 + 2 * (k \ 3), Num(table(k)(1)), 0.000001)
            Assert.Equal(13.02 - Num(table(k)(1)), Num(table(k)(2)) - Num(table(k)(3)), 0.0001)
        Next k
    End Sub

    ''' <summary>
    ''' The example after a diagram is solved as when alone, and a total sweep after a gas sweep
    ''' steps its total upward.
    ''' </summary>
    <Fact>
    Public Sub SweepStateDoesNotCarryIntoTheNextProblem()
        Dim alone() As String = Problem("example.dat")
        Dim lines() As String = Problem("diagram_then_example.dat")
        Dim second() As String = lines.Skip(Array.LastIndexOf(lines, """RESULTS:""")).ToArray()
        Assert.Equal(alone.Skip(Array.IndexOf(alone, """RESULTS:""")), second)
        Problem("gas_then_total.dat")
        Dim table()() As String = Rows()
        Assert.Equal({0.001, 0.002, 0.003, 0.004}, table.Skip(4).Select(Function(r) Math.Round(Num(r(2)), 6)))
    End Sub
End Class

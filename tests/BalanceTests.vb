''' <summary>
''' Jobs 9 to 12: the charge check and the charge-balance option, alkalinity, the solid option,
''' several problems in one file and the error messages.
''' </summary>
Public Class BalanceTests

    Function Count(ByVal lines() As String, ByVal line As String) As Integer
        Return Array.FindAll(lines, Function(l) l = line).Length
    End Function

    ''' <summary>
    ''' 10 mM Na+ against 1 mM Cl- is 82 % out of balance: error 8, then the same problem with
    ''' the imbalance allowed runs.
    ''' </summary>
    <Fact>
    Public Sub ChargeImbalanceGivesError8UnlessAllowed()
        Dim lines() As String = Problem("charge.dat")
        Assert.Equal(1, Count(lines, """****ERROR CODE: 8"""))
        Assert.Contains("""The input totals are more than 30 % out of charge balance.""", lines)
        Assert.Equal(2, Count(lines, """END OF THIS PROBLEM"""))
        Assert.Contains("""Equilibrium pH= "",8.3", lines)
    End Sub

    ''' <summary>
    ''' The faulty problem, stopped before it is solved, has its own row in the sweep table.
    ''' </summary>
    <Fact>
    Public Sub EachProblemHasItsOwnSweepRow()
        Problem("charge.dat")
        Dim rows() As String = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sweep.out"))
        Assert.Equal(2, rows.Length)
        Assert.EndsWith("""The input totals are more than 30 % out of charge balance.Check the totals, or allow the imbalance."",", rows(0))
        Assert.EndsWith("""no"",", rows(1))
    End Sub

    <Fact>
    Public Sub ChargeBalanceOptionReachesElectroneutrality()
        Dim lines() As String = Problem("chargebal.dat")
        Dim sums() As String = lines(Array.IndexOf(lines, """Charge balance: SPECIATED""") + 1).Split(","c)
        Near(Num(sums(1)), Num(sums(3)), 0.00001)
        Assert.InRange(Value(lines, "Equilibrium pH= "), 10, 11)
    End Sub

    ''' <summary>
    ''' With 1 mM entered for CO3-2, the alkalinity is 2 meq/L. The carbonate total is that, less
    ''' the alkalinity that carbonate species carry beyond one equivalent (CO3-2, CaCO3, MgCO3, CuCO3,
    ''' NaCO3-), less the non-carbonate alkalinity of all eleven species of alk.mdb (hydroxo
    ''' complexes, less H+), plus H2CO3*, which carries none.
    ''' </summary>
    <Fact>
    Public Sub AlkalinityCorrectsTheCarbonateTotal()
        Dim lines() As String = Problem("alk.dat")
        Dim noncarbonate As Double = Conc(lines, 3300020) + Conc(lines, 1503300) - Conc(lines, 330) + Conc(lines, 4603300) _
            + Conc(lines, 2313300) + 2 * Conc(lines, 2313301) + Conc(lines, 2803300) + Conc(lines, 2813300) _
            + 2 * Conc(lines, 2813301) + 3 * Conc(lines, 2813302) + 4 * Conc(lines, 2813303)
        Near(noncarbonate, Value(lines, "Non-carbonate alkalinity= "), 0.0001)
        Dim total As Double = Num(Array.Find(lines, Function(l) l.StartsWith("140,")).Split(","c)(2))
        Near(0.002 - Conc(lines, 140) - Conc(lines, 1501400) - Conc(lines, 4601400) - Conc(lines, 2311400) - Conc(lines, 5001400) _
            - noncarbonate + Conc(lines, 3301401), total, 0.0001)
    End Sub

    ''' <summary>
    ''' The example's totals times 10 in mol/kg of solid with L/S = 10 L/kg give the example.
    ''' </summary>
    <Fact>
    Public Sub SolidOptionDividesTheTotalsByTheLiquidSolidRatio()
        Dim lines() As String = Problem("solidopt.dat")
        Assert.Equal(0.001, Num(Array.Find(lines, Function(l) l.StartsWith("150,")).Split(","c)(2)), 0.0000000001)
        Near(0.00096477, Conc(lines, 150), 0.0003)
    End Sub

    ''' <summary>
    ''' A faulty first problem (error 9, reported once) does not change the second, the example.
    ''' </summary>
    <Fact>
    Public Sub EachProblemIsSolvedAsIfAlone()
        Dim alone() As String = Problem("example.dat")
        Dim lines() As String = Problem("twoproblems.dat")
        Assert.Equal(1, Count(lines, """****ERROR CODE: 9"""))
        Dim second() As String = lines.Skip(Array.IndexOf(lines, """END OF THIS PROBLEM""") + 1).ToArray()
        Assert.Equal(alone.Skip(Array.IndexOf(alone, """RESULTS:""")), second.Skip(Array.IndexOf(second, """RESULTS:""")))
    End Sub

    <Fact>
    Public Sub MissingDatabaseEndsWithError14()
        Dim lines() As String = Problem("error14.dat")
        Aborted(lines, 14)
        Assert.Contains("""A database or parameter file named in the input file was not found.""", lines)
    End Sub
End Class

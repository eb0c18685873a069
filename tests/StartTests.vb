''' <summary>
''' Jobs 1 and 2: the start runs a problem file, shows its progress and writes an aqueous
''' speciation that follows from the databases.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsProgressAndWritesResults()
        Dim lines() As String = Problem("example.dat")
        Assert.Equal("1", frmMain.DefInstance.lblProbno.Text)
        Assert.True(CInt(frmMain.DefInstance.txtIter.Text) > 0)
        Assert.Equal("Computations finished", frmMain.DefInstance.lblWork.Text)
        Assert.Contains("""END OF THIS PROBLEM""", lines)
    End Sub

    ''' <summary>
    ''' The expected values were solved independently from the log K values of thermo.dat, the
    ''' Davies equation with A = 0.51084 (prep's value at 25 C) and b = 0.3, and the mass balances
    ''' of the example at pH 8.3.
    ''' </summary>
    <Fact>
    Public Sub AqueousSpeciationMatchesHandCalculation()
        Dim lines() As String = Problem("example.dat")
        Near(0.00096477, Conc(lines, 150), 0.0003)
        Near(0.000023334, Conc(lines, 140), 0.0003)
        Near(0.000018618, Conc(lines, 1501400), 0.0003)
        Near(0.0069412, Value(lines, "Equilibrium ionic strength(m)= "), 0.0003)
    End Sub

    ''' <summary>
    ''' The starting guess of Cu+2 at pH 6 is its total over 1 + K(CuOH+)/aH + K(Cu(OH)2)/aH^2,
    ''' and it is listed among the improved guesses.
    ''' </summary>
    <Fact>
    Public Sub CopperGetsAnImprovedStartingGuess()
        Dim lines() As String = Problem("isotherm_lf.dat")
        Dim guessed As String = Array.Find(lines, Function(l) l.StartsWith("""Log activity:"",""Cu+2"","))
        Assert.NotNull(guessed)
        Near(Math.Log10(0.00001 / (1 + 10 ^ -8 / 10 ^ -6 + 10 ^ -13.68 / 10 ^ -12)), Num(guessed.Split(","c)(2)), 0.00001)
    End Sub
End Class

''' <summary>
''' Job 18: the isotherm models of Iso_CorrectlogK, each checked against its equation at the
''' computed Cu+2 activity, with x0 = 0.1 mM of sites.
''' </summary>
Public Class IsothermTests

    Function Activity(ByVal lines() As String, ByVal id As Integer) As Double
        Return Num(Row(lines, id)(3))
    End Function

    ''' <summary>
    ''' q = x0 (K a)^n / (1 + (K a)^n), log K 4.5, n 0.6.
    ''' </summary>
    <Fact>
    Public Sub LangmuirFreundlich()
        Dim lines() As String = Problem("isotherm_lf.dat")
        Dim ka As Double = (10 ^ 4.5 * Activity(lines, 231)) ^ 0.6
        Near(0.0001 * ka / (1 + ka), Conc(lines, 13112310), 0.0001)
    End Sub

    ''' <summary>
    ''' q(Cu) = n(Cu)/n(ref) x0 (K a)^n(Cu) / S S^p / (1 + S^p), S the sum of (K a)^n over H+
    ''' (log K 4, n 0.8) and Cu+2 (log K 2.5, n 0.5), p 0.6, n(ref) 0.8.
    ''' </summary>
    <Fact>
    Public Sub Nica()
        Dim lines() As String = Problem("isotherm_nica.dat")
        Dim h As Double = (10 ^ 4 * Activity(lines, 330)) ^ 0.8, cu As Double = (10 ^ 2.5 * Activity(lines, 231)) ^ 0.5
        Dim s As Double = h + cu
        Near(0.5 / 0.8 * 0.0001 * cu / s * s ^ 0.6 / (1 + s ^ 0.6), Conc(lines, 13212310), 0.0001)
    End Sub

    ''' <summary>
    ''' q = 10^logK ln(a) + b with log K -5 and b 1 mM.
    ''' </summary>
    <Fact>
    Public Sub Temkin()
        Dim lines() As String = Problem("isotherm_temkin.dat")
        Near(0.00001 * Math.Log(Activity(lines, 231)) + 0.001, Conc(lines, 13012310), 0.0001)
    End Sub

    ''' <summary>
    ''' A problem without isotherms after one with them reads no isotherm database.
    ''' </summary>
    <Fact>
    Public Sub IsothermDatabaseStaysWithItsProblem()
        Dim lines() As String = Problem("isotherm_then_example.dat")
        Assert.DoesNotContain(lines, Function(l) l.Contains("SPECIES IGNORED"))
    End Sub

    <Fact>
    Public Sub MissingIsothermDatabaseEndsWithError14()
        Dim lines() As String = Problem("isotherm_error14.dat")
        Aborted(lines, 14)
    End Sub
End Class

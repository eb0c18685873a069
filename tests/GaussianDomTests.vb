''' <summary>
''' Job 19: the Gaussian DOM model with dom_gauss.dat: 10 mg C/L of 10 umol sites/mg C, so T =
''' 0.1 mM of sites; log K 4 (H+, sigma 1.5), 5 (Cu+2) and 2.5 (Ca+2).
''' </summary>
Public Class GaussianDomTests

    ''' <summary>
    ''' The complex concentration is T times the average, over a normal distribution of the log K
    ''' shift d with sigma 1.5, of A(Cu) 10^d / (1 + 10^d (A(H) + A(Cu) + A(Ca))), where A is
    ''' K times the master's activity, corrected by the activity coefficients of complex and site.
    ''' The average is taken here by Simpson's rule over d from -12 to 12.
    ''' </summary>
    <Fact>
    Public Sub BoundMetalIsTheGaussianAverage()
        Dim lines() As String = Problem("dom1.dat")
        Dim site As Double = Math.Log10(Num(Row(lines, 144)(5)))
        Dim a As Func(Of Double, Integer, Integer, Double) = Function(logk, master, complex) 10 ^ (logk + Math.Log10(Num(Row(lines, master)(3))) - Math.Log10(Num(Row(lines, complex)(5))) + site)
        Dim h As Double = a(4, 330, 1443300), cu As Double = a(5, 231, 1442310), ca As Double = a(2.5, 150, 1441500)
        Dim sum As Double, n As Integer = 2400
        For k As Integer = 0 To n
            Dim d As Double = -12 + 24.0 * k / n
            Dim f As Double = Math.Exp(-d * d / (2 * 1.5 ^ 2)) / (1.5 * Math.Sqrt(2 * Math.PI)) * cu * 10 ^ d / (1 + 10 ^ d * (h + cu + ca))
            sum += f * If(k = 0 Or k = n, 1, If(k Mod 2 = 1, 4, 2)) * 24.0 / n / 3
        Next k
        Near(0.0001 * sum, Conc(lines, 1442310), 0.001)
    End Sub

    ''' <summary>
    ''' Variable charge (Idom 2): 5 sites per molecule (DOC / (10 x 50 % x 1000 g/mol) = 0.02 mM of
    ''' molecules), the site charge -5 + 4 x (sum of the complexes' added charge)/T, and the DOM
    ''' species entering the ionic strength as molecules (c / 5) with their charge.
    ''' </summary>
    <Fact>
    Public Sub VariableChargeEntersTheIonicStrength()
        Dim lines() As String = Problem("dom2.dat")
        Dim charges As New Dictionary(Of Integer, Double) From {{330, 1}, {500, 1}, {150, 2}, {231, 2}, {180, -1}, {3300020, -1}, {1503300, 1}, {2313300, 1}, {2311800, 1}}
        Dim sum As Double
        For Each kv As KeyValuePair(Of Integer, Double) In charges
            sum += Conc(lines, kv.Key) * kv.Value ^ 2
        Next kv
        Dim site As Double = -5 + 4 * (Conc(lines, 1443300) + 2 * Conc(lines, 1442310) + 2 * Conc(lines, 1441500)) / 0.0001
        sum += (Conc(lines, 144) * site ^ 2 + Conc(lines, 1443300) * (1 + site) ^ 2 + (Conc(lines, 1442310) + Conc(lines, 1441500)) * (2 + site) ^ 2) / 5
        Near(sum / 2, Value(lines, "Equilibrium ionic strength(m)= "), 0.001)
    End Sub

    <Fact>
    Public Sub MissingDomLibraryEndsWithError14()
        Dim lines() As String = Problem("dom_error14.dat")
        Aborted(lines, 14)
    End Sub
End Class

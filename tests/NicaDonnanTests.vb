''' <summary>
''' Job 21: the NICA-Donnan model with the generic fulvic and humic acid parameters
''' (genFA.npf.txt, genHA.npf.txt, nica_fa.dat, nica_ha.dat) and the Donnan phase of donnan.cdb,
''' 10 mg/L of each acid, 1 uM Cu+2, 1 mM Ca+2, pH 6.
''' </summary>
Public Class NicaDonnanTests

    ''' <summary>
    ''' Cu+2 bound to site 1 by the NICA equation,
    ''' q = n(Cu)/n(H) Q m (K c)^n(Cu) / S S^p / (1 + S^p), S the sum of (K c)^n over H+, Cu+2
    ''' and Ca+2, with c the Donnan concentrations: the Donnan species per liter over the Donnan
    ''' volume per liter, V m, log V = b (1 - log I) - 1 (L/kg, m in kg/L).
    ''' </summary>
    Function BoundCopper(ByVal lines() As String, ByVal mass As Double, ByVal b As Double, ByVal q As Double, ByVal p As Double, ByVal constants(,) As Double, ByVal donnan() As Integer) As Double
        Dim volume As Double = 10 ^ (b * (1 - Math.Log10(Value(lines, "Equilibrium ionic strength(m)= "))) - 1) * mass * 0.001
        Dim terms(2) As Double
        For k As Integer = 0 To 2
            terms(k) = (10 ^ constants(k, 0) * Conc(lines, donnan(k)) / volume) ^ constants(k, 1)
        Next k
        Dim s As Double = terms.Sum()
        Return constants(1, 1) / constants(0, 1) * q * mass * terms(1) / s * s ^ p / (1 + s ^ p)
    End Function

    ''' <summary>
    ''' log K and n of H+, Cu+2 and Ca+2 on site 1 of fulvic and of humic acid.
    ''' </summary>
    ReadOnly Fulvic(,) As Double = {{2.34, 0.66}, {0.26, 0.53}, {-2.13, 0.85}}
    ReadOnly Humic(,) As Double = {{2.93, 0.81}, {2.23, 0.56}, {-1.37, 0.78}}

    <Fact>
    Public Sub FulvicAcid()
        Dim lines() As String = Problem("nica_fa_only.dat")
        Near(BoundCopper(lines, 0.01, 0.66, 0.00588, 0.59, Fulvic, {6701, 6704, 6703}), Conc(lines, 13412310), 0.0001)
    End Sub

    <Fact>
    Public Sub FulvicAndHumicAcid()
        Dim lines() As String = Problem("nica_fa_ha.dat")
        Near(BoundCopper(lines, 0.01, 0.66, 0.00588, 0.59, Fulvic, {6701, 6704, 6703}), Conc(lines, 13412310), 0.0001)
        Near(BoundCopper(lines, 0.01, 0.49, 0.00315, 0.62, Humic, {7701, 7704, 7703}), Conc(lines, 13512310), 0.0001)
    End Sub

    ''' <summary>
    ''' Version FD: the dissolved 10 of 20 mg/L carry the sites.
    ''' </summary>
    <Fact>
    Public Sub VersionFd()
        Dim lines() As String = Problem("nica_fd.dat")
        Near(BoundCopper(lines, 0.01, 0.66, 0.00588, 0.59, Fulvic, {6701, 6704, 6703}), Conc(lines, 13412310), 0.0001)
    End Sub

    ''' <summary>
    ''' Suspended version FD: the solid 10 mg/L of fulvic acid (sites 1343) binds through its own
    ''' Donnan phase (the "(s)" species), the dissolved part through the other.
    ''' </summary>
    <Fact>
    Public Sub SuspendedVersionFd()
        Dim lines() As String = Problem("nica_susp.dat")
        Near(BoundCopper(lines, 0.01, 0.66, 0.00588, 0.59, Fulvic, {8701, 8704, 8703}), Conc(lines, 13432310), 0.0001)
        Near(BoundCopper(lines, 0.01, 0.66, 0.00588, 0.59, Fulvic, {6701, 6704, 6703}), Conc(lines, 13412310), 0.0001)
    End Sub

    <Fact>
    Public Sub MissingParameterFileEndsWithError14()
        Dim lines() As String = Problem("nica_error14.dat")
        Aborted(lines, 14)
    End Sub
End Class

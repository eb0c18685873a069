''' <summary>
''' Job 17: the diffuse layer with explicit counter-ions (clay_gt.cdb), permanent charge and
''' Gaines-Thomas exchange.
''' </summary>
Public Class DiffuseLayerTests

    ''' <summary>
    ''' The total of a component in the component table (Anal mol).
    ''' </summary>
    Function Total(ByVal lines() As String, ByVal id As Integer) As Double
        Return Num(Array.Find(lines, Function(l) l.StartsWith(id & ",""")).Split(","c)(2))
    End Function

    ''' <summary>
    ''' The positive surface of HFO at pH 5 draws Cl- into its diffuse layer: the Cl- there
    ''' balances sig0 times the surface area per liter (600 m2/L) over F.
    ''' </summary>
    <Fact>
    Public Sub CounterIonsAccumulateInTheDiffuseLayer()
        Dim lines() As String = Problem("dl_hfo.dat")
        Dim sig0 As Double = Electrostatics(lines)(1)
        Near(sig0 * 600 / 96487, Conc(lines, 1611), 0.0001)
    End Sub

    ''' <summary>
    ''' 1 mmol/L of permanent surface charge, or of interlayer charge, less the charge of the edge
    ''' species (the total of PSIo), is balanced by the Na+ and Ca+2 of the diffuse layer, also
    ''' when the interlayer problem comes first in the file.
    ''' </summary>
    <Fact>
    Public Sub PermanentChargeIsBalancedByCations()
        For Each name As String In {"dl_perm.dat", "dl_int.dat", "dl_int_then_perm.dat"}
            Dim lines() As String = Problem(name)
            lines = lines.Skip(Array.LastIndexOf(lines, """RESULTS:""")).ToArray()
            Near(0.001 - Total(lines, 813), Conc(lines, 1601) + 2 * Conc(lines, 1603), 0.0001)
        Next name
    End Sub

    ''' <summary>
    ''' On a fixed-charge exchanger the equivalent fractions E fill the 1 mmol/L of charge and
    ''' follow E(Ca) a(Na)^2 / (E(Na)^2 a(Ca)) = 10^0.8 (log K of Ca+2D 0.8, of Na+D 0). Two
    ''' exchangers of half the charge each hold the same fractions.
    ''' </summary>
    <Fact>
    Public Sub GainesThomasExchangeFollowsTheConstants()
        Dim lines() As String = Problem("exchange.dat")
        Dim na As Double = Conc(lines, 1601) / 0.001, ca As Double = 2 * Conc(lines, 1603) / 0.001
        Near(1, na + ca, 0.0001)
        Near(10 ^ 0.8, ca * Num(Row(lines, 500)(3)) ^ 2 / (na ^ 2 * Num(Row(lines, 150)(3))), 0.001)
        lines = Problem("exchange2.dat")
        Near(na * 0.0005, Conc(lines, 1601), 0.0001)
        Near(na * 0.0005, Conc(lines, 2601), 0.0001)
    End Sub
End Class

''' <summary>
''' Job 22: the biotic ligand model with blm.dat: 3e-15 mol/L of ligand (Dum_grav 30 with the "t"
''' flag) shared between the free ligand and its Cu+2, Ca+2, Mg+2, Na+ and H+ complexes.
''' </summary>
Public Class BlmTests

    ''' <summary>
    ''' c(Cu-BL) = T K(Cu) a(Cu) / (1 + sum of K a), log K 7.4 (Cu), 3.6 (Ca, Mg), 3 (Na), 5.4 (H).
    ''' The mass and percentage distributions count the free ligand once, as the balance does.
    ''' </summary>
    <Fact>
    Public Sub CopperOnTheBioticLigandFollowsTheConstants()
        Dim lines() As String = Problem("biotic.dat")
        Dim a As Func(Of Integer, Double) = Function(id) Num(Row(lines, id)(3))
        Dim cu As Double = 10 ^ 7.4 * a(231)
        Dim sum As Double = 1 + cu + 10 ^ 3.6 * (a(150) + a(460)) + 10 ^ 3 * a(500) + 10 ^ 5.4 * a(330)
        Near(0.000000000000003 * cu / sum, Conc(lines, 1272310), 0.001)
        Near(0.000000000000003, Num(Mass(lines, 127)(2)), 0.000001)
        Dim share As String = Array.Find(lines, Function(l) l.EndsWith(""" % bound in species "",1272310,""Cu-BL"""))
        Near(100 * Conc(lines, 1272310) / 0.000000000000003, Num(share.Split(","c)(0)), 0.0001)
    End Sub
End Class

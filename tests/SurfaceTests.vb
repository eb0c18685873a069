''' <summary>
''' Jobs 15 and 16: the surface complexation models and particle shapes, checked against their
''' charge-potential equations at the potentials they print. Ee = 0.117388 and W = F/2RT = 19.4616
''' are prep's and SC_adsorb1's constants at 25 C; F = 96487 C/mol.
''' </summary>
Public Class SurfaceTests
    Const Ee As Double = 0.117388, W As Double = 19.4616, F As Double = 96487

    ''' <summary>
    ''' The charge of a diffuse layer at potential psi: Ee sqrt(I) sinh(W psi).
    ''' </summary>
    Function Diffuse(ByVal lines() As String, ByVal psi As Double) As Double
        Return Ee * Math.Sqrt(Value(lines, "Equilibrium ionic strength(m)= ")) * Math.Sinh(W * psi)
    End Function

    ''' <summary>
    ''' Charge per m2 of the species' coefficients on one plane, for the given area per liter.
    ''' </summary>
    Function Charge(ByVal lines() As String, ByVal area As Double, ByVal ids() As Integer, ByVal coefficients() As Double) As Double
        Dim sum As Double
        For k As Integer = 0 To ids.Length - 1
            sum += coefficients(k) * Conc(lines, ids(k))
        Next k
        Return sum * F / area
    End Function

    <Fact>
    Public Sub ConstantCapacitanceModel()
        Dim lines() As String = Problem("scm_ccm.dat")
        Dim e() As Double = Electrostatics(lines)
        Near(1.06 * e(0), e(1), 0.000001)
        Near(Charge(lines, 500, {8113300, 8113301, 8112310}, {1, -1, 1}), e(1), 0.0001)
    End Sub

    <Fact>
    Public Sub DiffuseLayerModel()
        Dim lines() As String = Problem("scm_dlm.dat")
        Dim e() As Double = Electrostatics(lines)
        Near(Diffuse(lines, e(0)), e(1), 0.0001)
        Near(Charge(lines, 600, {8113300, 8113301, 8123300, 8123301, 8111500, 8121500, 8112310, 8122310}, {1, -1, 1, -1, 2, 1, 1, 1}), e(1), 0.0001)
    End Sub

    <Fact>
    Public Sub TripleLayerModel()
        Dim lines() As String = Problem("scm_tlm.dat")
        Dim e() As Double = Electrostatics(lines)
        Near(1 * (e(0) - e(2)), e(1), 0.000001)
        Near(0.2 * (e(4) - e(2)), e(5), 0.000001)
        Near(-e(1) - e(5), e(3), 0.000001)
        Near(-Diffuse(lines, e(4)), e(5), 0.001)
        Near(Charge(lines, 500, {8113302, 8113303}, {-1, 1}), e(3), 0.0001)
    End Sub

    ''' <summary>
    ''' One-pK (reference charge -0.5 on 5.74 mM of sites) and two-pK basic Stern models.
    ''' </summary>
    <Fact>
    Public Sub BasicSternModel()
        Dim lines() As String = Problem("scm_bs1.dat")
        Dim e() As Double = Electrostatics(lines)
        Near(0.9 * (e(0) - e(4)), e(1), 0.000001)
        Near(-Diffuse(lines, e(4)), e(6), 0.001)
        Near(-e(1) - e(6), e(5), 0.000001)
        Near(Charge(lines, 1000, {8123300, 8123301}, {1, 1}) - 0.5 * 0.00574 * F / 1000, e(1), 0.0001)
        lines = Problem("scm_bs2.dat")
        e = Electrostatics(lines)
        Near(1 * (e(0) - e(4)), e(1), 0.000001)
        Near(-Diffuse(lines, e(4)), e(6), 0.001)
    End Sub

    ''' <summary>
    ''' One-pK three-plane model with the sulfate complex's charge shared by the 0- and 1-planes,
    ''' and the two-pK variant.
    ''' </summary>
    <Fact>
    Public Sub ThreePlaneModel()
        Dim lines() As String = Problem("scm_tp1.dat")
        Dim e() As Double = Electrostatics(lines)
        Near(0.9 * (e(0) - e(2)), e(1), 0.000001)
        Near(-Diffuse(lines, e(4)), e(6), 0.001)
        Near(5 * (e(4) - e(2)) - e(6), e(5), 0.000001)
        Near(-e(1) - 5 * (e(4) - e(2)), e(3), 0.000001)
        Near(Charge(lines, 1000, {8127320}, {-1.5}), e(3), 0.0001)
        lines = Problem("scm_tp2.dat")
        e = Electrostatics(lines)
        Near(1 * (e(0) - e(2)), e(1), 0.000001)
        Near(Charge(lines, 500, {8113302, 8113303}, {-1, 1}), e(3), 0.0001)
    End Sub

    ''' <summary>
    ''' HFO split over two surfaces of 0.5 g/L each sorbs the Cu+2 that 1 g/L on one surface does.
    ''' </summary>
    <Fact>
    Public Sub TwoSurfacesShareTheSorption()
        Dim one() As String = Problem("scm_dlm.dat")
        Dim two() As String = Problem("scm_two.dat")
        Near(Conc(one, 8112310) + Conc(one, 8122310), Conc(two, 8112310) + Conc(two, 8122310) + Conc(two, 8212310) + Conc(two, 8222310), 0.0001)
    End Sub

    ''' <summary>
    ''' At I = 0.01 a radius of 3.0415 nm gives kappa a = 1. The diffuse charge is multiplied by
    ''' the shape factor: for a sphere sqrt(1 + 2/(ka cosh^2(y)) + 8 ln cosh(y)/(ka^2 sinh^2(2y))),
    ''' for a cylinder sqrt(1 + ((K1(ka)/K0(ka))^2 - 1)/cosh^2(y)), with y = W psi0/2 and
    ''' K0(1) = 0.42102443824070834, K1(1) = 0.6019072301972346.
    ''' </summary>
    <Fact>
    Public Sub SphereAndCylinderCorrectTheDiffuseCharge()
        Dim lines() As String = Problem("scm_sphere.dat")
        Dim e() As Double = Electrostatics(lines)
        Dim y As Double = W * e(0) / 2
        Dim factor As Double = Math.Sqrt(1 + 2 / Math.Cosh(y) ^ 2 + 8 * Math.Log(Math.Cosh(y)) / Math.Sinh(2 * y) ^ 2)
        Near(factor * Diffuse(lines, e(0)), e(1), 0.00001)
        lines = Problem("scm_cylinder.dat")
        e = Electrostatics(lines)
        y = W * e(0) / 2
        factor = Math.Sqrt(1 + ((0.6019072301972346 / 0.42102443824070834) ^ 2 - 1) / Math.Cosh(y) ^ 2)
        Near(factor * Diffuse(lines, e(0)), e(1), 0.00001)
    End Sub

    <Fact>
    Public Sub SurfaceWithoutSolidEndsWithError4()
        Dim lines() As String = Problem("error4.dat")
        Aborted(lines, 4)
    End Sub
End Class

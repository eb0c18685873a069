''' <summary>
''' Runs a problem file through the program's start routine and reads the results it writes.
''' </summary>
Friend Module Run

    ''' <summary>
    ''' Runs the problem file of that name from the test folder and returns the lines of vmint.out.
    ''' </summary>
    Function Problem(ByVal name As String) As String()
        frmMain.DefInstance.RunProblemFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
        Return File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vmint.out"))
    End Function

    ''' <summary>
    ''' The fields of a species' line in the species listing: ID, name, calculated mol, activity,
    ''' log activity, gamma and new log K; from Type III on, ID, name, calculated mol, log mol,
    ''' new log K and dH.
    ''' </summary>
    Function Row(ByVal lines() As String, ByVal id As Integer) As String()
        Dim i As Integer = Array.IndexOf(lines, """Type I - Components of species in solution""")
        Do
            i += 1
        Loop Until lines(i).StartsWith(id & ",""")
        Return lines(i).Split(","c)
    End Function

    ''' <summary>
    ''' The fields of a component's line in the mass distribution (Part 5): ID, name, dissolved,
    ''' percent, sorbed, percent, precipitated, percent.
    ''' </summary>
    Function Mass(ByVal lines() As String, ByVal id As Integer) As String()
        Dim i As Integer = Array.IndexOf(lines, """Part 5 of output file""")
        Do
            i += 1
        Loop Until lines(i).StartsWith(id & ",""")
        Return lines(i).Split(","c)
    End Function

    Function Conc(ByVal lines() As String, ByVal id As Integer) As Double
        Return Num(Row(lines, id)(2))
    End Function

    ''' <summary>
    ''' psi0, sig0, psib, sigb, psid, sigd and sigddl of a surface, by its place among the
    ''' surfaces written (the first by default).
    ''' </summary>
    Function Electrostatics(ByVal lines() As String, Optional ByVal surface As Integer = 0) As Double()
        Dim fields() As String = Array.FindAll(lines, Function(l) l.StartsWith("""Electrostatic variables: psi0= "","))(surface).Split(","c)
        Return {1, 3, 5, 7, 9, 11, 13}.Select(Function(k) Num(fields(k))).ToArray()
    End Function

    ''' <summary>
    ''' The log10 of the activity coefficient of a species of Type I or II.
    ''' </summary>
    Function LogGamma(ByVal lines() As String, ByVal id As Integer) As Double
        Return Math.Log10(Num(Row(lines, id)(5)))
    End Function

    ''' <summary>
    ''' The number after a labelled line such as "Equilibrium pH= ".
    ''' </summary>
    Function Value(ByVal lines() As String, ByVal label As String) As Double
        Return Num(Array.Find(lines, Function(l) l.StartsWith("""" & label & """,")).Split(","c)(1))
    End Function

    ''' <summary>
    ''' Asserts that the run stopped with that error code, in the output and on the window.
    ''' </summary>
    Sub Aborted(ByVal lines() As String, ByVal code As Integer)
        Assert.Contains("""****ERROR CODE: " & code & """", lines)
        Assert.StartsWith("Computations aborted", frmMain.DefInstance.lblWork.Text)
    End Sub

    Function Num(ByVal field As String) As Double
        Return Double.Parse(field, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Asserts that actual lies within a relative tolerance of expected.
    ''' </summary>
    Sub Near(ByVal expected As Double, ByVal actual As Double, ByVal tolerance As Double)
        Assert.InRange(actual, expected - Math.Abs(expected) * tolerance, expected + Math.Abs(expected) * tolerance)
    End Sub
End Module

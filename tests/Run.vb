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
    ''' The calculated concentration of a species in the species listing (Type I on).
    ''' </summary>
    Function Conc(ByVal lines() As String, ByVal id As Integer) As Double
        Dim i As Integer = Array.IndexOf(lines, """Type I - Components of species in solution""")
        Do
            i += 1
        Loop Until lines(i).StartsWith(id & ",""")
        Return Field(lines(i), 2)
    End Function

    ''' <summary>
    ''' The number after a labelled line such as "Equilibrium pH= ".
    ''' </summary>
    Function Value(ByVal lines() As String, ByVal label As String) As Double
        Return Field(Array.Find(lines, Function(l) l.StartsWith("""" & label & """,")), 1)
    End Function

    Function Field(ByVal line As String, ByVal index As Integer) As Double
        Return Double.Parse(line.Split(","c)(index), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Asserts that actual lies within a relative tolerance of expected.
    ''' </summary>
    Sub Near(ByVal expected As Double, ByVal actual As Double, ByVal tolerance As Double)
        Assert.InRange(actual, expected - Math.Abs(expected) * tolerance, expected + Math.Abs(expected) * tolerance)
    End Sub
End Module

Option Strict Off
Option Explicit On
''' <summary>
''' The main window. It runs a problem file and shows the problem number, the status line and the
''' iteration count as the calculation modules set them.
''' </summary>
Friend Class frmMain
    Inherits System.Windows.Forms.Form

    Public lblProbno As New System.Windows.Forms.Label
    Public lblWork As New System.Windows.Forms.Label
    Public txtIter As New System.Windows.Forms.TextBox

    Private Shared m_DefInstance As frmMain

    Public Shared ReadOnly Property DefInstance() As frmMain
        Get
            If m_DefInstance Is Nothing OrElse m_DefInstance.IsDisposed Then m_DefInstance = New frmMain
            Return m_DefInstance
        End Get
    End Property

    Public Sub New()
        Text = "Chemical equilibrium"
        ClientSize = New System.Drawing.Size(420, 80)
        lblProbno.SetBounds(12, 14, 60, 20)
        txtIter.SetBounds(80, 12, 80, 20)
        txtIter.ReadOnly = True
        lblWork.SetBounds(12, 46, 400, 20)
        Controls.AddRange(New System.Windows.Forms.Control() {lblProbno, txtIter, lblWork})
    End Sub

    ''' <summary>
    ''' Start: mono Project1.exe problemfile. The window stays open until it is closed.
    ''' </summary>
    Public Shared Sub Main(ByVal args() As String)
        DefInstance.Show()
        If args.Length > 0 Then DefInstance.RunProblemFile(args(0))
        System.Windows.Forms.Application.Run(DefInstance)
    End Sub

    ''' <summary>
    ''' Runs every problem of the file (a path relative to the current directory). The data files
    ''' are read from the program's folder, and vmint.out and the sweep table sweep.out are written
    ''' there.
    ''' </summary>
    Public Sub RunProblemFile(ByVal problemFile As String)
        problemFile = System.IO.Path.GetFullPath(problemFile)
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        Rundirectory = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        Driv = ""
        ' Each run starts, as a fresh program does, with the activity model still to be chosen by
        ' the first problem.
        Kkdav = 0
        ChDir(Rundirectory)
        Try
            FileOpen(1, problemFile, OpenMode.Input)
            FileOpen(6, "vmint.out", OpenMode.Output)
            FileOpen(7, "powfunc.dat", OpenMode.Input)
            FileOpen(25, "sweep.out", OpenMode.Output)
            maind()
            ' Each row of the sweep table is written when the next problem or sweep point starts,
            ' so the last one is written here.
            WriteSweepRow()
        Finally
            PH_sweep = False
            FileClose()
        End Try
        If Not lblWork.Text.StartsWith("Computations aborted") Then lblWork.Text = "Computations finished"
    End Sub
End Class

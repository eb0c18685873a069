' Error reporting and index lookup for the module. Erreur scans error.dbs for the record matching
' Ierr, writes its message lines to unit 6 when Detout is 0, collects them in Ermsg and shows the
' error on the main form's status label. iadxx and iadyy search Idx and Idy for an id and return
' its 1-based position, or 0 if absent, through the shared Iadx and Iady.
Option Strict Off
Option Explicit On
Partial Module modMaindrive

    '* SUBROUTINE ERREUR
    '* LOOKS UP THE MESSAGE FOR ERROR CODE IERR IN ERROR.DBS, WRITES IT
    '* TO THE OUTPUT AND SHOWS THE ERROR STATE ON THE MAIN FORM.
    '*****************************************************************
    '*****************************************************************
    Public Sub Erreur()

        ChDir(Rundirectory)
        FileOpen(13, "error.dbs", OpenMode.Input)

        Dim AA As String
        Dim I As Integer
        Dim Ierrow, Ieccol As Short

        ' Each record is a header starting "MV3.10", with the code in columns 8-9 and the line
        ' count in columns 11-12, followed by that many message lines. Records that do not match
        ' are skipped by reading past their lines. Reaching end of file without a match closes the
        ' file and returns with nothing shown.
        Do While 1
            If EOF(13) Then
                FileClose(13)
                Exit Sub
            End If
            AA = LineInput(13)
            Ermsg = Nothing
            If Left(AA, 6) = "MV3.10" Then
                Dim ID As Integer = Val(Mid(AA, 8, 2)) '* ID IS THE ERROR CODE
                Dim IC As Integer = Val(Mid(AA, 11, 2)) '* IC IS NUMBER OF MESSAGE LINES
                Ierrow = Int(ID)
                Ieccol = Int(IC)
            End If

            If Ierrow <> Ierr Then
                For I = 1 To Ieccol
                    AA = LineInput(13)
                Next I
            Else
                Exit Do
            End If
        Loop

        If Detout = 0 Then WriteLine(6, "****ERROR CODE: " & Ierr)
        frmMain.DefInstance.lblWork.Text = ("ERROR - error code no. " & Str(Ierr))
        frmMain.DefInstance.lblWork.Refresh()
        ' The file is positioned just after the matching header, so these reads return that
        ' record's message lines.
        For I = 1 To Ieccol
            AA = LineInput(13)
            If Detout = 0 Then WriteLine(6, AA)
            Ermsg = Ermsg & AA
        Next I
        ' Codes 8 and above, except 14, also get a dump of the current non-equilibrium component
        ' and species values.
        If Ierr >= 8 And Ierr <> 14 Then
            If Detout = 0 Then
                WriteLine(6, "The following information for each component may be useful for further error")
                WriteLine(6, "analysis. The values listed DO NOT correspond to the equilibrium situation")
            End If
            Outcmp()
            Lastime = "n"
            Outspc()
            If Ierr = 13 Then Outpc()
            If Detout = 0 Then
                WriteLine(6, "")
                WriteLine(6, "END OF THIS PROBLEM")
                WriteLine(6, "----------------------------")
            End If
        End If
        FileClose(13)
        frmMain.DefInstance.lblWork.Text = "Computations aborted -- -- ERROR  " '' Don't saynull string because that fouls up the run states.
        frmMain.DefInstance.lblWork.Refresh()
    End Sub

    Public Sub iadxx(ByRef idtt As Integer)

        Dim I As Integer
        Dim found As Boolean = False

        For I = 1 To Nnn
            If Idx(I) = idtt Then
                found = True
                Exit For
            End If
        Next I

        If found = False Then
            Iadx = 0
        Else
            Iadx = I
        End If
    End Sub
    Public Sub iadyy(ByRef idtt As Integer)
        Dim I, j As Integer
        Dim found As Boolean = False

        ' Idy holds as many entries as the six Nn counts added together. For example, Nn =
        ' 2,3,0,0,0,1 means positions 1 to 6 are searched.
        j = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
        If j < 1 Then
            Iady = 0
            Exit Sub
        End If

        For I = 1 To j
            If Idy(I) = idtt Then
                found = True
                Exit For
            End If
        Next I
        If found = False Then
            Iady = 0
        Else
            Iady = I
        End If
    End Sub

End Module

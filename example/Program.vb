Imports System.Security.Principal

''' <summary>
''' Keeps notes in AppData.xml in the folder given as the first argument: each further
''' argument is added as a note, then every note is printed.
''' </summary>
Module Program

    Sub Main(args As String())
        ' As a VB Windows Forms program's application framework does, so that the lock file
        ' names the login.
        AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)

        Dim ds As New DataSet("AppData")
        ds.Tables.Add("tabDataBaseVersion").Columns.Add("Version")
        Dim notes As DataTable = ds.Tables.Add("tabNotes")
        notes.Columns.Add("Text")

        Dim manager As New xmlDBManager("", "", args(0), ds, "AppData.xml", "V1,0", "AppData.lck",
                                        AddressOf CreateDataBase, Nothing)
        manager.CreateIfDoesntExist = True
        manager.Load()

        For Each note As String In args.Skip(1)
            notes.Rows.Add(note)
        Next
        manager.Save(False)

        For Each row As DataRow In notes.Rows
            Console.WriteLine(row("Text"))
        Next
        manager.Close()
    End Sub

    Private Sub CreateDataBase(DataSetToFill As DataSet)
        DataSetToFill.Tables("tabDataBaseVersion").Rows.Add("V1,0")
    End Sub

End Module

Imports System.IO
Imports System.Security.Principal
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class xmlDBManagerTests

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "xmldb" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("TESTDOMAIN\tester"), Nothing)
    End Sub

    Private Shared Function NewDataSet() As DataSet
        Dim ds As New DataSet("AppData")
        ds.Tables.Add("tabDataBaseVersion").Columns.Add("Version")
        ds.Tables.Add("tabNotes").Columns.Add("Text")
        Return ds
    End Function

    Private Shared Sub CreateV1(ds As DataSet)
        ds.Tables("tabDataBaseVersion").Rows.Add("V1,0")
    End Sub

    <Fact>
    Public Sub CreatesTheDatabaseInTheGivenFolderAndLoadsItBack()
        Dim mgr As New xmlDBManager("", "", Folder, NewDataSet(), "App.xml", "V1,0", "App.lck", AddressOf CreateV1, Nothing)
        mgr.CreateIfDoesntExist = True
        mgr.Load()
        Assert.True(mgr.DataBaseCreated)
        Assert.Equal("V1,0", mgr.GetVersion(mgr.DataSetFullFileName))

        Dim ds As DataSet = NewDataSet()
        Dim again As New xmlDBManager("", "", Folder, ds, "App.xml", "V1,0", "App.lck", AddressOf CreateV1, Nothing)
        again.Load()
        Assert.Equal("V1,0", ds.Tables("tabDataBaseVersion").Rows(0)("Version"))
    End Sub

End Class

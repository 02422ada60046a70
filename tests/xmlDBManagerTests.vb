Imports System.IO
Imports System.Security.Principal
Imports System.Threading
Imports System.Windows.Forms
Imports Dekodi.GUI.WinControls.DefaultLoadingOrSavingProgressForm
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a new instance and so its own empty folder, made in the constructor and removed
''' in Dispose. The assembly attribute runs tests one after another, which matters because Answer
''' clicks buttons on any open form in the process and every test replaces Thread.CurrentPrincipal.
''' </summary>
Public Class xmlDBManagerTests
    Implements IDisposable

    ''' <summary>
    ''' The lock lines and the ini lookup are matched against this login, so the expected lock lines
    ''' in the tests are built from it.
    ''' </summary>
    Private Const User As String = "TESTDOMAIN\tester"
    ''' <summary>
    ''' The "N" format gives 32 hex digits without dashes, so each test instance works in a fresh
    ''' folder under the temp path.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "xmldb" & Guid.NewGuid().ToString("N"))
    Private ReadOnly DataFile As String = Path.Combine(Folder, "App.xml")
    Private ReadOnly LockFile As String = Path.Combine(Folder, "App.lck")
    ''' <summary>
    ''' A lock line has three fields split by ";": full data file path, computer name and user name
    ''' (see the expectation in LoadWritesThisComputersAndUsersLockLine).
    ''' </summary>
    Private ReadOnly OtherUsersLine As String = DataFile & ";OTHERPC;OTHER\someone"

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' A GenericPrincipal lets the tests fix the user name regardless of the real Windows
        ' login.
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(User), Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes lock, zip, backup and ini files the tests leave
        ' behind.
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' The DataSet name becomes the root element, which is why tests look for "&lt;/AppData&gt;" in
    ''' the saved file.
    ''' </summary>
    Private Shared Function NewDataSet() As DataSet
        Dim ds As New DataSet("AppData")
        ds.Tables.Add("tabDataBaseVersion").Columns.Add("Version")
        ds.Tables.Add("tabNotes").Columns.Add("Text")
        Return ds
    End Function

    ''' <summary>
    ''' Creator callback: a new database gets exactly one version row, matching the version the
    ''' helper Manager requires by default.
    ''' </summary>
    Private Shared Sub CreateV1(ds As DataSet)
        ds.Tables("tabDataBaseVersion").Rows.Add("V1,0")
    End Sub

    ''' <summary>
    ''' Empty registry key and ini name make the manager use Folder directly. Progress forms are
    ''' switched off so the tests do not wait for any minimum show time. Version lets a test demand
    ''' a newer version than the file holds.
    ''' </summary>
    Private Function Manager(ds As DataSet, Optional Updater As xmlDBManager.ExternalDBUpdater = Nothing, Optional Version As String = "V1,0") As xmlDBManager
        Dim mgr As New xmlDBManager("", "", Folder, ds, "App.xml", Version, "App.lck", AddressOf CreateV1, Updater)
        mgr.EnableProgressForms = False
        Return mgr
    End Function

    ''' <summary>Creates App.xml (version V1,0) with these notes and leaves no lock line.</summary>
    Private Sub CreateDatabase(ParamArray Notes As String())
        Dim ds As DataSet = NewDataSet()
        ' Disposing the manager at the end of Using removes this user's lock line, as
        ' CloseAndDisposeRemoveOnlyThisUsersLineAndUnlockAllTheFile expects.
        Using mgr As xmlDBManager = Manager(ds)
            mgr.CreateIfDoesntExist = True
            mgr.Load()
            For Each note As String In Notes
                ds.Tables("tabNotes").Rows.Add(note)
            Next
            mgr.Save(False)
        End Using
    End Sub

    ''' <summary>
    ''' The manager is returned still open, so its lock line stays until the caller closes or
    ''' disposes it.
    ''' </summary>
    Private Function LoadedManager(ds As DataSet) As xmlDBManager
        Dim mgr As xmlDBManager = Manager(ds)
        mgr.Load()
        Return mgr
    End Function

    Private Shared Function Notes(ds As DataSet) As String()
        ' Notes come back in row order; CStr would fail on a row whose Text is DBNull.
        Return ds.Tables("tabNotes").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Text"))).ToArray
    End Function

    ''' <summary>Clicks the button with this DialogResult on the next dialog that opens.</summary>
    Private Shared Sub Answer(Result As DialogResult)
        ' A Windows Forms timer only ticks while messages are pumped, which happens inside the
        ' dialog's modal loop, so Answer must be called before the Load that opens the dialog. If
        ' no matching button ever appears, the timer keeps ticking.
        Dim tmr As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 ' Only buttons placed directly on a form are found, not buttons
                                 ' inside panels or other containers.
                                 For Each btn As Button In Application.OpenForms.Cast(Of Form).SelectMany(Function(f) f.Controls.OfType(Of Button))
                                     If btn.DialogResult = Result Then
                                         ' The timer is disposed before the click so a later tick
                                         ' cannot click a second time, and Return leaves the loop
                                         ' because closing the form changes Application.OpenForms.
                                         tmr.Dispose()
                                         btn.PerformClick()
                                         Return
                                     End If
                                 Next
                             End Sub
        tmr.Start()
    End Sub

    ' Data folder given by the caller

    <Fact>
    Public Sub CreatesTheDatabaseInTheGivenFolderAndLoadsItBack()
        ' The first manager is never closed, so its lock line remains while the second one loads;
        ' the test expects a line of the same user and computer not to block loading.
        Dim mgr As New xmlDBManager("", "", Folder, NewDataSet(), "App.xml", "V1,0", "App.lck", AddressOf CreateV1, Nothing)
        mgr.CreateIfDoesntExist = True
        mgr.Load()
        Assert.True(mgr.DataBaseCreated)
        Assert.Equal("V1,0", mgr.GetVersion(mgr.DataSetFullFileName))
        Assert.True(File.Exists(DataFile) And File.Exists(LockFile))

        Dim ds As DataSet = NewDataSet()
        Dim again As New xmlDBManager("", "", Folder, ds, "App.xml", "V1,0", "App.lck", AddressOf CreateV1, Nothing)
        again.Load()
        Assert.Equal("V1,0", ds.Tables("tabDataBaseVersion").Rows(0)("Version"))
    End Sub

    <Fact>
    Public Sub FileNamesWithAFolderAreRefused()
        ' Both the data file name and the lock file name must be bare names; a "\" or a "/" in
        ' either is refused when the manager is constructed.
        Assert.Throws(Of ApplicationException)(Function() New xmlDBManager("", "", Folder, NewDataSet(), "sub\App.xml", "V1,0", "App.lck", Nothing, Nothing))
        Assert.Throws(Of ApplicationException)(Function() New xmlDBManager("", "", Folder, NewDataSet(), "App.xml", "V1,0", "sub/App.lck", Nothing, Nothing))
    End Sub

    ' Data folder from the registry

    <Fact>
    Public Sub DataFolderComesFromTheRegistryKeyOrItsWow6432NodeForm()
        ' Writing under HKLM needs administrator rights. A Guid keeps each run's key apart from
        ' earlier ones.
        Dim key As String = "Software\oblaDorTest" & Guid.NewGuid().ToString("N")
        Registry.LocalMachine.CreateSubKey(key).SetValue("DataPath", Folder)
        Assert.Equal(Folder, New xmlDBManager(key, NewDataSet(), "App.xml", "V1,0", "App.lck", Nothing, Nothing).DataPath)

        Dim wowKey As String = "Software\oblaDorTest" & Guid.NewGuid().ToString("N")
        ' Here the value exists only under Software\Wow6432Node, so the manager is expected to
        ' look there when the plain key is absent.
        Registry.LocalMachine.CreateSubKey(wowKey.Replace("Software", "Software\Wow6432Node")).SetValue("DataPath", Folder)
        Assert.Equal(Folder, New xmlDBManager(wowKey, NewDataSet(), "App.xml", "V1,0", "App.lck", Nothing, Nothing).DataPath)
    End Sub

    <Fact>
    Public Sub MissingRegistryKeyIsRefused()
        Dim exc = Assert.Throws(Of ApplicationException)(Function() New xmlDBManager("Software\oblaDorMissing" & Guid.NewGuid().ToString("N"), NewDataSet(), "App.xml", "V1,0", "App.lck", Nothing, Nothing))
        ' The test checks only the start of the message, so any detail after the method name may
        ' change.
        Assert.StartsWith("Fehler in GetDataSetFileNames", exc.Message)
    End Sub

    ' Data folder from the XML-DB ini file

    <Fact>
    Public Sub IniFileLineOfTheCurrentUserGivesTheDataFolder()
        Dim ini As String = Path.Combine(Folder, "xmldb.ini")
        ' The line without ";" and the other user's line are expected to be skipped, while
        ' "ANYDOMAIN\Tester" matches the login "TESTDOMAIN\tester". That shows the match ignores
        ' both the domain part and letter case.
        File.WriteAllLines(ini, {"no line", "OTHER\someone;" & Path.GetTempPath(), "ANYDOMAIN\Tester;" & Folder})
        Assert.Equal(Folder, New xmlDBManager("", ini, NewDataSet(), "App.xml", "V1,0", "App.lck", Nothing, Nothing).DataPath)
    End Sub

    <Fact>
    Public Sub IniFileWithoutAUsableLineIsRefused()
        Dim ini As String = Path.Combine(Folder, "xmldb.ini")
        ' One lambda is reused for three states: no ini file, only another user's line, and this
        ' user's line naming a folder that does not exist.
        Dim NewManager = Function() New xmlDBManager("", ini, NewDataSet(), "App.xml", "V1,0", "App.lck", Nothing, Nothing)
        Assert.Throws(Of ApplicationException)(NewManager)
        File.WriteAllLines(ini, {"OTHER\someone;" & Folder})
        Assert.Throws(Of ApplicationException)(NewManager)
        File.WriteAllLines(ini, {User & ";" & Path.Combine(Folder, "gone")})
        Assert.Throws(Of ApplicationException)(NewManager)
    End Sub

    ' Missing database

    <Fact>
    Public Sub MissingDatabaseThrowsWhenAskedToOrWithoutCreator()
        Dim mgr As xmlDBManager = Manager(NewDataSet())
        mgr.CreateIfDoesntExist = True
        ' ThrowExceptionWhenDataBaseNotFound wins over CreateIfDoesntExist.
        mgr.ThrowExceptionWhenDataBaseNotFound = True
        Assert.Throws(Of xmlDBManager.DatabaseFileNotFoundException)(Sub() mgr.Load())

        ' With no creator callback, creating fails with DataBaseCreateException and no data file
        ' is left behind.
        Dim noCreator As New xmlDBManager("", "", Folder, NewDataSet(), "App.xml", "V1,0", "App.lck", Nothing, Nothing)
        noCreator.CreateIfDoesntExist = True
        Assert.Throws(Of xmlDBManager.DataBaseCreateException)(Sub() noCreator.Load())
        Assert.False(File.Exists(DataFile))
    End Sub

    <Fact>
    Public Sub FailingCreatorGivesDataBaseCreateException()
        Dim mgr As New xmlDBManager("", "", Folder, NewDataSet(), "App.xml", "V1,0", "App.lck",
                                    Sub(ds) Throw New InvalidOperationException("Creator failed"), Nothing)
        mgr.EnableProgressForms = False
        mgr.CreateIfDoesntExist = True
        Dim exc = Assert.Throws(Of xmlDBManager.DataBaseCreateException)(Sub() mgr.Load())
        Assert.StartsWith("Creator failed", exc.Message)
    End Sub

    <Fact>
    Public Sub MissingDatabaseAsksWhetherToCreateIt()
        ' Without CreateIfDoesntExist a missing database opens the question dialog: Cancel gives
        ' UserAbortedException and no file, Yes creates the database.
        Answer(DialogResult.Cancel)
        Assert.Throws(Of xmlDBManager.UserAbortedException)(Sub() Manager(NewDataSet()).Load())
        Assert.False(File.Exists(DataFile))

        Dim mgr As xmlDBManager = Manager(NewDataSet())
        Answer(DialogResult.Yes)
        mgr.Load()
        Assert.True(mgr.DataBaseCreated And File.Exists(DataFile))
    End Sub

    ' Load

    <Fact>
    Public Sub LoadedRowsArriveUnchanged()
        CreateDatabase("eins", "zwei")
        Dim ds As DataSet = NewDataSet()
        Dim mgr As xmlDBManager = LoadedManager(ds)
        Assert.Equal({"eins", "zwei"}, Notes(ds))
        ' Loaded rows are expected to be in the unchanged state, so HasChanges is False right
        ' after Load.
        Assert.False(ds.HasChanges)
        Assert.False(mgr.DataBaseCreated)
    End Sub

    <Fact>
    Public Sub XMLReadModeDecidesWhetherUnknownTablesAreRead()
        CreateDatabase("eins")
        ' An unknown table is placed just before the closing root tag. The default read mode skips
        ' it, while InferSchema adds it to the DataSet next to the known tables.
        File.WriteAllText(DataFile, File.ReadAllText(DataFile).Replace("</AppData>", "<tabNeu><A>1</A></tabNeu></AppData>"))
        Dim ds As DataSet = NewDataSet()
        Using LoadedManager(ds)
            Assert.False(ds.Tables.Contains("tabNeu"))
        End Using

        ds = NewDataSet()
        Using mgr As xmlDBManager = Manager(ds)
            mgr.XMLReadMode = XmlReadMode.InferSchema
            mgr.Load()
            Assert.Equal("1", ds.Tables("tabNeu").Rows(0)("A"))
            Assert.Equal({"eins"}, Notes(ds))
        End Using
    End Sub

    <Fact>
    Public Sub DataSetWithAFilledVersionTableIsNotReadAgain()
        CreateDatabase("eins")
        Dim ds As DataSet = NewDataSet()
        ' A DataSet whose version table already has a row is treated as loaded, so Load leaves it
        ' as it is and no notes are read.
        CreateV1(ds)
        LoadedManager(ds)
        Assert.Empty(Notes(ds))
    End Sub

    ' Update

    <Fact>
    Public Sub OtherVersionRunsTheUpdaterBeforeLoading()
        CreateDatabase("eins")
        Dim calls As New List(Of String)
        Dim ds As DataSet = NewDataSet()
        ' The updater receives the full file path, the version found and the version required. It
        ' rewrites the file itself, and the manager then loads the rewritten file, so the DataSet
        ' shows V2,0.
        Dim mgr As xmlDBManager = Manager(ds, Function(file, current, required)
                                                  calls.Add(file & "|" & current & "|" & required)
                                                  IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("V1,0", "V2,0"))
                                                  Return True
                                              End Function, "V2,0")
        mgr.Load()
        Assert.Equal(Folder & "\App.xml|V1,0|V2,0", Assert.Single(calls))
        Assert.True(mgr.DataBaseUpdated)
        Assert.Equal({"eins"}, Notes(ds))
        Assert.Equal("V2,0", ds.Tables("tabDataBaseVersion").Rows(0)("Version"))
    End Sub

    <Fact>
    Public Sub FailedUpdateOrMissingVersionIsRefused()
        CreateDatabase()
        ' The updater reports success but leaves the file at V1,0 while V2,0 is required, so the
        ' update is refused. A file without a version row gives DataBaseVersionNotFoundException
        ' instead.
        Assert.Throws(Of xmlDBManager.DataBaseUpdateException)(Sub() Manager(NewDataSet(), Function(f, c, r) True, "V2,0").Load())

        File.WriteAllText(DataFile, "<?xml version=""1.0"" standalone=""yes""?>" & vbNewLine & "<AppData>" & vbNewLine & "</AppData>")
        Assert.Throws(Of xmlDBManager.DataBaseVersionNotFoundException)(Sub() Manager(NewDataSet(), Function(f, c, r) True).Load())
    End Sub

    <Fact>
    Public Sub IgnoreVersionForUpdateRunsTheUpdaterOnTheSameVersion()
        CreateDatabase()
        Dim runs As Integer = 0
        Dim mgr As xmlDBManager = Manager(NewDataSet(), Function(f, c, r)
                                                            runs += 1
                                                            Return True
                                                        End Function)
        ' With IgnoreVersionForUpdate the updater runs once even though the file version already
        ' equals the required one.
        mgr.IgnoreVersionForUpdate = True
        mgr.Load()
        Assert.Equal(1, runs)
    End Sub

    ' Save

    <Fact>
    Public Sub SaveWritesTheEditedRowsAndTheClosingTag()
        CreateDatabase("eins")
        Dim ds As DataSet = NewDataSet()
        Dim mgr As xmlDBManager = LoadedManager(ds)
        ds.Tables("tabNotes").Rows(0)("Text") = "geändert"
        ds.Tables("tabNotes").Rows.Add("neu")
        mgr.Save(False)
        Dim text As String = File.ReadAllText(DataFile)
        ' The file must end exactly with the closing tag, without a trailing newline.
        Assert.EndsWith("</AppData>", text)
        ' The old value is gone, which shows the file was rewritten rather than appended to.
        Assert.DoesNotContain("eins", text)
        Dim check As DataSet = NewDataSet()
        LoadedManager(check)
        Assert.Equal({"geändert", "neu"}, Notes(check))
    End Sub

    <Fact>
    Public Sub SaveWritesNothingBeforeLoadOrWhenTheCheckFails()
        Dim ds As DataSet = NewDataSet()
        CreateV1(ds)
        Dim mgr As xmlDBManager = Manager(ds)
        ' Saving before a successful Load writes nothing. SetLoadedSuccesfully marks the manager
        ' as loaded so the same Save then writes the file.
        mgr.Save(False)
        Assert.False(File.Exists(DataFile))
        mgr.SetLoadedSuccesfully()
        mgr.Save(False)
        Assert.True(File.Exists(DataFile))

        ' This DataSet has no version table, so the check before saving fails. Failure is reported
        ' through DataSetSaveFailed rather than thrown, and no file is written.
        Dim tiny As New xmlDBManager("", "", Folder, New DataSet("AppData"), "Tiny.xml", "V1,0", "Tiny.lck", Nothing, Nothing)
        tiny.EnableProgressForms = False
        Dim failure As String = Nothing
        AddHandler tiny.DataSetSaveFailed, Sub(message) failure = message
        tiny.SetLoadedSuccesfully()
        tiny.Save(False)
        Assert.NotNull(failure)
        Assert.False(File.Exists(Path.Combine(Folder, "Tiny.xml")))
    End Sub

    ' Zip

    <Fact>
    Public Sub ZipCompressionSavesAZipThatLoadsBack()
        CreateDatabase("eins")
        Dim mgr As xmlDBManager = Manager(NewDataSet())
        ' With UseZipCompression, saving writes App.zip (the name GetZipFilename gives) and
        ' removes App.xml.
        mgr.UseZipCompression = True
        mgr.Load()
        mgr.Save(False)
        Dim zipFile As String = Path.Combine(Folder, "App.zip")
        Assert.True(File.Exists(zipFile))
        Assert.False(File.Exists(DataFile))
        mgr.Dispose()

        Dim ds As DataSet = NewDataSet()
        Dim considering As xmlDBManager = Manager(ds)
        ' ConsiderZipCompression reads the zip when it exists. Saving without UseZipCompression
        ' writes the plain file, named with the "XML" extension from GetUnzipFilename, and deletes
        ' the zip.
        considering.ConsiderZipCompression = True
        considering.Load()
        Assert.Equal({"eins"}, Notes(ds))
        considering.Save(False)
        Assert.True(File.Exists(Path.Combine(Folder, "App.XML")))
        Assert.False(File.Exists(zipFile))
    End Sub

    ' Lock file

    <Fact>
    Public Sub LoadWritesThisComputersAndUsersLockLine()
        CreateDatabase()
        LoadedManager(NewDataSet())
        ' Loading leaves exactly one lock line, built from the full data path, this computer's
        ' name and the test user.
        Assert.Equal({Folder & "\App.xml;" & Environment.MachineName & ";" & User}, File.ReadAllLines(LockFile))
    End Sub

    <Fact>
    Public Sub AnotherUsersLockIsRefusedOrLoadedReadOnly()
        CreateDatabase("eins")
        File.WriteAllLines(LockFile, {OtherUsersLine})
        Dim locked As xmlDBManager = Manager(NewDataSet())
        ' ThrowExceptionWhenLocked makes a foreign lock line raise an exception carrying that
        ' line's computer and user fields.
        locked.ThrowExceptionWhenLocked = True
        Dim exc = Assert.Throws(Of xmlDBManager.DataBaseIsLockedException)(Sub() locked.Load())
        Assert.Equal("OTHERPC", exc.ComputerName)
        Assert.Equal("OTHER\someone", exc.UserName)

        Dim ds As DataSet = NewDataSet()
        Dim readOnlyMgr As xmlDBManager = Manager(ds)
        ' LoadWhenLocked loads the data read-only: Save then throws and the foreign lock line
        ' stays untouched.
        readOnlyMgr.LoadWhenLocked = True
        readOnlyMgr.Load()
        Assert.True(readOnlyMgr.IsReadonly)
        Assert.Equal({"eins"}, Notes(ds))
        Assert.Throws(Of xmlDBManager.DataBaseIsReadOnlyException)(Sub() readOnlyMgr.Save(False))
        Assert.Equal({OtherUsersLine}, File.ReadAllLines(LockFile))
    End Sub

    <Fact>
    Public Sub CloseAndDisposeRemoveOnlyThisUsersLineAndUnlockAllTheFile()
        CreateDatabase()
        Dim mgr As xmlDBManager = LoadedManager(NewDataSet())
        File.AppendAllLines(LockFile, {OtherUsersLine})
        ' Dispose removes only this manager's line, even though another user's line was appended
        ' after it.
        mgr.Dispose()
        Assert.Equal({OtherUsersLine}, File.ReadAllLines(LockFile))

        ' Starting again without a lock file shows Close behaves like Dispose; UnlockAll then
        ' deletes the whole lock file, foreign lines included.
        File.Delete(LockFile)
        mgr = LoadedManager(NewDataSet())
        File.AppendAllLines(LockFile, {OtherUsersLine})
        mgr.Close()
        Assert.Equal({OtherUsersLine}, File.ReadAllLines(LockFile))

        mgr.UnlockAll()
        Assert.False(File.Exists(LockFile))
    End Sub

    <Fact>
    Public Sub UnlockOtherFilesDropsThisUsersLinesForOtherDataFiles()
        CreateDatabase()
        Dim otherFileOtherUser As String = Folder & "\Other.xml;OTHERPC;OTHER\someone"
        ' The first line belongs to this user but to a different data file;
        ' UnlockOtherFilesUsedByTheSameUser drops it, keeps the other user's line and appends the
        ' new line at the end.
        File.WriteAllLines(LockFile, {Folder & "\Other.xml;OTHERPC;" & User, otherFileOtherUser})
        Dim mgr As xmlDBManager = Manager(NewDataSet())
        mgr.UnlockOtherFilesUsedByTheSameUser = True
        mgr.Load()
        Assert.Equal({otherFileOtherUser, Folder & "\App.xml;" & Environment.MachineName & ";" & User}, File.ReadAllLines(LockFile))
    End Sub

    ' Backups

    <Fact>
    Public Sub BackupsCopyTheFileAfterLoadAndBeforeSave()
        CreateDatabase("eins")
        Dim ds As DataSet = NewDataSet()
        Dim mgr As xmlDBManager = Manager(ds)
        ' Backup names are bare names in the data folder. The after-load copy matches the file as
        ' loaded, and the before-save copy still holds that content, not the added row.
        mgr.AutoBackupFileName = "AfterLoad.bak"
        mgr.AutoBackupBeforeSaveFileName = "BeforeSave.bak"
        mgr.Load()
        Dim loaded As String = File.ReadAllText(DataFile)
        Assert.Equal(loaded, File.ReadAllText(Path.Combine(Folder, "AfterLoad.bak")))
        ds.Tables("tabNotes").Rows.Add("zwei")
        mgr.Save(False)
        Assert.Equal(loaded, File.ReadAllText(Path.Combine(Folder, "BeforeSave.bak")))
        Assert.Contains("zwei", File.ReadAllText(DataFile))
    End Sub

    ' GetVersion

    <Fact>
    Public Sub VersionThatIsNotANumberIsRefused()
        ' The file is cut off after the version value; the test expects the number check, not an
        ' XML error, to decide the outcome.
        File.WriteAllText(DataFile, "<AppData>" & vbNewLine & "  <tabDataBaseVersion>" & vbNewLine & "    <Version>Vx</Version>")
        Assert.Throws(Of xmlDBManager.IllegalCountrySettingsException)(Function() Manager(NewDataSet()).GetVersion(DataFile))
    End Sub

    ' Delete and Close

    <Fact>
    Public Sub DeleteRemovesTheFileAndTheLockLine()
        CreateDatabase()
        Dim mgr As xmlDBManager = LoadedManager(NewDataSet())
        mgr.Delete()
        Assert.False(File.Exists(DataFile))
        ' Delete leaves the lock file in place but empty, and any later Save throws
        ' DataBaseIsDeletedException.
        Assert.Empty(File.ReadAllLines(LockFile))
        Assert.Throws(Of xmlDBManager.DataBaseIsDeletedException)(Sub() mgr.Save(False))
    End Sub

    <Fact>
    Public Sub CloseSavesUnlessSkipSaveOnClose()
        CreateDatabase()
        Dim ds As DataSet = NewDataSet()
        Dim mgr As xmlDBManager = LoadedManager(ds)
        ds.Tables("tabNotes").Rows.Add("gespeichert")
        ' Close saves pending rows and removes the lock line. With SkipSaveOnClose the second
        ' manager's row is discarded but its lock line is still removed.
        mgr.Close()
        Assert.Empty(File.ReadAllLines(LockFile))

        ds = NewDataSet()
        mgr = LoadedManager(ds)
        ds.Tables("tabNotes").Rows.Add("verworfen")
        mgr.SkipSaveOnClose = True
        mgr.Close()
        Assert.Empty(File.ReadAllLines(LockFile))
        Dim text As String = File.ReadAllText(DataFile)
        Assert.Contains("gespeichert", text)
        Assert.DoesNotContain("verworfen", text)
    End Sub

    ' Progress forms

    <Fact>
    Public Sub ProgressFormIsShownWhileLoading()
        CreateDatabase()
        Dim shown As New List(Of Form)
        ' The updater runs inside Load while a progress form is up, so it records which forms are
        ' visible at that moment.
        Dim updater As xmlDBManager.ExternalDBUpdater = Function(f, c, r)
                                                            shown.AddRange(Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible))
                                                            Return True
                                                        End Function
        Dim mgr As xmlDBManager = Manager(NewDataSet(), updater)
        mgr.EnableProgressForms = True
        ' The default progress form delays its closing until 700 ms have passed since it became
        ' visible, pumping messages every 10 ms, so Load cannot return sooner.
        mgr.MinimumShowTime = 700
        mgr.IgnoreVersionForUpdate = True
        Dim watch As Stopwatch = Stopwatch.StartNew()
        mgr.Load()
        Assert.True(watch.ElapsedMilliseconds >= 700)
        Assert.IsType(Of DefaultLoadingOrSavingProgressForm)(Assert.Single(shown))

        shown.Clear()
        Dim external As New Form
        mgr = Manager(NewDataSet(), updater)
        mgr.EnableProgressForms = True
        ' A form set by the caller is shown instead of the default one.
        mgr.LoadProgressForm = external
        mgr.IgnoreVersionForUpdate = True
        mgr.Load()
        Assert.Same(external, Assert.Single(shown))

        ' The caller's forms are shown again on the next Load and Save.
        shown.Clear()
        ' The caller's loading form is expected to be shown again on a second Load, and the
        ' caller's saving form must survive two Saves without being disposed.
        mgr.Load()
        Assert.Same(external, Assert.Single(shown))
        Dim externalSaving As New Form
        mgr.SaveProgressForm = externalSaving
        mgr.Save(False)
        mgr.Save(False)
        Assert.False(externalSaving.IsDisposed)
    End Sub

End Class

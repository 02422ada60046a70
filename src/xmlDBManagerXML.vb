' Keeps a DataSet in an XML file, optionally zipped, inside a data folder, and guards that file
' with a shared text lock file. The folder comes from an HKLM registry value, from a
' semicolon-separated ini file keyed by user name, or directly from the caller, and is resolved
' together with the file names during construction. Load picks the .xml or .zip file and checks
' its stored version; it then writes this computer's and user's lock line, or opens read-only,
' asks the user or throws when others hold the file. Next it lets the updater migrate the file,
' reads it into the DataSet and makes an optional backup. Save writes the DataSet back with
' retries and a check of the closing tag, Close saves and removes the lock line, and Delete
' removes the file. Options such as zip use, backup names and progress forms are set between
' construction and Load; LockFile, Save and Close share the MyIsReadOnly, MyIsDeleted and
' MyDataSetFileNames state.
Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports System.ComponentModel

Imports oblaDor.Files
Imports System.Security
Imports Microsoft.Win32

''' <summary>
''' Managerklasse für XML-basierte Datenhaltung
''' </summary>
''' <remarks></remarks>
Partial Public Class xmlDBManager
    Implements IDisposable
    ''' <summary>
    ''' Raised by SaveInternal only after every write attempt failed the closing-tag check. The
    ''' public Save returns nothing, so this event is how its caller learns of that failure; the
    ''' message names the target file and the number of attempts.
    ''' </summary>
    Public Event DataSetSaveFailed(Message As String)

    ''' <summary>
    ''' Replaces "Software" (or, failing that, "SOFTWARE") in the registry path when the key is not
    ''' found under HKLM, so the Wow6432Node form of the same key is tried.
    ''' </summary>
    Private Const WinRegistry6432Node As String = "Software\Wow6432Node"
    Private Const FileLockItem As String = "Locked"
    Private Const FileLockInfoItem As String = "LockInfo"


    ''' <summary>
    ''' HKLM subkey holding the DataPath value; empty skips the registry step. GetRegistryDataPath
    ''' may replace it with its Wow6432Node form, and later writes of DataPath go to whichever form
    ''' was found.
    ''' </summary>
    Private MyRegistryPath As String = ""
    ''' <summary>
    ''' Path of the ini file whose lines map user names to data folders; empty skips that step.
    ''' </summary>
    Private MyXMLDBIniFileName As String = ""
    ''' <summary>
    ''' The caller's DataSet, filled by Load and written by Save; its DataSetName also gives the
    ''' root element that is checked after writing.
    ''' </summary>
    Private MyDataSetToFill As DataSet = Nothing
    Private MyDataSetName As String = ""
    ''' <summary>
    ''' Creator fills the DataSet when no file exists; Updater migrates the file on disk before it
    ''' is read. Either may be Nothing: without a creator no new database can be made, without an
    ''' updater no version check takes place.
    ''' </summary>
    Private MyCreator As ExternalDBCreate = Nothing
    Private MyUpdater As ExternalDBUpdater = Nothing

    ''' <summary>
    ''' The external forms are set by the caller, the current ones point to what is shown right now,
    ''' which is either that external form or a default form created and disposed for one Load or
    ''' Save.
    ''' </summary>
    Private MyFrmAskNewOrReload As Form = Nothing
    Private MyExternalProgressLoadingForm As Form = Nothing
    Private MyExternalProgressSavingForm As Form = Nothing
    Private MyExternalProgressEmergencySavingForm As Form = Nothing
    Private MyCurrentProgressLoadingForm As Form = Nothing
    Private MyCurrentProgressSavingForm As Form = Nothing

    ''' <summary>
    ''' Load compares this string with the one stored in the file; any difference, older or newer,
    ''' counts as an update.
    ''' </summary>
    Private MyRequiredDataBaseVersion As String = ""
    ''' <summary>
    ''' Resolved in the constructor and again after the user picks a new folder; Load and Save can
    ''' swap DataSetFullFileName between its .xml and .zip form.
    ''' </summary>
    Private MyDataSetFileNames As DataSetFileNames
    ''' <summary>
    ''' The names as passed to the constructor, kept so GetDataSetFileNames can rebuild the paths
    ''' after the user chooses another folder.
    ''' </summary>
    Private MyCallingDataSetFileName As String = ""
    Private MyCallingLockFileName As String = ""
    Private MyAutoBackupFileName As String = ""

    ''' <summary>
    ''' MyLoadedSuccessfully and MyDatabaseCreated gate saving: SaveInternal writes nothing unless
    ''' one of them is True, so a DataSet that was neither loaded nor created cannot overwrite the
    ''' file.
    ''' </summary>
    Private MyLoadedSuccessfully As Boolean = False
    Private MyDatabaseCreated As Boolean = False
    Private MyDataBaseUpdated As Boolean = False
    Private MyCreateIfDoesntExist As Boolean = False
    ''' <summary>
    ''' MyIsReadOnly is set only by LockFile and blocks Save, Delete and the unlock steps of Close;
    ''' MyIsDeleted is set by Delete and blocks Save and Close.
    ''' </summary>
    Private MyEnableProgressForms As Boolean = True
    Private MyThrowExceptionWhenLocked As Boolean = False
    Private MyThrowExceptionWhenDataBaseNotFound As Boolean = False
    Private MyLoadWhenLocked As Boolean = False
    Private MyIsReadOnly As Boolean = False
    Private MyIsDeleted As Boolean = False
    Private MyKeepBackupFilesAlive As Boolean = False
    Private MyIgnoreVersionForUpdate As Boolean = False
    Private MyUnlockOtherFilesByUser As Boolean = False
    ''' <summary>
    ''' Passed to the default progress forms as their minimum display time in milliseconds.
    ''' </summary>
    Private MyProgressFormsMinimumShowTime As Integer = 1000 'milliseconds
    ''' <summary>
    ''' With IgnoreSchema, ReadXml fills only tables and columns the DataSet already defines and
    ''' takes no schema from the file.
    ''' </summary>
    Private MyXMLReadMode As System.Data.XmlReadMode = Data.XmlReadMode.IgnoreSchema

    ''' <summary>
    ''' Folder holding the data file and the lock file; set by the third constructor, the registry,
    ''' the ini file or a folder dialog.
    ''' </summary>
    Private MyDataPath As String = ""

    ''' <summary>
    ''' Konstruktor, bei dem der Datenpfad aus der Registry ausgelesen wird
    ''' </summary>
    ''' <param name="RegistryPath">Registry-Pfad, unter dem der Datenverzeichnis-Pfad zu finden ist</param>
    ''' <param name="DataSetToFill">Zu füllendes Dataset</param>
    ''' <param name="DataSetFileName">Dataset-Dateiname inkl. Dateiendung</param>
    ''' <param name="RequiredDataSetVersion">Erforderliche Datasetversion</param>
    ''' <param name="LockFileName">Lock-Dateiname inkl. Dateiendung</param>
    ''' <param name="Creator">Erzeuger-Callback</param>
    ''' <param name="Updater">Datenbank-Aktualisierungs-Callback</param>
    ''' <remarks></remarks>
    Public Sub New(RegistryPath As String,
                   DataSetToFill As DataSet,
                   DataSetFileName As String,
                   RequiredDataSetVersion As String,
                   LockFileName As String,
                   Creator As ExternalDBCreate,
                   Updater As ExternalDBUpdater)

        ' Passes an empty ini path, so only the registry decides the data folder.
        MyClass.New(RegistryPath,
                    "",
                    DataSetToFill,
                    DataSetFileName,
                    RequiredDataSetVersion,
                    LockFileName,
                    Creator,
                    Updater)
    End Sub
    ''' <summary>
    ''' Konstruktor, bei dem der Datenpfad aus der XML-ini-Datei ausgelesen wird
    ''' </summary>
    ''' <param name="RegistryPath">Registry-Pfad, unter dem der Datenverzeichnis-Pfad zu finden ist</param>
    ''' <param name="XMLDBIniFilePath"></param>
    ''' <param name="DataSetToFill">Zu füllendes Dataset</param>
    ''' <param name="DataSetFileName">Dataset-Dateiname (nur NAME und DATEIENDUNG, KEIN PFAD!!!)</param>
    ''' <param name="RequiredDataSetVersion">Erforderliche Datasetversion</param>
    ''' <param name="LockFileName">Lock-Dateiname (nur NAME und DATEIENDUNG, KEIN PFAD!!!)</param>
    ''' <param name="Creator">Erzeuger-Callback</param>
    ''' <param name="Updater">Datenbank-Aktualisierungs-Callback</param>
    ''' <remarks></remarks>
    Public Sub New(RegistryPath As String,
                   XMLDBIniFilePath As String,
                   DataSetToFill As DataSet,
                   DataSetFileName As String,
                   RequiredDataSetVersion As String,
                   LockFileName As String,
                   Creator As ExternalDBCreate,
                   Updater As ExternalDBUpdater)
        ' Fields are stored before GetDataSetFileNames runs, because that call reads
        ' MyRegistryPath and MyXMLDBIniFileName to find the folder; registry prompts and folder
        ' dialogs can therefore appear during construction.
        MyRegistryPath = RegistryPath
        MyDataSetToFill = DataSetToFill
        MyCreator = Creator
        MyUpdater = Updater
        MyRequiredDataBaseVersion = RequiredDataSetVersion
        MyXMLDBIniFileName = XMLDBIniFilePath
        MyLoadedSuccessfully = False
        MyDatabaseCreated = False
        MyEnableProgressForms = True
        MyCreateIfDoesntExist = False
        ' Zip and write-through default to off; callers change them through the properties after
        ' construction and before Load or Save.
        UseZipCompression = False
        UseWriteThrough = False
        MyDataSetFileNames = GetDataSetFileNames(DataSetFileName, LockFileName)
        ' A Nothing DataSetToFill fails here with a NullReferenceException.
        MyDataSetName = DataSetToFill.DataSetName
        MyCallingDataSetFileName = DataSetFileName
        MyCallingLockFileName = LockFileName
    End Sub

    ''' <summary>
    ''' Konstruktor, bei dem der Datenpfad angegeben wird
    ''' </summary>
    ''' <param name="RegistryPath"></param>
    ''' <param name="XMLDBIniFilePath"></param>
    ''' <param name="DataSetPath"></param>
    ''' <param name="DataSetToFill">Zu füllendes Dataset</param>
    ''' <param name="DataSetFileName">Dataset-Dateiname (nur NAME und DATEIENDUNG, KEIN PFAD!!!)</param>
    ''' <param name="RequiredDataSetVersion">Erforderliche Datasetversion</param>
    ''' <param name="LockFileName">Lock-Dateiname (nur NAME und DATEIENDUNG, KEIN PFAD!!!)</param>
    ''' <param name="Creator">Erzeuger-Callback</param>
    ''' <param name="Updater">Datenbank-Aktualisierungs-Callback</param>
    ''' <remarks></remarks>
    Public Sub New(RegistryPath As String,
                   XMLDBIniFilePath As String,
                   DataSetPath As String,
                   DataSetToFill As DataSet,
                   DataSetFileName As String,
                   RequiredDataSetVersion As String,
                   LockFileName As String,
                   Creator As ExternalDBCreate,
                   Updater As ExternalDBUpdater)

        MyRegistryPath = RegistryPath
        MyDataSetToFill = DataSetToFill
        MyCreator = Creator
        MyUpdater = Updater
        MyRequiredDataBaseVersion = RequiredDataSetVersion
        MyXMLDBIniFileName = XMLDBIniFilePath
        MyLoadedSuccessfully = False
        MyDatabaseCreated = False
        MyEnableProgressForms = True
        MyCreateIfDoesntExist = False
        UseZipCompression = False
        UseWriteThrough = False
        ' Set before GetDataSetFileNames so it serves as the base folder; GetRegistryDataPath
        ' clears MyDataPath first, so a non-empty RegistryPath replaces this folder, and a
        ' matching ini line replaces it too.
        MyDataPath = DataSetPath
        MyDataSetFileNames = GetDataSetFileNames(DataSetFileName, LockFileName)
        MyDataSetName = DataSetToFill.DataSetName
        MyCallingDataSetFileName = DataSetFileName
        MyCallingLockFileName = LockFileName
    End Sub
    ''' <summary>
    ''' Folder resolved at construction or chosen later in Load; callers can only read it.
    ''' </summary>
    Public ReadOnly Property DataPath As String
        Get
            Return MyDataPath
        End Get
    End Property
    ''' <summary>
    ''' When set, ShowLoadProgressForm uses this form instead of creating the default loading form.
    ''' </summary>
    Public Property LoadProgressForm As Form
        Get
            Return MyExternalProgressLoadingForm
        End Get
        Set(value As Form)
            MyExternalProgressLoadingForm = value
        End Set
    End Property
    Public Property SaveProgressForm As Form
        Get
            Return MyExternalProgressSavingForm
        End Get
        Set(value As Form)
            MyExternalProgressSavingForm = value
        End Set
    End Property
    Public Property SaveEmergencyProgressForm As Form
        Get
            Return MyExternalProgressEmergencySavingForm
        End Get
        Set(value As Form)
            MyExternalProgressEmergencySavingForm = value
        End Set
    End Property
    ''' <summary>
    ''' When False, no progress form is shown for Load or Save, external ones included.
    ''' </summary>
    Public Property EnableProgressForms() As Boolean
        Get
            Return MyEnableProgressForms
        End Get
        Set(ByVal value As Boolean)
            MyEnableProgressForms = value
        End Set
    End Property
    Public Property MinimumShowTime() As Integer
        Get
            Return MyProgressFormsMinimumShowTime
        End Get
        Set(ByVal value As Integer)
            MyProgressFormsMinimumShowTime = value
        End Set
    End Property
    ''' <summary>
    ''' Checked in LockFile when other computers or users hold the lock; True makes Load throw
    ''' DataBaseIsLockedException instead of asking or opening read-only, whatever LoadWhenLocked
    ''' says.
    ''' </summary>
    Public Property ThrowExceptionWhenLocked() As Boolean
        Get
            Return MyThrowExceptionWhenLocked
        End Get
        Set(ByVal value As Boolean)
            MyThrowExceptionWhenLocked = value
        End Set
    End Property
    ''' <summary>
    ''' Checked in Load when no data file exists; True makes Load throw
    ''' DatabaseFileNotFoundException before any create or folder dialog.
    ''' </summary>
    Public Property ThrowExceptionWhenDataBaseNotFound() As Boolean
        Get
            Return MyThrowExceptionWhenDataBaseNotFound
        End Get
        Set(ByVal value As Boolean)
            MyThrowExceptionWhenDataBaseNotFound = value
        End Set
    End Property
    ''' <summary>
    ''' Legt fest, ob die Datenbank nur lesend geladen werden soll,
    ''' wenn sie gesperrt ist.
    ''' Vorsicht !!! das Laden gesperrter Datenbanken ist riskant 
    ''' und kann zu arger Verwirrung führen, wenn Teile der Datenbank
    ''' ersetzt oder Teilinhalte gelöscht werden!!
    ''' Die Datenbank wird in jedem Fall nur-lesend geöffnet.
    ''' Wenn ThrowExceptionWhenLocked auf True gesetzt ist, wird die Datenbank 
    ''' nicht geladen und stattdessen eine Exception geworfen!!!
    ''' LoadWhenLocked hat keine Auswirkung, wenn die Datenbank nicht gesperrt
    ''' LockFileName hat keine Auswirkung, wenn die Datenbank nicht gesperrt ist,
    ''' wenn LoadWhenLocked False ist und
    ''' wenn ThrowExceptionWhenLocked True ist
    ''' wenn LoadWhenLocked True ist, ThrowExceptionWhenLocked aber False ist,
    ''' wird die Datenbank jedoch nur-lesend geladen
    ''' Informationen über die Sperrung der Datenbank können durch eine Exception abgerufen werden
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LoadWhenLocked() As Boolean
        Get
            Return MyLoadWhenLocked
        End Get
        Set(ByVal value As Boolean)
            MyLoadWhenLocked = value
        End Set
    End Property
    ''' <summary>
    ''' When True and no data file exists, Load calls the creator without asking the user.
    ''' </summary>
    Public Property CreateIfDoesntExist() As Boolean
        Get
            Return MyCreateIfDoesntExist
        End Get
        Set(ByVal value As Boolean)
            MyCreateIfDoesntExist = value
        End Set
    End Property
    ''' <summary>
    ''' LockFile sets this to True before deciding; if it then throws because of foreign locks or a
    ''' user abort, the value stays True.
    ''' </summary>
    Public ReadOnly Property IsReadonly() As Boolean
        Get
            Return MyIsReadOnly
        End Get
    End Property
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return MyIsDeleted
        End Get
    End Property
    ''' <summary>
    ''' Liefert True, wenn die Datenbankversion geändert und der Updater aufgerufen wurde.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataBaseUpdated() As Boolean
        Get
            Return MyDataBaseUpdated
        End Get
    End Property
    ''' <summary>
    ''' True when the current Load call ran the creator; Load resets it, and SaveInternal accepts it
    ''' in place of a successful load.
    ''' </summary>
    Public ReadOnly Property DataBaseCreated() As Boolean
        Get
            Return MyDatabaseCreated
        End Get
    End Property
    Public Property XMLReadMode() As XmlReadMode
        Get
            Return MyXMLReadMode
        End Get
        Set(ByVal value As XmlReadMode)
            MyXMLReadMode = value
        End Set
    End Property
    Public ReadOnly Property RequiredDataSetVersion() As String
        Get
            Return MyRequiredDataBaseVersion
        End Get
    End Property
    ''' <summary>
    ''' Steuert ob die Backup-Dateien bei Fehler beim Datenbank-Update (V2602) beibehalten werden sollen oder nicht.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property KeepBackupFilesAlive() As Boolean
        Get
            Return MyKeepBackupFilesAlive
        End Get
        Set(ByVal value As Boolean)
            MyKeepBackupFilesAlive = value
        End Set
    End Property
    Friend ReadOnly Property RegistryPath() As String
        Get
            Return MyRegistryPath
        End Get
    End Property
    ''' <summary>
    ''' Bestimmt, ob bei der Aktualisierung der Datenbank die vorhandene
    ''' DB-Version überprüft werden soll oder nicht
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>ACHTUNG: wird immer nur als einmalige Option unmittelbar vor 
    ''' dem LOAD ausgewertet. 
    ''' Somit muss für jedes LoadDataSet IgnoreVersionForUpdate gesetzt werden, 
    ''' das immer QUER durch alle Update-Vorgänge funktioniert
    ''' </remarks>
    Public Property IgnoreVersionForUpdate() As Boolean
        Get
            Return MyIgnoreVersionForUpdate
        End Get
        Set(ByVal value As Boolean)
            MyIgnoreVersionForUpdate = value
        End Set
    End Property
    ''' <summary>
    ''' Enthält den vollständigen Inhalt des Dateinamens (inkl. Endung) 
    ''' der Datasetdatei
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataSetFullFileName() As String
        Get
            ' After Load or Save this may be the .zip name rather than the name given at
            ' construction.
            Return MyDataSetFileNames.DataSetFullFileName
        End Get
    End Property
    ''' <summary>
    ''' Dateiname für eine Sicherung, die vor dem Laden des Datasets gemacht werden soll.
    ''' Bleibt es bei einem Nullstring, wird keine Sicherung durchgeführt.
    ''' 
    ''' Der Dateiname ohne Pfad wird der Backupdatei im gleichen Verzeichnis gegeben, wie das 
    ''' Dataset.
    ''' Bei Angaben mit Pfad, wird die Backupdatei im angegebenen Pfad abgelegt, aber ohne 
    ''' eigene Pfadangabe.
    ''' Wird das Dateiformat im Dataset geändert (MY.Settings.UseZipCompression), so wird das
    ''' Backup (vor dem Laden) im ÄLTEREN Format gemacht.
    ''' 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoBackupFileName() As String
        Get
            Return MyAutoBackupFileName
        End Get
        Set(ByVal value As String)
            MyAutoBackupFileName = value
        End Set
    End Property
    ''' <summary>
    ''' Dateiname für eine Sicherung, die vor dem Speichern des Datasets gemacht werden soll.
    ''' Bleibt es bei einem Nullstring, wird keine Sicherung durchgeführt.
    ''' 
    ''' Der Dateiname ohne Pfad wird der Backupdatei im gleichen Verzeichnis gegeben, wie das 
    ''' Dataset.
    ''' Bei Angaben mit Pfad, wird die Backupdatei im angegebenen Pfad abgelegt, aber ohne 
    ''' eigene Pfadangabe.
    ''' 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoBackupBeforeSaveFileName() As String
    ''' <summary>
    ''' Weisst die Datenbank an, auch alle Dateien, die mit der gleichen DataSetFileName
    ''' in verschiedene Groß-/Kleinschreibung, mit anderer Dateiendung oder mit Backup-Datenendung
    ''' geöffnet sind, zu entsperren.
    ''' Bestehende Sperrungen von Computern und/oder Benutzern bleiben erhalten.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UnlockOtherFilesUsedByTheSameUser() As Boolean
        Get
            Return MyUnlockOtherFilesByUser
        End Get
        Set(ByVal value As Boolean)
            MyUnlockOtherFilesByUser = value
        End Set
    End Property

    ''' <summary>
    ''' UseZipCompression makes Save write a zip and makes Load prefer the zip file.
    ''' ConsiderZipCompression lets Load fall back to the zip when the .xml is absent and read
    ''' either form, while Save, with UseZipCompression off, writes plain XML and deletes an
    ''' existing zip.
    ''' </summary>
    Public Property UseZipCompression() As Boolean
    Public Property ConsiderZipCompression() As Boolean
    ''' <summary>
    ''' Save opens the data file with FileOptions.WriteThrough when this is True, so writes bypass
    ''' the system cache.
    ''' </summary>
    Public Property UseWriteThrough() As Boolean
    ''' <summary>
    ''' When True, Close only removes lock lines and does not save.
    ''' </summary>
    Public Property SkipSaveOnClose As Boolean

    ''' <summary>
    ''' Füllt die Struktur DataSetFileNames mit den Dateinamen des Datasets bzw der Lock-Datei
    ''' </summary>
    ''' <param name="DataSetFileName"></param>
    ''' <param name="LockFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDataSetFileNames(DataSetFileName As String, LockFileName As String) As DataSetFileNames
        ' The data folder is resolved first and the bare names are then joined to it, so every
        ' path depends on which folder step succeeded.
        Dim ReturnValue As New DataSetFileNames
        Dim split As SplitFileNameResult

        ReturnValue.DataSetFullFileName = ""
        ReturnValue.DataSetFileName = ""
        ReturnValue.LockFullFileName = ""

        Try
            ' Order matters: the registry step runs first and clears MyDataPath, a matching ini
            ' line then overrides it, and the last step handles a folder already held in
            ' MyDataPath.
            If MyRegistryPath.Length > 0 Then
                Call GetRegistryDataPath()
            End If
            If MyXMLDBIniFileName.Length > 0 Then
                Call GetXMLDBINIFileDataPath()
            End If
            If MyDataPath.Length > 0 Then
                Call GetDataPathFileDataPath()
            End If
        Catch secExc As System.Security.SecurityException
            ' A SecurityException reaching here is reported as missing rights;
            ' UserAbortedException from a cancelled dialog passes unchanged so callers can tell it
            ' apart, and everything else is wrapped with the registry path, the folder and the
            ' stack trace.
            Throw New NoRightsToSetDataPathException("Zugriff auf die Windows-System-Registrierung wurde verweigert.")
        Catch userExc As UserAbortedException
            Throw
        Catch exc As Exception
            Throw New System.ApplicationException("Fehler in GetDataSetFileNames: " & MyRegistryPath & " " & MyDataPath & vbNewLine & exc.StackTrace)
        End Try

        ' Only bare names are accepted; a folder part in either name throws.
        split = SplitFileName(DataSetFileName)
        If split.Path.Length > 0 Then
            Throw New ApplicationException("Angabe eines Pfades in DataSetFileName ist nicht zulässig!")
        End If
        ' Example: MyDataPath "D:\Data" and "Base.xml" give DataSetFullFileName
        ' "D:\Data\Base.xml", DataSetFileName "Base.xml" and DataSetFileNameWithoutExtension
        ' "Base"; a lock name "Base.lck" gives "D:\Data\Base.lck".
        ReturnValue.DataSetFullFileName = MyDataPath & "\" & split.FileName & "." & split.Extension
        ReturnValue.DataSetFileName = split.FileName & "." & split.Extension
        ReturnValue.DataSetFileNameWithoutExtension = split.FileName
        split = SplitFileName(LockFileName)
        If split.Path.Length > 0 Then
            Throw New ApplicationException("Angabe eines Pfades in DataSetLockFileName ist nicht zulässig!")
        End If
        ' The lock file always sits in the data folder.
        ReturnValue.LockFullFileName = MyDataPath & "\" & split.FileName & "." & split.Extension
        Return ReturnValue
    End Function

    ''' <summary>
    ''' prüft, ob die DB eine Update benötigt, falls ja, wird auch locked
    ''' wenn keine Update benötigt wird, wird die DB nicht gesperrt
    ''' </summary>
    ''' <param name="UpdateRequired"></param>
    ''' <remarks></remarks>
    Private Sub LockFile(ByVal UpdateRequired As Boolean)
        ' UserIsLocked means the lock file has at least one line for this data file; FileIsLocked
        ' means all those lines belong to this computer and user; LockThroughThisPC means our own
        ' line must be written; CheckOk stays True while no case has been decided.
        Dim CheckOk As Boolean = True
        Dim FileIsLocked As Boolean = False
        Dim UserIsLocked As Boolean = False
        Dim LockThroughThisPC As Boolean = False

        Dim FileLockInfosAll As List(Of FileLockInfoResult) = Nothing
        Dim FileLockInfosInConflict As List(Of FileLockInfoResult) = Nothing


        'Datei vorhanden ?
        MyIsReadOnly = True
        ' With no data file there is nothing to share: the whole lock file is deleted and the
        ' manager stays writable without writing a lock line.
        If Not File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
            UnlockAll()
            MyIsReadOnly = False
            CheckOk = False
        End If

        If CheckOk Then
            'Dateien gesperrt ?
            FileLockInfosAll = GetFileLockInfos()
            If FileLockInfosAll.Any Then
                FileIsLocked = True
                UserIsLocked = True
                ' Any line from another computer, or from another user on this computer, is a
                ' conflict; FileIsLocked is cleared so the conflict branch below runs.
                FileLockInfosInConflict = (From r As FileLockInfoResult In FileLockInfosAll
                                           Where Not (r.ComputerName = My.Computer.Name AndAlso r.WindowsUserName = My.User.Name)).ToList
                If FileLockInfosInConflict.Any Then
                    FileIsLocked = False
                End If
            End If
        End If

        If CheckOk Then
            'kein Update: nicht gesperrt: dann locken!
            If Not UserIsLocked Then
                ' No lock lines at all: open writable and write our own line.
                MyIsReadOnly = False
                LockThroughThisPC = True
                CheckOk = False
            End If
        End If

        If CheckOk Then
            'kein Update + allg. Lock von uns selbst gelockt: dann ok kein Lock nötig!!!
            If FileIsLocked And UserIsLocked Then
                ' All lock lines are already ours, for example left by an earlier session of this
                ' user on this computer: open writable without writing another line.
                MyIsReadOnly = False
                LockThroughThisPC = False
                CheckOk = False
            End If
        End If

        If CheckOk Then
            'Update, teil- bzw. allgemein gesperrt
            Dim strText As String = ""
            Dim ComputerNameInConflict As String = ""
            Dim UserNameInConflict As String = ""
            If UserIsLocked Then
                strText = "Die Datenbank der Anwendung ist derzeit gesperrt. " & vbNewLine
                strText += "Falls kein anderer Anwender mit der Anwendung arbeitet, kann die Datenbank " & vbNewLine
                strText += "entsperrt werden. " & vbNewLine
                strText += "Bitte beachten Sie, dass bei gleichzeitiger Benutzung durch mehrere " & vbNewLine
                strText += "Anwender schwere Fehler und Datenverluste entstehen können. " & vbNewLine
                strText += "Möchten Sie die Datenbank trotzdem verwenden?"
                If Not FileIsLocked Then
                    ComputerNameInConflict = FileLockInfosInConflict.First.ComputerName
                    UserNameInConflict = FileLockInfosInConflict.First.WindowsUserName
                    strText = "Die Datenbank wird derzeit von Rechner " & ComputerNameInConflict & ", Benutzer " & UserNameInConflict & " verwendet" & vbNewLine & "und kann nicht verwendet werden." & vbNewLine & "Bitte beachten Sie, dass bei gleichzeitiger Benutzung durch mehrere " & vbNewLine & "Anwender schwere Fehler und Datenverluste entstehen können. " & vbNewLine & "Möchten Sie die Datenbank trotzdem verwenden?"
                End If
            End If

            ' For foreign locks, ThrowExceptionWhenLocked throws; LoadWhenLocked without a pending
            ' update opens read-only and writes no line; all other cases lead to the question
            ' below.
            If MyThrowExceptionWhenLocked Then
                Throw New DataBaseIsLockedException(strText, ComputerNameInConflict, UserNameInConflict)
            Else
                If MyLoadWhenLocked And Not UpdateRequired Then
                    'kein Update, Benutzer will gesperrtes Dataset laden
                    MyIsReadOnly = True
                    LockThroughThisPC = False
                    CheckOk = False
                End If
            End If

            ' Evaluated as (Not MyThrowExceptionWhenLocked And Not MyLoadWhenLocked) Or
            ' UpdateRequired, so a pending update always reaches the question, even with
            ' LoadWhenLocked set. Yes takes the lock over and opens writable; No closes the
            ' progress form and aborts with UserAbortedException.
            If Not MyThrowExceptionWhenLocked And Not MyLoadWhenLocked Or UpdateRequired Then
                'evtl. weitere Aktion mit Benutzer abstimmen: erst Lock, dann UPDATE!!
                If MsgBox(strText, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Frage") = MsgBoxResult.Yes Then
                    MyIsReadOnly = False
                    LockThroughThisPC = True
                    CheckOk = False
                Else
                    Call CloseLoadProgressForm()
                    Throw New UserAbortedException("Abbruch Benutzer: Laden gesperrte Datenbank.")
                End If
            End If
        End If

        If CheckOk Then
            Throw New ApplicationException("LockFile -> unbekannte Sperrkonstellation")
        End If

        ' Runs in every decided case, read-only included, and removes this user's lines for other
        ' data file names.
        If MyUnlockOtherFilesByUser Then
            Call UnlockUsersSubFiles()
        End If

        ' Our old line is removed first and WriteFileLockInfo then adds the current one; any
        ' failure becomes DataBaseCanNotLockException with the cause kept as inner exception.
        If LockThroughThisPC Then
            'lock durchführen
            Try
                MyIsReadOnly = False
                Call Unlock()
                Call WriteFileLockInfo()
            Catch ex As Exception
                Throw New DataBaseCanNotLockException("Datenbank konnte nicht gesperrt werden." & vbNewLine & ex.Message, ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Lädt das Dataset und prüft, ob ein System- oder Anwendungsupdate notwendig ist.
    ''' Bei Bedarf wird das Update durchgeführt.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Load()
        ' Stages run in fixed order: choose the .xml or .zip file, read its version, handle a
        ' missing file, lock, update, read into the DataSet, back up. MyDatabaseCreated and
        ' MyDataBaseUpdated are reset so they describe only this call.
        Dim UpdateErfolgreich As Boolean = False
        MyDatabaseCreated = False
        MyDataBaseUpdated = False
        Dim Datei_Vorhanden As Boolean = False
        Dim UpdateRequired As Boolean = False
        Dim DBMustBeCreated As Boolean = False
        Dim SelectFolderAndTryAgain As Boolean = False
        Dim AbortLoading As Boolean = False
        Dim CurrentDatasetVersion As String = ""
        Dim LookForZipFile As Boolean = False

        '###########################################################################
        'dataset file prüfen, zip-datei-namen abrufen

        If UseZipCompression Then
            ' UseZipCompression always looks for the zip name; ConsiderZipCompression only when
            ' the .xml is absent. The zip name replaces the current one only if that zip file
            ' exists, otherwise the .xml name stays.
            LookForZipFile = True
        ElseIf ConsiderZipCompression AndAlso Not File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
            LookForZipFile = True
        End If

        If LookForZipFile Then
            Dim zipFilename As String = FileOrZipHelper.GetZipFilename(MyDataSetFileNames.DataSetFullFileName)
            If File.Exists(zipFilename) Then
                MyDataSetFileNames.DataSetFullFileName = zipFilename
            End If
        End If

        If File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
            Datei_Vorhanden = True
        End If
        If Datei_Vorhanden Then
            Call ShowLoadProgressForm()
            ' The version is read only with an updater present and when no earlier lock decision
            ' made the manager read-only; without an updater UpdateRequired stays False and the
            ' file is read as it is.
            If MyUpdater IsNot Nothing And Not IsReadonly Then
                'Versionsprüfung
                CurrentDatasetVersion = GetVersion(MyDataSetFileNames.DataSetFullFileName)
                ' An empty version means GetVersion found no version line; that is fatal unless
                ' IgnoreVersionForUpdate forces the update anyway.
                If CurrentDatasetVersion = "" And Not IgnoreVersionForUpdate Then
                    Call CloseLoadProgressForm()
                    Throw New xmlDBManager.DataBaseVersionNotFoundException("Version des Datasets konnte nicht ermittelt werden")
                End If
                ' Plain string comparison: "V2602" against "V2603" requires an update, and so does
                ' any difference in spelling or case.
                If CurrentDatasetVersion <> MyRequiredDataBaseVersion Then
                    UpdateRequired = True
                End If
                ' IgnoreVersionForUpdate makes the updater run even when the versions match.
                If IgnoreVersionForUpdate Then
                    UpdateRequired = True
                End If
            End If
        End If

        ' Order for a missing file: throw if requested, create without asking if
        ' CreateIfDoesntExist, otherwise ask; Yes creates, No picks another folder, Cancel aborts.
        If Not Datei_Vorhanden Then
            'Datei nicht vorhanden
            If MyThrowExceptionWhenDataBaseNotFound Then
                Throw New xmlDBManager.DatabaseFileNotFoundException(MyDataSetFileNames.DataSetFullFileName)
            End If
            If MyCreateIfDoesntExist Then
                'Datenbank soll erzeugt werden
                DBMustBeCreated = True
            End If

            If Not DBMustBeCreated Then
                'Dialog, ob Laden eines anderen Verzeichnisses, neue DB anlegen,abbrechen
                'bzw. wenn kein Update-Aufruf übergeben wird: Dialog ob Laden abgebrochen wird oder anderes Verzeichniss ausgewählt wird
                MyFrmAskNewOrReload = New Dekodi.GUI.WinControls.AskNewOrReloadForm.AskNewOrReloadForm("Im Verzeichnis" & vbNewLine & vbNewLine & MyDataPath & vbNewLine & vbNewLine & " befindet sich keine Anwendungsdatenbank." & vbNewLine & "Bitte klicken Sie auf eine der Schaltflächen um fortzufahren.")
                ' Modal dialog; its DialogResult chooses the next step and the form is disposed
                ' right after.
                MyFrmAskNewOrReload.ShowDialog()
                If MyFrmAskNewOrReload.DialogResult = DialogResult.Yes Then
                    DBMustBeCreated = True
                End If
                If MyFrmAskNewOrReload.DialogResult = DialogResult.No Then
                    SelectFolderAndTryAgain = True
                End If
                If MyFrmAskNewOrReload.DialogResult = DialogResult.Cancel Then
                    AbortLoading = True
                End If
                MyFrmAskNewOrReload.Dispose()
            End If

            If DBMustBeCreated Then
                'Datenbank erzeugen
                'Create-Aufruf
                If MyCreator IsNot Nothing Then
                    ' The creator fills the DataSet in memory, MyDatabaseCreated is set before
                    ' saving so SaveInternal accepts it, and Save writes the new file; any
                    ' exception from either becomes DataBaseCreateException.
                    Call ShowLoadProgressForm()
                    Try
                        MyCreator(MyDataSetToFill)
                        MyDatabaseCreated = True
                        'richtiges Create und STANDARD-Alle Speichern
                        Call Me.Save(False)
                    Catch exc As Exception
                        Call CloseLoadProgressForm()
                        Throw New DataBaseCreateException(exc.Message & vbNewLine & exc.StackTrace)
                    End Try
                    Call CloseLoadProgressForm()
                Else
                    Call CloseLoadProgressForm()
                    ' Without a creator no database can be made, even if the user chose Yes.
                    Throw New DataBaseCreateException("Datenbank kann nicht erzeugt werden, Creator wurde nicht übergeben!")
                End If

            End If


            If SelectFolderAndTryAgain Then
                ' The chosen folder is stored as DataPath under MyRegistryPath in HKLM with write
                ' access; the file names are then rebuilt, which reads the registry again, and
                ' Load runs again for the new folder.
                Dim dlg As New FolderBrowserDialog
                dlg.ShowNewFolderButton = True
                If dlg.ShowDialog = DialogResult.OK Then
                    Try
                        Using rk As RegistryKey = Registry.LocalMachine.OpenSubKey(MyRegistryPath, True)
                            rk.SetValue("DataPath", dlg.SelectedPath.Trim())
                        End Using
                    Catch exc As Exception
                        ' A SecurityException from the registry write becomes
                        ' NoRightsToSetDataPathException; other errors pass on unchanged.
                        If TypeOf exc Is System.Security.SecurityException Then
                            Throw New NoRightsToSetDataPathException("Zugriff auf die Windows-System-Registrierung wurde verweigert.")
                        Else
                            Throw exc
                        End If
                    End Try
                    MyDataSetFileNames = GetDataSetFileNames(MyCallingDataSetFileName, MyCallingLockFileName)
                    Call Load()
                Else
                    Throw New UserAbortedException("Abbruch durch Benutzer beim Laden der Datenbank.")
                End If
                dlg.Dispose()

            End If

            If AbortLoading Then
                Throw New UserAbortedException("Abbruch durch Benutzer beim Laden der Datenbank.")
            End If

        End If

        'mehr Aktivitäten ab dieser Stelle, wenn Datei vorhanden!
        Call LockFile(UpdateRequired)
        ' LockFile runs before the updater, so the file is locked, or the user agreed to take it
        ' over, before it is changed on disk.
        If UpdateRequired Then
            'Updateroutine aufrufen mit Dataset-Datei
            Try
                ' The updater works on the file, not on the DataSet. Afterwards the version is
                ' read again and must equal the required one; a mismatch throws, and that error,
                ' like any other except a user abort, is reported as DataBaseUpdateException.
                UpdateErfolgreich = MyUpdater(MyDataSetFileNames.DataSetFullFileName, CurrentDatasetVersion, MyRequiredDataBaseVersion)
                MyDataBaseUpdated = UpdateErfolgreich
                CurrentDatasetVersion = GetVersion(MyDataSetFileNames.DataSetFullFileName)
                If CurrentDatasetVersion <> MyRequiredDataBaseVersion Then
                    'Exception
                    Throw New ApplicationException("Das Update von der Version " & CurrentDatasetVersion & "auf die Version " & MyRequiredDataBaseVersion & " war nicht erfolgreich.")
                End If
            Catch ex As Exception
                Call CloseLoadProgressForm()
                If TypeOf ex Is UserAbortedException Then
                    Throw ex
                Else
                    Throw New DataBaseUpdateException(ex.Message & vbNewLine & ex.StackTrace)
                End If
            End Try
        End If

        'Daten aus dem DataSetFileNames-Objekt einlesen und ins Datenset übertragen
        Dim versionTable As DataTable = Me.GetVersionTable
        ' The file is read only if the DataSet has a tabdatabaseversion table and that table is
        ' still empty. If the creator filled that table, the file just saved is not read back; a
        ' DataSet without such a table is never filled here.
        If versionTable IsNot Nothing AndAlso versionTable.Rows.Count = 0 Then
            Try
                For Each tblCurrent As DataTable In MyDataSetToFill.Tables
                    ' BeginLoadData turns off notifications, index maintenance and constraints per
                    ' table while ReadXml adds rows; EndLoadData turns them back on and checks the
                    ' rows.
                    tblCurrent.BeginLoadData()
                Next

                Using fs As New FileStream(MyDataSetFileNames.DataSetFullFileName, FileMode.Open)
                    If UseZipCompression OrElse ConsiderZipCompression Then
                        ' Only a name ending in .zip is unpacked; with zip options set, a plain
                        ' .xml file is still read directly, and without them the file is always
                        ' read as plain XML.
                        If MyDataSetFileNames.DataSetFullFileName.ToLower.EndsWith(".zip") Then
                            Using s As Stream = ZipUnzip.CreateUnzipInputStream(fs, False)
                                MyDataSetToFill.ReadXml(s, MyXMLReadMode)
                            End Using
                        Else
                            MyDataSetToFill.ReadXml(fs, MyXMLReadMode)
                        End If
                    Else
                        MyDataSetToFill.ReadXml(fs, MyXMLReadMode)
                    End If
                End Using
                For Each tblCurrent As DataTable In MyDataSetToFill.Tables
                    ' EnforceConstraints is set before each EndLoadData, so constraint violations
                    ' surface here and are reported as a load error.
                    MyDataSetToFill.EnforceConstraints = True
                    tblCurrent.EndLoadData()
                Next

                MyDataSetToFill.EnforceConstraints = True
            Catch ex As Exception
                Call CloseLoadProgressForm()
                Throw New ApplicationException("Fehler beim Laden der Datenbank." & vbNewLine & ex.Message)
            End Try
            If MyDataSetToFill IsNot Nothing Then
                ' AcceptChanges marks the rows just read as unchanged, so they do not count as new
                ' rows in later change checks.
                Call MyDataSetToFill.AcceptChanges()
            End If
            ' The load-time backup copies the file in the form it was read, before any Save can
            ' switch between .xml and .zip.
            Call Me.AutoBackUp()
        End If


        Call CloseLoadProgressForm()
        ' From here on Save may write the file back.
        MyLoadedSuccessfully = True
    End Sub
    ''' <summary>
    ''' Liest die in der Datenbank vorhandene Datenbank-Version
    ''' </summary>
    ''' <param name="DatasetFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVersion(ByVal DatasetFileName As String) As String
        ' Scans the text line by line instead of parsing XML: the line after the first one
        ' containing <tabdatabaseversion> (any case) holds the version. Example: "
        ' <Version>V2602</Version>" trims to "V2602", and "2602" parses as a number, so "V2602" is
        ' returned. Without such a line the result is empty.
        Dim strVersion As String = ""
        ' Plain XML is read as Windows-1252; the unpacked zip stream is read with the StreamReader
        ' default encoding.
        Dim enc As Encoding = Encoding.GetEncoding(1252) 'ANSI-Windows-Codepage (deutsch)
        Dim sr1 As StreamReader = Nothing
        Dim fst As System.IO.FileStream = Nothing
        Dim strm As Stream = Nothing
        Try
            If UseZipCompression OrElse ConsiderZipCompression Then
                If DatasetFileName.ToLower.EndsWith(".zip") Then
                    fst = New FileStream(DatasetFileName, FileMode.Open)
                    strm = ZipUnzip.CreateUnzipInputStream(fst, False)
                    sr1 = New StreamReader(strm)
                Else
                    sr1 = New StreamReader(DatasetFileName, enc)
                End If
            Else
                sr1 = New StreamReader(DatasetFileName, enc)
            End If

            While Not sr1.EndOfStream
                If sr1.ReadLine.ToLower.Trim.Contains("<tabdatabaseversion>") Then
                    'Versionsstring auslesen
                    'erste Zeile, solte <version> sein
                    Dim strText As String = sr1.ReadLine
                    strText = strText.Trim
                    ' Only the exact tags <Version> and </Version> are removed; any other spelling
                    ' stays in the text and makes the number check fail.
                    strText = strText.Replace("<Version>", "")
                    strText = strText.Replace("</Version>", "")
                    strText = strText.Trim
                    Dim VersionNumber As Decimal
                    ' Decimal.TryParse uses the current culture; if the text without any "V" is
                    ' not a number there, IllegalCountrySettingsException is thrown.
                    If Decimal.TryParse(strText.Replace("V", ""), VersionNumber) Then
                        strVersion = strText
                    Else
                        'Fehler, Country-Settings wahrscheinlich nicht deutsch
                        Throw New xmlDBManager.IllegalCountrySettingsException("Die Version des DataSets konnte nicht ermittelt werden." & vbNewLine & _
                                                                                "Bitte prüfen Sie, ob Ihre Ländereinstellungen auf 'deutsche Zahlen- und Datumsformate' eingestellt sind.")
                    End If
                    Exit While
                End If
            End While
            If strm IsNot Nothing Then
                strm.Close()
                strm.Dispose()
            End If
            If fst IsNot Nothing Then
                fst.Close()
                fst.Dispose()
            End If
            sr1.Close()
            sr1.Dispose()
        Catch ex As Exception
            ' On any error the open readers are closed before the exception is rethrown to Load.
            If sr1 IsNot Nothing Then
                sr1.Close()
                sr1.Dispose()
            End If
            If fst IsNot Nothing Then
                fst.Close()
            End If
            Throw ex
        End Try

        Return strVersion
    End Function
    ''' <summary>
    ''' Liefert das Datatable aus dem Dataset MyDataSetToFill, das der Datenbank-Version entspricht.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetVersionTable() As DataTable
        ' Matches the table name ignoring case and surrounding spaces; returns Nothing when the
        ' DataSet is Nothing or has no such table.
        Dim DT As DataTable = Nothing
        If MyDataSetToFill IsNot Nothing Then
            For Each T As DataTable In MyDataSetToFill.Tables
                If T.TableName.ToLower.Trim = "tabdatabaseversion" Then
                    DT = T
                    Exit For
                End If
            Next
        End If
        Return DT
    End Function
    ''' <summary>
    ''' Abruf des Datenpfads aus der XML-DB-Ini-Datei 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetXMLDBINIFileDataPath()
        Dim sr As StreamReader = Nothing
        Dim ParentUser As String = GetUserName(My.User.Name).ToUpper
        Try
            If MyXMLDBIniFileName.Length = 0 OrElse Not File.Exists(MyXMLDBIniFileName) Then
                Throw New ApplicationException("Die XML-DB-Ini-Datei " & vbNewLine & MyXMLDBIniFileName & vbNewLine & "existiert nicht!")
            End If
            sr = New StreamReader(MyXMLDBIniFileName, Encoding.GetEncoding(1252)) 'ANSI-Windows-Codepage (deutsch)

            While Not sr.EndOfStream
                Dim lineArray As String() = sr.ReadLine.Split(New String() {";"}, StringSplitOptions.None)
                If lineArray IsNot Nothing And lineArray.Length = 2 Then
                    Dim INIParentUser As String = GetUserName(lineArray(0)).ToUpper
                    Dim SearchedDataPath As String = lineArray(1).Trim
                    If INIParentUser = ParentUser Then
                        If Not Directory.Exists(SearchedDataPath) Then
                            Throw New ApplicationException("Der für den Benutzer " & ParentUser & " in der XML-DB-INI-Datei hinterlegte Datenpfad " & vbNewLine &
                                                           SearchedDataPath & vbNewLine & "ist ungültig oder existiert nicht mehr!")
                        End If
                        MyDataPath = SearchedDataPath
                        Exit While
                    End If
                End If
            End While
            sr.Close()
            sr.Dispose()
        Catch ex As Exception
            If sr IsNot Nothing Then
                sr.Close()
                sr.Dispose()
            End If
            Throw ex
        End Try
        ' An empty MyDataPath here means neither the registry step nor a matching ini line gave a
        ' folder.
        If MyDataPath = "" Then
            Throw New ApplicationException("Für den Benutzer " & ParentUser & " wurde in der XML-DB-INI-Datei kein Datenpfad angegeben")
        End If
    End Sub
    ''' <summary>
    ''' Datenpfad aus der Registry lesen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetRegistryDataPath()
        ' Loops until a valid folder is stored or the user aborts. The registry is read only in
        ' the first pass; later passes go straight to choosing a folder, because DataPathIllegal
        ' stays True.
        Dim DataPathIllegal As Boolean = False
        Dim WhileRegistryAccessed As Boolean = False
        Dim RegistryDataPath As String = ""
        Dim DataPathMsgBoxIssued As Boolean = False
        Dim rkResult As RegistryKey = Nothing

        ' Cleared first, so a folder set earlier, for example by the third constructor, does not
        ' survive the registry step.
        MyDataPath = ""
        Dim ContinueLoop As Boolean = True
        While ContinueLoop
            ContinueLoop = False

            If Not WhileRegistryAccessed Then
                WhileRegistryAccessed = True
                Try
                    Dim RegistryOpen As Boolean = True
                    ' Opened read-only; a missing key is retried under its Wow6432Node form, e.g.
                    ' "Software\Vendor\App" becomes "Software\Wow6432Node\Vendor\App".
                    rkResult = Registry.LocalMachine.OpenSubKey(MyRegistryPath, False)
                    If rkResult Is Nothing Then
                        RegistryOpen = False
                    End If
                    If Not RegistryOpen Then
                        'vielleicht Fehler falscher Pfad: prüfen, ob Wow64
                        Dim Wow64Path As String = MyRegistryPath.Replace("Software", WinRegistry6432Node)
                        ' String.Replace is case-sensitive, so "SOFTWARE" is tried when "Software"
                        ' did not occur; a path containing neither throws.
                        If Wow64Path = MyRegistryPath Then
                            'versuch mit GROSSschreibung
                            Wow64Path = MyRegistryPath.Replace("SOFTWARE", WinRegistry6432Node)
                        End If
                        If Wow64Path = MyRegistryPath Then
                            Throw New ApplicationException("Registrierungspfad für Wow6432Node konnte nicht erzeugt werden!")
                        End If
                        rkResult = Registry.LocalMachine.OpenSubKey(Wow64Path, False)
                        If rkResult Is Nothing Then
                            RegistryOpen = False
                            Throw New ApplicationException("Registrierungseintrag nicht gefunden." & vbNewLine &
                                                           "Die Anwendung wurde nicht ordnungsgemäß installiert." & vbNewLine &
                                                           "Wiederholen Sie die Installation.")
                        Else
                            ' The form that opened is kept, so later DataPath writes go to the
                            ' same key.
                            MyRegistryPath = Wow64Path
                        End If
                    End If
                    ' A missing DataPath value reads as empty; an empty value or a folder that
                    ' does not exist both lead to the prompt below.
                    RegistryDataPath = rkResult.GetValue("DataPath", "").ToString
                    If RegistryDataPath = "" Then
                        DataPathIllegal = True
                    Else
                        If Not Directory.Exists(RegistryDataPath) Then
                            DataPathIllegal = True
                        Else
                            MyDataPath = RegistryDataPath
                        End If
                    End If
                Catch exc As Exception
                    ' Every error in the read step, including those thrown just above, is
                    ' rewrapped with its message.
                    Throw New ApplicationException("Unerwarteter Ausnahmefehler beim Zugriff auf die Windows-Registrierung." & vbNewLine & "Bitte verständen Sie den Support." & vbNewLine & "Details:" & vbNewLine & exc.Message)
                End Try
            End If

            If DataPathIllegal Then
                Dim MsgRes As MsgBoxResult = MsgBoxResult.Ok
                ' The first prompt appears only once; in repeated passes MsgRes keeps its default
                ' Ok and the folder choice follows directly.
                If Not DataPathMsgBoxIssued Then
                    DataPathMsgBoxIssued = True
                    If RegistryDataPath.Length > 0 Then
                        MsgRes = MsgBox("Der Datenpfad " & vbNewLine & RegistryDataPath & vbNewLine & " ist nicht mehr gültig." & vbNewLine & "Möchten Sie einen neuen Datenpfad festlegen?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Datenpfad festlegen")
                    Else
                        MsgRes = MsgBox("Der Datenpfad für die Anwendungsdaten wurde noch nicht festgelegt." & vbNewLine & vbNewLine & "Möchten Sie einen Datenpfad festlegen?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Datenpfad festlegen")
                    End If
                End If
                If MsgRes = MsgBoxResult.Ok Then
                    'neuen Datenpfad aussuchen lassen
                    Dim UNCNeeded As Boolean = False
                    Dim NewRegistryDataPath As String = ""
                    ' Yes takes a typed UNC path from an InputBox, No uses a folder browser;
                    ' either result is kept only if that folder exists.
                    If MsgBox("Möchten Sie einen UNC-Pfad angeben?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Typ des Pfads auswählen") = MsgBoxResult.Yes Then
                        UNCNeeded = True
                    End If
                    If UNCNeeded Then
                        NewRegistryDataPath = InputBox("UNC-Pfad:", "", "")
                    End If
                    If Not UNCNeeded Then
                        Dim dlg As New FolderBrowserDialog
                        dlg.ShowNewFolderButton = True
                        If dlg.ShowDialog = DialogResult.OK Then
                            NewRegistryDataPath = dlg.SelectedPath
                        End If
                        dlg.Dispose()
                    End If
                    If NewRegistryDataPath.Trim.Length > 0 Then
                        If Not Directory.Exists(NewRegistryDataPath) Then
                            NewRegistryDataPath = ""
                        End If
                    End If
                    If NewRegistryDataPath.Trim.Length > 0 Then
                        'neuen Registry-Wert setzen
                        If rkResult IsNot Nothing Then
                            rkResult.Close()
                            rkResult = Nothing
                        End If
                        ' The key is reopened with write access under the path that was found,
                        ' possibly the Wow6432Node form, and the trimmed folder is stored as
                        ' DataPath.
                        rkResult = Registry.LocalMachine.OpenSubKey(MyRegistryPath, True)
                        rkResult.SetValue("DataPath", NewRegistryDataPath.Trim)
                        MyDataPath = NewRegistryDataPath
                        ContinueLoop = False
                    Else
                        'Wenn keiner ausgesucht wurde, dann Msgbox "Wollen Sie es nochmals probieren?" 
                        'Löschen des vorhandenen guten Treiberpfads, wenn Benutzer ABBRUCH wählt
                        MsgRes = MsgBox("Sie haben keinen gültigen Datenpfad ausgewählt." & vbNewLine & "Möchten Sie den Vorgang wiederholen?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Frage")
                        ' Ok repeats the loop; Cancel clears the folder and throws
                        ' UserAbortedException with an empty message, which GetDataSetFileNames
                        ' passes on unchanged.
                        If MsgRes = MsgBoxResult.Ok Then
                            ContinueLoop = True
                        Else
                            MyDataPath = ""
                            Throw New UserAbortedException("")
                        End If
                    End If
                Else
                    Throw New UserAbortedException("")
                End If
            End If
        End While
        ' Closes the key still held from reading or writing.
        If rkResult IsNot Nothing Then
            rkResult.Close()
        End If
    End Sub
    ''' <summary>
    ''' Datenpfad lt. Datenfile verwenden
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetDataPathFileDataPath()
    End Sub
    ''' <summary>
    ''' Für die Ini-Dateino ist der reine Benutzername maßgeblich, ohne Vorher-Domäne
    ''' </summary>
    ''' <param name="WindowsUserName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetUserName(WindowsUserName As String) As String
        Dim BackslashFound As Boolean = False
        Dim ReturnValue As String = ""
        WindowsUserName = WindowsUserName.Trim
        For iStelle As Integer = WindowsUserName.Length - 1 To 0 Step -1
            Dim aktZeichen As String = WindowsUserName.Substring(iStelle, 1)
            If aktZeichen <> "\" Then
                ReturnValue = aktZeichen & ReturnValue
            Else
                ReturnValue = ReturnValue.Trim
                Exit For
            End If
        Next
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Ausgeführt nach dem sich das Dataset geladen wurde
    ''' </summary>
    Public Sub AutoBackUp()
        ' Makes the load-time backup named by AutoBackupFileName.
        AutoBackUp(MyAutoBackupFileName)
    End Sub
    Private Sub AutoBackUp(backupFilename As String)
        ' Nothing is copied when the name is empty or the data file does not exist. A backup name
        ' without folder goes next to the data file: "Base_bak.xml" with data file
        ' "D:\Data\Base.xml" becomes "D:\Data\Base_bak.xml"; a name with folder is used as given.
        If Not String.IsNullOrEmpty(backupFilename) AndAlso File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
            Dim split As SplitFileNameResult = SplitFileName(MyDataSetFileNames.DataSetFullFileName)
            Dim autoBackupSplit As SplitFileNameResult = SplitFileName(backupFilename)
            Dim newBackupFilename As String

            If autoBackupSplit.Path.Trim.Length = 0 Then newBackupFilename = split.Path & "\" & autoBackupSplit.FileName & "." & autoBackupSplit.Extension Else newBackupFilename = backupFilename
            ' When the data file is a zip, the backup name is turned into its zip form as well;
            ' this EndsWith check is case-sensitive.
            If UseZipCompression OrElse ConsiderZipCompression Then
                If MyDataSetFileNames.DataSetFullFileName.EndsWith(".zip") Then newBackupFilename = FileOrZipHelper.GetZipFilename(newBackupFilename)
            End If
            ' Overwrites an existing backup of the same name.
            File.Copy(MyDataSetFileNames.DataSetFullFileName, newBackupFilename, True)
        End If
    End Sub

    Private Sub ShowLoadProgressForm()
        ' Shown non-modally so Load continues while it is visible; an external form is reused,
        ' otherwise a default form with the minimum show time is created.
        If MyEnableProgressForms Then
            If MyExternalProgressLoadingForm IsNot Nothing Then
                MyCurrentProgressLoadingForm = MyExternalProgressLoadingForm
            Else
                MyCurrentProgressLoadingForm = New Dekodi.GUI.WinControls.DefaultLoadingOrSavingProgressForm.DefaultLoadingOrSavingProgressForm(MyProgressFormsMinimumShowTime, Dekodi.GUI.WinControls.DefaultLoadingOrSavingProgressForm.Enums.ProgressState.Loading)
            End If
            MyCurrentProgressLoadingForm.Show()
        End If
    End Sub

    Private Sub CloseLoadProgressForm()
        If MyCurrentProgressLoadingForm IsNot Nothing Then
            If MyCurrentProgressLoadingForm Is MyExternalProgressLoadingForm Then
                ' A form that the caller set through LoadProgressForm is only hidden, so the next
                ' Load can show it again.
                MyCurrentProgressLoadingForm.Hide()
            Else
                MyCurrentProgressLoadingForm.Close()
                MyCurrentProgressLoadingForm.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' liefert eine Liste mit einem Datensatz je gefundener Sperrinformation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFileLockInfos() As List(Of FileLockInfoResult)
        ' Lock file format: one line per holder, "data file path;computer;user", written by
        ' WriteFileLockInfo in Windows-1252. A missing or empty lock file yields an empty list.
        Dim ReturnValue As New List(Of FileLockInfoResult)
        Dim bolGo As Boolean = True

        If Not File.Exists(MyDataSetFileNames.LockFullFileName) Then
            bolGo = False
        Else
            Dim fInfo As New FileInfo(MyDataSetFileNames.LockFullFileName)
            If fInfo.Length = 0 Then bolGo = False
        End If

        If bolGo Then
            Dim enc As Encoding = Encoding.GetEncoding(1252) 'ANSI-Windows-Codepage (deutsch)
            Dim sr As StreamReader = Nothing
            Try
                sr = New StreamReader(MyDataSetFileNames.LockFullFileName, enc)
                While Not sr.EndOfStream
                    Dim splitArray() As String = sr.ReadLine.Split(Convert.ToChar(";"))
                    Dim inf As New FileLockInfoResult
                    ' Name and extension are compared upper-cased, the folder is not, so while the
                    ' current file is Base.xml an entry for "Base.xml" matches but one for
                    ' "Base.zip" does not.
                    Dim split As SplitFileNameResult = SplitFileName(MyDataSetFileNames.DataSetFullFileName.ToUpper)
                    Dim splitLock As SplitFileNameResult = SplitFileName(splitArray(0).ToUpper)
                    If splitLock.FileName = split.FileName AndAlso
                       splitLock.Extension = split.Extension Then
                        'neue Version: der Dateinamen wird auch geprüft, nicht nur der Lock-Dateiname aus Ini
                        inf.LockedFileName = splitArray(0)
                        inf.ComputerName = splitArray(1)
                        inf.WindowsUserName = splitArray(2)
                        ReturnValue.Add(inf)
                    End If
                End While
                sr.Close()
                sr.Dispose()
            Catch ex As Exception
                If sr IsNot Nothing Then
                    sr.Close()
                    sr.Dispose()
                End If
                Throw ex
            End Try
        End If

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Rewrites the lock file without this computer's and user's lines for this data file name. The
    ''' name is compared without extension, so lines for both the .xml and the .zip form are
    ''' removed; lines of others are kept, with exact duplicates written once.
    ''' </summary>
    Private Sub Unlock()
        Dim bolGo As Boolean = True

        If Not File.Exists(MyDataSetFileNames.LockFullFileName) Then
            bolGo = False
        Else
            Dim fInfo As New FileInfo(MyDataSetFileNames.LockFullFileName)
            If fInfo.Length = 0 Then bolGo = False
        End If

        If bolGo Then
            Dim lstLock As List(Of String) = New List(Of String)
            Dim enc As Encoding = Encoding.GetEncoding(1252) 'ANSI-Windows-Codepage (deutsch)
            ' Up to three attempts: after the first failure it waits 1 s, after the second 2 s,
            ' and a third failure throws DataBaseCanNotUnlockException with the cause as inner
            ' exception.
            Dim Repeat As Integer = 1
            While True
                Try
                    Using sr As New StreamReader(MyDataSetFileNames.LockFullFileName, enc)
                        While Not sr.EndOfStream
                            Dim LockfileLine As String = sr.ReadLine
                            Dim Fields() As String = LockfileLine.Split(Convert.ToChar(";"))
                            Dim LockfileDataSetFileName As String = SplitFileName(Fields(0)).FileName
                            Dim LockfileComputerName As String = Fields(1)
                            Dim LockfileUserName As String = Fields(2)
                            If LockfileDataSetFileName.ToLower.Trim = MyDataSetFileNames.DataSetFileNameWithoutExtension.ToLower.Trim AndAlso LockfileComputerName = My.Computer.Name AndAlso LockfileUserName = My.User.Name Then
                                'Bisherige Lock-Datei löschen
                            Else
                                'Prüfen, ob alte Datei schon einmal durchgegangen wurde
                                'das kann der Fall sein, weil Backupdatei bereits gesperrt war und aus 
                                'den bestehenden Normaldaten übertragen wurde
                                Dim AltDatenSchonEingetragen As Boolean = False
                                For Each strAltDaten As String In lstLock
                                    If strAltDaten = LockfileLine Then
                                        AltDatenSchonEingetragen = True
                                    End If
                                Next
                                If Not AltDatenSchonEingetragen Then
                                    lstLock.Add(LockfileLine)
                                End If
                            End If
                        End While
                        sr.Close()
                    End Using
                    ' The file is rewritten only after the reader has closed it; if every line was
                    ' ours, the file is left empty, not deleted.
                    Using sw As New StreamWriter(MyDataSetFileNames.LockFullFileName, False, enc)
                        For Each Alteinträge As String In lstLock
                            sw.WriteLine(Alteinträge)
                        Next
                        sw.Close()
                        lstLock.Clear()
                    End Using
                Catch exc As Exception
                    If Repeat < 3 Then
                        System.Threading.Thread.Sleep(1000 * Repeat)
                        Repeat += 1
                    Else
                        Throw New DataBaseCanNotUnlockException("Datenbank-Sperrinformation konnte nicht gelöscht werden." & vbNewLine & exc.Message, exc)
                    End If
                    Continue While
                End Try
                Exit While
            End While
        End If

    End Sub
    ''' <summary>
    ''' Aufwerfen NUR bei gesicherten Daten, also als Botschaft an den Programmierer!
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UnlockAll()
        ' Deletes the whole lock file, removing every holder's lines, not only ours.
        If File.Exists(MyDataSetFileNames.LockFullFileName) Then
            File.Delete(MyDataSetFileNames.LockFullFileName)
        End If
    End Sub
    ''' <summary>
    ''' Entsperrt alle Dateien, die in dieser Anwendung vom selben Benutzer geöffnet sind
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UnlockUsersSubFiles()
        ' Removes lines of the current Windows user whose data file name, without extension,
        ' differs from this one; this user's line for this file and all lines of other users stay.
        ' Example: lines for "Base" and "Base_old" by this user leave only "Base".
        Dim bolGo As Boolean = True

        If Not File.Exists(MyDataSetFileNames.LockFullFileName) Then
            bolGo = False
        Else
            Dim fInfo As New FileInfo(MyDataSetFileNames.LockFullFileName)
            If fInfo.Length = 0 Then bolGo = False
        End If

        If bolGo Then
            Dim lstLock As List(Of String) = New List(Of String)
            Dim enc As Encoding = Encoding.GetEncoding(1252) 'ANSI-Windows-Codepage (deutsch)
            Dim sr As StreamReader = Nothing
            Dim sw As StreamWriter = Nothing
            Try
                sr = New StreamReader(MyDataSetFileNames.LockFullFileName, enc)
                While Not sr.EndOfStream
                    Dim strLockText As String = sr.ReadLine
                    Dim sLockItems() As String = strLockText.Split(Convert.ToChar(";"))
                    Dim bolGoRead As Boolean = True
                    ' Only the user field is compared, not the computer name, so this user's lines
                    ' from other computers are removed as well.
                    If sLockItems(2) = My.User.Name Then
                        If SplitFileName(sLockItems(0)).FileName.ToLower.Trim <> MyDataSetFileNames.DataSetFileNameWithoutExtension.ToLower.Trim Then
                            bolGoRead = False
                        End If
                    End If
                    If bolGoRead Then
                        lstLock.Add(strLockText)
                    End If
                End While
                sr.Close()
                sr.Dispose()
                sw = New StreamWriter(MyDataSetFileNames.LockFullFileName, False, enc)
                For Each Alteinträge As String In lstLock
                    sw.WriteLine(Alteinträge)
                Next
                sw.Close()
                sw.Dispose()
                lstLock.Clear()

            Catch exc As Exception
                If sr IsNot Nothing Then
                    sr.Close()
                    sr.Dispose()
                End If
                If sw IsNot Nothing Then
                    sw.Close()
                    sw.Dispose()
                End If
                Throw New DataBaseCanNotUnlockException("Datenbank-Sperrinformation konnte nicht gelöscht werden." & vbNewLine & exc.Message)
            End Try
        End If

    End Sub
    Private Sub WriteFileLockInfo()
        ' First drops our old line through Unlock, then reads the remaining lines, deletes the
        ' file and writes it anew with our line appended, so each holder appears once and ours
        ' comes last.
        Dim enc As Encoding = Encoding.GetEncoding(1252) 'ANSI-Windows-Codepage (deutsch)
        Dim sw As StreamWriter = Nothing
        Dim sr As StreamReader = Nothing
        Dim lstLock As List(Of String) = New List(Of String)

        Call Unlock()

        Try
            If File.Exists(MyDataSetFileNames.LockFullFileName) Then
                Dim fInfo As New FileInfo(MyDataSetFileNames.LockFullFileName)
                If fInfo.Length > 0 Then
                    sr = New StreamReader(MyDataSetFileNames.LockFullFileName, enc)
                    While Not sr.EndOfStream
                        Dim LockfileLine As String = sr.ReadLine
                        lstLock.Add(LockfileLine)
                    End While
                    sr.Close()
                    sr.Dispose()
                End If
                File.Delete(MyDataSetFileNames.LockFullFileName)
            End If
            ' Stores the full path including .xml or .zip and the trimmed computer and user names,
            ' separated by ";" as GetFileLockInfos expects.
            lstLock.Add(MyDataSetFileNames.DataSetFullFileName & ";" & My.Computer.Name.Trim & ";" & My.User.Name.Trim)
            sw = New StreamWriter(MyDataSetFileNames.LockFullFileName, False, enc)
            For Each Alteinträge As String In lstLock
                sw.WriteLine(Alteinträge)
            Next
            sw.Close()
            sw.Dispose()
        Catch exc As Exception
            If sr IsNot Nothing Then
                sr.Close()
                sr.Dispose()
            End If
            If sw IsNot Nothing Then
                sw.Close()
                sw.Dispose()
            End If
            Throw exc
        End Try
    End Sub

    ''' <summary>
    ''' Setzt das Flag für erfolgreiches Laden, Alle Daten werden in die DB gespeichert, das Dataset wird neu geschrieben.
    ''' Parameter gibt an, ob es sich um einen EMERGENCY-Save handelt
    ''' Falls ja, wird beim Speichervorgang KEINE erneute Lock-Prüfung gemacht
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save(EmergencySave As Boolean)
        ' The result of SaveInternal is discarded here; a failed write shows only through
        ' DataSetSaveFailed.
        SaveInternal(EmergencySave)
    End Sub

    ''' <summary>
    ''' Saves and also returns if data was written successfully.
    ''' </summary>
    ''' <param name="EmergencySave"></param>
    ''' <returns></returns>
    Protected Friend Function SaveInternal(EmergencySave As Boolean) As Boolean
        ' Read-only or deleted managers throw; one that was neither loaded nor created, or has no
        ' DataSet, returns False without writing or raising an event.
        Dim SavingWasSuccessFul As Boolean = True
        If IsReadonly Then
            Throw New DataBaseIsReadOnlyException("Datenbank gesperrt")
        End If
        If IsDeleted Then
            Throw New DataBaseIsDeletedException("Zugrundeliegendes Dataset wurde bereits gelöscht!")
        End If
        If Not MyDatabaseCreated AndAlso Not MyLoadedSuccessfully Then
            SavingWasSuccessFul = False
        End If
        If MyDataSetToFill Is Nothing Then
            SavingWasSuccessFul = False
        End If
        If SavingWasSuccessFul Then
            ' The before-save backup copies the old file before the format switch below deletes
            ' it.
            If Not String.IsNullOrEmpty(AutoBackupBeforeSaveFileName) Then
                AutoBackUp(AutoBackupBeforeSaveFileName)
            End If
            ' With UseZipCompression an existing .xml file is deleted and the name becomes its zip
            ' form; with only ConsiderZipCompression an existing .zip file is deleted and the name
            ' becomes the .xml form. In both cases the loop below writes the new file.
            If UseZipCompression AndAlso MyDataSetFileNames.DataSetFullFileName.ToLower.EndsWith(".xml") Then
                If File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
                    File.Delete(MyDataSetFileNames.DataSetFullFileName)
                End If
                MyDataSetFileNames.DataSetFullFileName =
                    FileOrZipHelper.GetZipFilename(MyDataSetFileNames.DataSetFullFileName)
            ElseIf Not UseZipCompression And ConsiderZipCompression AndAlso MyDataSetFileNames.DataSetFullFileName.ToLower.EndsWith(".zip") Then
                If File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
                    File.Delete(MyDataSetFileNames.DataSetFullFileName)
                End If
                MyDataSetFileNames.DataSetFullFileName = FileOrZipHelper.GetUnzipFilename(MyDataSetFileNames.DataSetFullFileName, "XML")
            End If
            Try
                ' In this method EmergencySave only decides whether the saving progress form is
                ' shown.
                If Not EmergencySave Then
                    Call ShowSaveProgressForm()
                End If
                Dim SaveSuccessful As Boolean = False
                ' Each attempt deletes the old file, writes a full new one and checks it; a file
                ' failing the check is deleted before the next attempt, so after three failures no
                ' data file remains.
                Dim MaxTries As Integer = 3
                'speichern der XML-Datei: dabei UTF8-Codierung verwenden!!!
                Dim data As Byte() = Encoding.GetEncoding(1252).GetBytes("<?xml version=""1.0"" standalone=""yes""?>" & vbNewLine)

                For iTry As Integer = 1 To MaxTries
                    If File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
                        File.Delete(MyDataSetFileNames.DataSetFullFileName)
                    End If
                    Dim fo As FileOptions = If(UseWriteThrough, FileOptions.WriteThrough, FileOptions.None)
                    ' FileShare.None keeps other processes out of the file during the write;
                    ' Flush(True) pushes the data to disk before the check reads it back.
                    Using fs As New FileStream(MyDataSetFileNames.DataSetFullFileName, FileMode.Create, FileAccess.Write, FileShare.None, 8192, fo)
                        If UseZipCompression Then
                            ' In zip mode the declaration and the XML go into one entry named
                            ' after DataSetFileName; otherwise they go straight into the file.
                            Using s As Stream = ZipUnzip.CreateZipOutputStream(fs, MyDataSetFileNames.DataSetFileName, False)
                                s.Write(data, 0, data.Length)
                                ' IgnoreSchema writes only the data, without an inline schema.
                                MyDataSetToFill.WriteXml(s, XmlWriteMode.IgnoreSchema)
                            End Using
                        Else
                            fs.Write(data, 0, data.Length)
                            MyDataSetToFill.WriteXml(fs, XmlWriteMode.IgnoreSchema)
                        End If
                        fs.Flush(True)
                    End Using
                    ' GetDataSetXMLWriteStatus reopens the written file; an exception there leaves
                    ' the loop and is rethrown by the Catch below after the progress form is
                    ' closed.
                    If Not GetDataSetXMLWriteStatus(MyDataSetFileNames.DataSetFullFileName, MyDataSetName) Then
                        If File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
                            File.Delete(MyDataSetFileNames.DataSetFullFileName)
                        End If
                    Else
                        SaveSuccessful = True
                        Exit For
                    End If
                Next

                If Not SaveSuccessful Then
                    ' Raised once, after all attempts failed; the method then still returns
                    ' normally with False.
                    RaiseEvent DataSetSaveFailed("Das Dataset konnte nicht in die Datei " & MyDataSetFileNames.DataSetFullFileName & " geschrieben werden." & vbNewLine &
                                                 "Ingesamt sind " & MaxTries.ToString & " Versuche gescheitert!")
                End If

                Call CloseSavingProgressForm()
                ' True when one attempt passed the closing-tag check.
                Return SaveSuccessful
            Catch ex As Exception
                Call CloseSavingProgressForm()
                Throw ex
            End Try


        End If

    End Function

    ''' <summary>
    ''' Same pattern as ShowLoadProgressForm, using the saving state and the external saving form
    ''' when one is set.
    ''' </summary>
    Private Sub ShowSaveProgressForm()
        If MyEnableProgressForms Then
            If MyExternalProgressSavingForm IsNot Nothing Then
                MyCurrentProgressSavingForm = MyExternalProgressSavingForm
            Else
                MyCurrentProgressSavingForm = New Dekodi.GUI.WinControls.DefaultLoadingOrSavingProgressForm.DefaultLoadingOrSavingProgressForm(Me.MinimumShowTime, Dekodi.GUI.WinControls.DefaultLoadingOrSavingProgressForm.Enums.ProgressState.Saving)
            End If
            MyCurrentProgressSavingForm.Show()
        End If
    End Sub

    Private Sub CloseSavingProgressForm()
        If MyCurrentProgressSavingForm IsNot Nothing Then
            If MyCurrentProgressSavingForm Is MyExternalProgressSavingForm Then
                ' A form that the caller set through SaveProgressForm is only hidden, so the next
                ' Save can show it again.
                MyCurrentProgressSavingForm.Hide()
            Else
                MyCurrentProgressSavingForm.Close()
                MyCurrentProgressSavingForm.Dispose()
            End If
        End If
    End Sub
    Private Function GetDataSetXMLWriteStatus(FileName As String, DataSetName As String) As Boolean
        ' Treats the write as complete when the text ends with the DataSet's closing root tag. For
        ' a plain file the last 100 bytes are read one by one as characters; for a zip the last
        ' line of the unpacked stream is taken. Example: DataSetName "BaseDS" requires the text to
        ' end with "</BaseDS>"; any character after it fails the check.
        Dim WriteStatus As Boolean = False
        Dim fst As System.IO.FileStream = Nothing
        Try
            fst = New System.IO.FileStream(FileName, FileMode.Open)
            ' Files shorter than 100 bytes, zipped or not, count as failed.
            If fst.Length >= 100 Then
                Dim strAllLastChars As String = ""
                If UseZipCompression Then
                    Using s As Stream = ZipUnzip.CreateUnzipInputStream(fst, False)
                        Dim sr As New StreamReader(s)
                        While Not sr.EndOfStream
                            strAllLastChars = sr.ReadLine
                        End While
                    End Using
                Else
                    fst.Seek(-100, SeekOrigin.End)
                    While fst.Position < fst.Length
                        Dim aktByte As Byte = CByte(fst.ReadByte)
                        strAllLastChars &= Convert.ToChar(aktByte)
                    End While
                End If

                Dim XMLClosingTag As String = "</" & DataSetName.Trim & ">"
                If strAllLastChars.EndsWith(XMLClosingTag) Then WriteStatus = True
            End If

            fst.Flush()
            fst.Close()
            fst.Dispose()
        Catch exc As Exception
            If fst IsNot Nothing Then
                fst.Flush()
                fst.Close()
                fst.Dispose()
            End If
            Throw exc
        End Try
        Return WriteStatus
    End Function
    ''' <summary>
    ''' Wird benötigt, um zu kennzeichnen, dass die Daten in einer ERSATZDB erzeugt wurden und sofort gespeichert werden können, auch wenn sie
    ''' NICHT aus der Originaldatei geladen worden sind.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetLoadedSuccesfully()
        ' Lets SaveInternal write a DataSet that was filled without Load or the creator.
        MyLoadedSuccessfully = True
    End Sub
    ''' <summary>
    ''' Löscht das Dataset. Schreibende Änderung kann danach nicht mehr auf die Datenbank übertragen werden.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Delete()
        ' A read-only manager may not delete. Our lock line is removed before the file, and
        ' MyIsDeleted then makes Save throw and Close do nothing.
        If IsReadonly Then
            Throw New DataBaseIsReadOnlyException("")
        End If
        Call Unlock()
        If File.Exists(MyDataSetFileNames.DataSetFullFileName) Then
            File.Delete(MyDataSetFileNames.DataSetFullFileName)
        End If
        MyIsDeleted = True
    End Sub

    Public Sub Close()
        ' A read-only manager wrote no lock line and a deleted one has already removed its line,
        ' so both skip this block; others save unless SkipSaveOnClose is set, remove their lock
        ' line and, if enabled, this user's lines for other data files.
        If Not IsReadonly And Not IsDeleted Then
            If Not SkipSaveOnClose Then
                Me.Save(False)
            End If
            Call Unlock()
            If MyUnlockOtherFilesByUser Then
                Call UnlockUsersSubFiles()
            End If
        End If
    End Sub
    '''<summary>
    '''Dieser Code soll sicherstellen, dass die Prozedur
    '''zum Beenden der Datenbank korrekt implementiert wird.
    '''</summary>
    Private MyDisposedValue As Boolean = False        ' Erkennt überflüssige Aufrufe.

    ' IDisposable wird implementiert.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Unlock runs at most once; the disposing flag does not change what runs, and no save
        ' takes place.
        If Not Me.MyDisposedValue Then
            Call Unlock()
        End If
        Me.MyDisposedValue = True
    End Sub

    ' DIESER CODE WIRD VON VB hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Den Bereinigungscode in der obigen Dispose(disposing)-Überladung einfügen.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Thrown by Load with the data file's full path as message.
    ''' </summary>
    Public Class DatabaseFileNotFoundException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>
    ''' Signals a cancelled dialog; Load and GetDataSetFileNames pass it on without wrapping, so
    ''' callers can tell it from errors.
    ''' </summary>
    Public Class UserAbortedException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class DataBaseCanNotUnlockException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal Message As String, innerException As Exception)
            MyBase.New(Message, innerException)
        End Sub
    End Class
    ''' <summary>
    ''' Thrown by GetVersion when the version text does not parse as a number under the current
    ''' culture.
    ''' </summary>
    Public Class IllegalCountrySettingsException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class DataBaseCanNotLockException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal Message As String, innerException As Exception)
            MyBase.New(Message, innerException)
        End Sub
    End Class
    ''' <summary>
    ''' Carries the computer and user of the first conflicting lock line besides the message.
    ''' </summary>
    Public Class DataBaseIsLockedException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String, ComputerName As String, UserName As String)
            MyBase.New(Message)
            MyComputerName = ComputerName
            MyUserName = UserName
        End Sub
        Private MyComputerName As String
        Private MyUserName As String
        Public ReadOnly Property ComputerName As String
            Get
                Return MyComputerName
            End Get
        End Property
        Public ReadOnly Property UserName As String
            Get
                Return MyUserName
            End Get
        End Property
    End Class
    Public Class DataBaseVersionNotFoundException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>
    ''' Wraps any updater failure, or a version still different after the update, with message and
    ''' stack trace as text.
    ''' </summary>
    Public Class DataBaseUpdateException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
    Public Class DataBaseCreateException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class DataBaseIsReadOnlyException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class DataBaseIsDeletedException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class NoRightsToSetDataPathException
        Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Class

Imports System.Data
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles

Imports oblaDor.Files
Imports System.Security
Imports Microsoft.Win32

''' <summary>
''' Managerklasse für die Datenhaltung
''' </summary>
''' <remarks></remarks>
Partial Public Class xmlDBManager
#Region "Declarations"

    ''' <summary>
    ''' DataSetFullFileName is the current full path in its .xml or .zip form. LockFullFileName is
    ''' a full path too, and DataSetFileName has no folder.
    ''' </summary>
    Private Structure DataSetFileNames
        Dim DataSetFullFileName As String
        Dim DataSetFileName As String
        Dim DataSetFileNameWithoutExtension As String
        Dim LockFullFileName As String
    End Structure

    ''' <summary>
    ''' One parsed line of the lock file: data file, computer, Windows user.
    ''' </summary>
    Private Structure FileLockInfoResult
        Dim LockedFileName As String
        Dim ComputerName As String
        Dim WindowsUserName As String
    End Structure

#End Region
    ''' <summary>
    ''' ausfüllen aller Daten in die Dataset-Übergabe
    ''' </summary>
    ''' <param name="DataSetToFill"></param>
    ''' <remarks></remarks>
    Public Delegate Sub ExternalDBCreate(ByVal DataSetToFill As DataSet)
    ''' <summary>
    ''' Aufruf zur Erzeugung zusätzlicher Datenbank-Informationen in den DB-Tabellen
    ''' </summary>
    ''' <param name="DatasetFileName">Dateiname des Datasets (inkl. Pfadangabe aber ohne Extension)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Delegate Function ExternalDBUpdater(ByVal DatasetFileName As String, CurrentDataBaseVersion As String, RequiredDataBaseVersion As String) As Boolean

End Class

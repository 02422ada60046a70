Namespace Files

    ''' <summary>
    ''' Switches a data file name between its plain and its zip form.
    ''' </summary>
    Public Module FileOrZipHelper

        ''' <summary>
        ''' "D:\Data\App.xml" gives "D:\Data\App.zip".
        ''' </summary>
        Public Function GetZipFilename(FileName As String) As String
            Return GetUnzipFilename(FileName, "zip")
        End Function

        ''' <summary>
        ''' The same name with the given extension: "D:\Data\App.zip" and "XML" give "D:\Data\App.XML".
        ''' </summary>
        Public Function GetUnzipFilename(FileName As String, Extension As String) As String
            Dim split As SplitFileNameResult = SplitFileName(FileName)
            Dim NameLength As Integer = FileName.Length - split.Extension.Length
            If FileName.Substring(0, NameLength).EndsWith(".") Then NameLength -= 1
            Return FileName.Substring(0, NameLength) & "." & Extension
        End Function

    End Module

End Namespace

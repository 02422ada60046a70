Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Namespace Files

    ''' <summary>
    ''' Streams that write or read a zip archive holding one entry.
    ''' </summary>
    Public Module ZipUnzip

        ''' <summary>
        ''' Writes one entry named EntryName into BaseStream; disposing the result completes
        ''' the archive, and closes BaseStream too when CloseBaseStream is set.
        ''' </summary>
        Public Function CreateZipOutputStream(BaseStream As Stream, EntryName As String, CloseBaseStream As Boolean) As Stream
            Dim zipStream As New ZipOutputStream(BaseStream)
            zipStream.IsStreamOwner = CloseBaseStream
            zipStream.PutNextEntry(New ZipEntry(EntryName))
            Return zipStream
        End Function

        ''' <summary>
        ''' Reads the first entry of the archive in BaseStream.
        ''' </summary>
        Public Function CreateUnzipInputStream(BaseStream As Stream, CloseBaseStream As Boolean) As Stream
            Dim unzipStream As New ZipInputStream(BaseStream)
            unzipStream.IsStreamOwner = CloseBaseStream
            unzipStream.GetNextEntry()
            Return unzipStream
        End Function

    End Module

End Namespace

Namespace Files

    ''' <summary>
    ''' A file name taken apart: Path without the last separator, FileName without its
    ''' extension, Extension without the dot. Each part is "" when missing.
    ''' </summary>
    Public Structure SplitFileNameResult
        Dim Path As String
        Dim FileName As String
        Dim Extension As String
    End Structure

    Public Module FileNameSplitter

        ''' <summary>
        ''' "D:\Data\App.xml" gives "D:\Data", "App", "xml"; "App.xml" gives "", "App", "xml".
        ''' Both "\" and "/" count as separators.
        ''' </summary>
        Public Function SplitFileName(FileName As String) As SplitFileNameResult
            Dim ReturnValue As New SplitFileNameResult
            Dim LastSeparator As Integer = FileName.LastIndexOfAny(New Char() {"\"c, "/"c})
            Dim NameAndExtension As String = FileName.Substring(LastSeparator + 1)
            Dim LastDot As Integer = NameAndExtension.LastIndexOf("."c)

            ReturnValue.Path = If(LastSeparator < 0, "", FileName.Substring(0, LastSeparator))
            If LastDot < 0 Then
                ReturnValue.FileName = NameAndExtension
                ReturnValue.Extension = ""
            Else
                ReturnValue.FileName = NameAndExtension.Substring(0, LastDot)
                ReturnValue.Extension = NameAndExtension.Substring(LastDot + 1)
            End If
            Return ReturnValue
        End Function

    End Module

End Namespace

''' <summary>
''' Unpacks a ZIP archive held in memory, such as the encoder package that AACEncoding reads from
''' aacpcnvt.dat.
''' </summary>
Public Class ZIPExtraction

    ' Extracts every entry of the ZIP held in the bytes into the folder, overwriting existing files.
    Public Shared Sub ExtractZIPFiles( _
        ByVal a_arrbyteZIPData() As Byte, _
        ByVal a_strFolderPath As String)

        Using l_objArchive As New IO.Compression.ZipArchive(New IO.MemoryStream(a_arrbyteZIPData))
            For Each l_objEntry As IO.Compression.ZipArchiveEntry In l_objArchive.Entries
                Dim l_strPath As String = IO.Path.Combine(a_strFolderPath, l_objEntry.FullName)
                If l_objEntry.Name = String.Empty Then
                    ' a folder entry.
                    IO.Directory.CreateDirectory(l_strPath)
                Else
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(l_strPath))
                    Using l_objInput As IO.Stream = l_objEntry.Open(), _
                        l_objOutput As New IO.FileStream(l_strPath, IO.FileMode.Create)
                        l_objInput.CopyTo(l_objOutput)
                    End Using
                End If
            Next
        End Using

    End Sub

End Class

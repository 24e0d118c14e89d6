''' <summary>
''' Builds a DM package in three parts: a text header naming the content type, the raw media bytes,
''' and a closing boundary line.
''' </summary>
Public Class DMCreation

    ' Gets the boundary needed for DRM (media like mp3, aac etc) file. Returns the constructed string as starting header.
    Private Shared Function GetDRMHeader( _
        ByVal a_strContentType As String) As String

        ' With "MP3" the result is four lines: the boundary line, "Content-Type: audio/mpeg",
        ' "Content-Transfer-Encoding: binary", then an empty line that separates the headers from
        ' the binary data.
        Dim l_strBuilder As New System.Text.StringBuilder
        l_strBuilder.Append("--mime_content_boundary" & Environment.NewLine)
        l_strBuilder.Append("Content-Type: " & a_strContentType)
        l_strBuilder.Append(Environment.NewLine)
        l_strBuilder.Append("Content-Transfer-Encoding: binary" & Environment.NewLine)
        l_strBuilder.Append(Environment.NewLine)

        Return l_strBuilder.ToString()
    End Function

    ' Gets the footer needed for DRM (media like mp3, aac etc) file. Returns the constructed string as footer.
    Private Shared Function GetDRMFooter() As String
        ' Starts with a newline so the closing boundary sits on its own line after the binary
        ' data.
        Return Environment.NewLine & "--mime_content_boundary--"
    End Function

    ' Creates the .dm file (and return its path) given the media file path (mp3, aac etc) and file type ("MP3", "AAC+").
    Public Shared Function CreateDMFile( _
        ByVal a_strMediaFilePath As String, _
        ByVal a_strFileType As String) As String

        ' GetTempFileName creates a zero-byte file. Deleting it keeps only the unique name for the
        ' writer below.
        Dim l_strDMFileOutput As String = System.IO.Path.GetTempFileName()
        System.IO.File.Delete(l_strDMFileOutput)

        Dim l_objWritingStream As System.IO.StreamWriter = Nothing
        Dim l_objReadingStream As System.IO.FileStream = Nothing
        Try
            l_objReadingStream = _
                New System.IO.FileInfo(a_strMediaFilePath).OpenRead()

            ' The whole media file is held in memory, and CInt limits it to the Integer range. An
            ' empty file gives an empty array, with upper bound -1.
            Dim l_arrbyteDMData(CInt(l_objReadingStream.Length - 1)) As Byte

            l_objReadingStream.Read(l_arrbyteDMData, 0, _
                CInt(l_objReadingStream.Length))

            l_objReadingStream.Close()
            l_objReadingStream = Nothing

            l_objWritingStream = _
                New System.IO.StreamWriter(l_strDMFileOutput, False)

            ' Any other type string writes no header, so the output holds only the media bytes and
            ' the footer.
            Select Case a_strFileType
                Case "MP3"
                    l_objWritingStream.Write(GetDRMHeader("audio/mpeg"))
                Case "AAC+"
                    l_objWritingStream.Write(GetDRMHeader("audio/mp4"))
                Case Else
                    ' do nothing.
            End Select
            ' The writer must be closed here so the header is flushed before the binary append.
            ' StreamWriter uses UTF-8 without a byte order mark by default, so the ASCII header
            ' goes to disk unchanged.
            l_objWritingStream.Close()

            ' The media bytes go through a FileStream, not the StreamWriter, so they are written
            ' as-is and not encoded as characters.
            Dim l_objWritingStream2 As System.IO.FileStream = New System.IO.FileStream( _
                l_strDMFileOutput, System.IO.FileMode.Append)
            l_objWritingStream2.Write(l_arrbyteDMData, 0, l_arrbyteDMData.Length)
            l_objWritingStream2.Close()


            ' True opens in append mode, keeping the header and media already written.
            l_objWritingStream = New System.IO.StreamWriter(l_strDMFileOutput, True)
            l_objWritingStream.Write(GetDRMFooter())
            l_objWritingStream.Close()
            l_objWritingStream = Nothing
        Catch ex As Exception
            Throw ex
        Finally
            If l_objWritingStream IsNot Nothing Then
                l_objWritingStream.Close()
            End If

            If l_objReadingStream IsNot Nothing Then
                l_objReadingStream.Close()
            End If
        End Try

        ' The caller owns this temporary file and must delete it.
        Return l_strDMFileOutput

    End Function

    ' Creates the .dm file from the media file given the file path and file type ("MP3", "AAC+")
    ' and proceed to get its Guid, immediately upload it and delete.
    Public Shared Function UploadDMFile( _
        ByVal a_strMediaFilePath As String, _
        ByVal a_strFileType As String) As String


        Dim l_strDMFileOutput As String = CreateDMFile(a_strMediaFilePath, a_strFileType)

        Dim l_strResultGuid As String = String.Empty

        Dim l_objReadingStream As System.IO.FileStream = Nothing
        Try
            l_objReadingStream = _
                New System.IO.FileInfo(l_strDMFileOutput).OpenRead()

            Dim l_arrbyteDMData(CInt(l_objReadingStream.Length - 1)) As Byte

            l_objReadingStream.Read(l_arrbyteDMData, 0, _
                CInt(l_objReadingStream.Length))

            l_objReadingStream.Close()
            l_objReadingStream = Nothing

            Dim l_objDMCreationDB As New dbsMediaAudioCutter.dbDMService
            ' Sends the whole package in one request and returns the identifier the service gives
            ' back.
            l_strResultGuid = l_objDMCreationDB.AddDMUpload(l_arrbyteDMData)

        Catch ex As Net.WebException
            ' Every WebException, including HTTP errors returned by the server, is reported with
            ' this one connectivity message.
            Throw New Exception("Please connect to the internet to use DRM-MP3 uploading function.")
        Catch ex As Exception
            Throw ex
        Finally
            If l_objReadingStream IsNot Nothing Then
                l_objReadingStream.Close()
            End If

            ' The package is deleted whether or not the upload went through. A failed delete is
            ' ignored so that a cleanup error never hides an identifier already returned by the
            ' service.
            Try
                System.IO.File.Delete(l_strDMFileOutput)
            Catch ex As Exception
                ' do nothing.
            End Try
        End Try


        Return l_strResultGuid
    End Function


    ''' <summary>
    ''' Asks the service how many minutes an upload stays valid. Network failures are reported the
    ''' same way as for uploads.
    ''' </summary>
    Public Shared Function GetExpireTimeInMinute() As Integer
        Try
            Dim l_objDMCreationDB As New dbsMediaAudioCutter.dbDMService
            Return l_objDMCreationDB.GetExpireTimeInMinute()

        Catch ex As Net.WebException
            Throw New Exception("Please connect to the internet to use DRM-MP3 uploading function.")
        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class

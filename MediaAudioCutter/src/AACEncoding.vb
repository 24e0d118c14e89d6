Public Class AACEncoding

    ' top-level method to encode wav file to aac+. given the wav file (16bit pcm, 44.1khz, stereo),
    ' the bitrate (24, 32, 48, 64, 96) and the file path it should output to.
    Public Shared Sub EncodeWAVToAACPlus( _
        ByVal a_strWavFileInput As String, _
        ByVal a_intBitRate As Integer, _
        ByVal a_strAACPlusFileOutput As String)


        ' extract the aac+ compresser and the config file.
        Dim l_strConfigFilePath As String = IO.Path.Combine( _
            IO.Path.GetDirectoryName( _
            System.Windows.Forms.Application.ExecutablePath), _
            "aacpcnvt.dat")

        ' Created next to the executable and deleted at the end, so the program folder must be
        ' writable.
        Dim l_strTempDirPath As String = IO.Path.Combine( _
            IO.Path.GetDirectoryName( _
            System.Windows.Forms.Application.ExecutablePath), _
            "AacCnvt")

        If Not IO.Directory.Exists(l_strTempDirPath) Then
            IO.Directory.CreateDirectory(l_strTempDirPath)
        End If

        ' The config file holds Base64 text of a ZIP archive, which is extracted again into
        ' AacCnvt on every call.
        Dim l_objReader As New IO.StreamReader(l_strConfigFilePath)
        Dim l_strBase64 As String = l_objReader.ReadToEnd()
        l_objReader.Close()

        ZIPExtraction.ExtractZIPFiles( _
            System.Convert.FromBase64String(l_strBase64), _
            l_strTempDirPath)

        ' now encode it. however, there's a bug in it... it can only accept wav file without surrounding "".
        ' therefore, rename it
        Dim l_strWavFileTempOutput As String = System.IO.Path.GetTempFileName()

        ' The arguments are joined with spaces and not quoted, so the input is copied to a
        ' temporary name ending in ".wav" rather than passed by its own path.
        Dim l_strWavFilePathTransform As String = System.IO.Path.GetTempFileName()
        System.IO.File.Delete(l_strWavFilePathTransform)
        l_strWavFilePathTransform &= ".wav"
        System.IO.File.Copy(a_strWavFileInput, l_strWavFilePathTransform, True)

        Dim l_objProcess As New System.Diagnostics.Process()
        With l_objProcess.StartInfo
            .FileName = System.IO.Path.Combine(l_strTempDirPath, "enhAacPlusEnc.exe")
            ' With bitrate 48 the command line reads "<temp>.wav <temp output> 48 s".
            .Arguments = l_strWavFilePathTransform & " " & _
                l_strWavFileTempOutput & " " & _
                a_intBitRate & " " & _
                "s"
            .WindowStyle = ProcessWindowStyle.Hidden
        End With
        l_objProcess.Start()
        ' Blocks the calling thread until the encoder exits.
        l_objProcess.WaitForExit()
        l_objProcess.Close()

        Try
            System.IO.File.Delete(l_strWavFilePathTransform)
        Catch ex As Exception

        End Try

        ' Overwrites any existing file at the output path.
        System.IO.File.Copy(l_strWavFileTempOutput, a_strAACPlusFileOutput, True)

        Try
            System.IO.File.Delete(l_strWavFileTempOutput)
        Catch ex As Exception

        End Try

        ' finally, delete the AacCnvt directory.
        Try
            If System.IO.Directory.Exists(l_strTempDirPath) Then
                System.IO.Directory.Delete(l_strTempDirPath, True)
            End If
        Catch ex As Exception

        End Try

    End Sub


End Class

' Stands in for the external AAC+ encoder enhAacPlusEnc.exe that MediaAudioCutter's AACEncoding
' runs: takes "<input.wav> <output> <bitrate> s" and has Debian's ffmpeg write stereo AAC (ADTS)
' at <bitrate> kbit/s.
Module Program
    Function Main(args As String()) As Integer
        Dim bitrate As Integer
        If args.Length <> 4 OrElse Not Integer.TryParse(args(2), bitrate) OrElse bitrate <= 0 OrElse args(3) <> "s" Then
            Console.Error.WriteLine("usage: enhAacPlusEnc <input.wav> <output> <bitrate kbit/s> s")
            Return 2
        End If
        Dim info As New Diagnostics.ProcessStartInfo("ffmpeg",
            String.Format("-nostdin -v error -y -i ""{0}"" -c:a aac -ac 2 -b:a {2}k -f adts ""{1}""", args(0), args(1), bitrate))
        info.UseShellExecute = False
        Try
            Using ffmpeg = Diagnostics.Process.Start(info)
                ffmpeg.WaitForExit()
                If ffmpeg.ExitCode = 0 Then Return 0
                Console.Error.WriteLine("enhAacPlusEnc: ffmpeg failed with exit code " & ffmpeg.ExitCode)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("enhAacPlusEnc: cannot run ffmpeg: " & ex.Message)
        End Try
        Return 1
    End Function
End Module

''' <summary>
''' Encodes a generated tone with AACEncoding.EncodeWAVToAACPlus at bitrate 48 and checks the
''' output: it must exceed 1000 bytes, open with the ADTS 12-bit sync word, and leave no AacCnvt
''' folder beside the executable. Both temporary files are deleted in Finally.
''' </summary>
Public Class AACEncodingTests
    Private Shared ReadOnly ExeDir As String = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)

    ' Writes one second of a 440 Hz tone as 16-bit 44.1 kHz stereo PCM WAV.
    Private Shared Function MakeWav() As String
        Dim wav As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
        Const frames As Integer = 44100
        Using w As New BinaryWriter(File.Create(wav))
            ' The RIFF size is 36 + data. That is 4 bytes of "WAVE", a 24-byte fmt chunk and the
            ' 8-byte data header, plus 44100 frames × 4 bytes = 176400.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + frames * 4) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(2)) : w.Write(44100) : w.Write(44100 * 4)
            w.Write(CShort(4)) : w.Write(CShort(16)) : w.Write("data".ToCharArray()) : w.Write(frames * 4)
            For i As Integer = 0 To frames - 1
                Dim s As Short = CShort(8000 * Math.Sin(2 * Math.PI * 440 * i / 44100))
                w.Write(s) : w.Write(s)
            Next
        End Using
        Return wav
    End Function

    <Fact>
    Public Sub EncodesWavToAdtsAacAndRemovesTheEncoderFolder()
        Dim wav As String = MakeWav()
        Dim aac As String = Path.ChangeExtension(wav, ".aac")
        Try
            MediaAudioCutter.AACEncoding.EncodeWAVToAACPlus(wav, 48, aac)
            Dim bytes As Byte() = File.ReadAllBytes(aac)
            Assert.True(bytes.Length > 1000, "output has " & bytes.Length & " bytes")
            ' For example, the bytes FF F1 give (0xFF << 4) Or 0xF = 0xFFF.
            Assert.Equal(&HFFF, (CInt(bytes(0)) << 4) Or (bytes(1) >> 4))
            Assert.False(Directory.Exists(Path.Combine(ExeDir, "AacCnvt")))
        Finally
            File.Delete(wav) : File.Delete(aac)
        End Try
    End Sub
End Class

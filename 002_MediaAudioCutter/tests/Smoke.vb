Public Class Smoke
    <Fact>
    Public Sub Works()
        Dim f As New MediaAudioCutter.frmID3Input()
        Assert.Equal("", f.id3Title)
    End Sub
End Class

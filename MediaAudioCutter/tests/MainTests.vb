''' <summary>
''' What the program does, through frmMain and its dialogs. Message boxes that appear are read
''' and closed by a timer, which runs inside their modal loop.
''' </summary>
Public Class MainTests

    ' Runs the action and returns "caption: text" of every new form it shows, closing each.
    Private Shared Function Shown(ByVal a_objAction As Action) As List(Of String)
        Dim l_colShown As New List(Of String)
        ' A snapshot of the forms already open. Only forms that appear afterwards are recorded and
        ' closed, so the window under test stays open.
        Dim l_colBefore As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        ' A Windows Forms timer ticks through the UI thread's message loop. It therefore keeps
        ' firing while a modal box blocks a_objAction, checking every 200 ms.
        Using l_objTimer As New Timer With {.Interval = 200}
            AddHandler l_objTimer.Tick, Sub()
                                            For Each l_frm As Form In Application.OpenForms.Cast(Of Form)().Except(l_colBefore).ToList()
                                                ' Reads the private field by reflection. When a form
                                                ' has no such field, only "caption: " is recorded.
                                                Dim l_fldText As FieldInfo = l_frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                                l_colShown.Add(l_frm.Text & ": " & If(l_fldText Is Nothing, "", CStr(l_fldText.GetValue(l_frm))))
                                                ' Closing the form ends its modal loop, so
                                                ' a_objAction can carry on and return.
                                                l_frm.Close()
                                            Next
                                        End Sub
            l_objTimer.Start()
            ' The action runs on this thread, so the list is complete when it returns. Leaving the
            ' Using block disposes the timer, which stops later ticks.
            a_objAction()
        End Using
        Return l_colShown
    End Function

    ' Shows the form as a dialog, as the program does, and runs the action inside it.
    Private Shared Sub InDialog(ByVal a_frm As Form, ByVal a_objAction As Action)
        Using l_objTimer As New Timer With {.Interval = 100}
            AddHandler l_objTimer.Tick, Sub()
                                            ' Stopped first, so the action runs once even though
                                            ' the dialog's loop keeps the timer ticking.
                                            l_objTimer.Stop()
                                            Try
                                                a_objAction()
                                            Finally
                                                ' Closed in Finally, so ShowDialog returns even when
                                                ' the action throws.
                                                a_frm.Close()
                                            End Try
                                        End Sub
            l_objTimer.Start()
            ' Blocks until the form closes. The tick 100 ms later runs inside this modal loop.
            a_frm.ShowDialog()
        End Using
    End Sub

    Private Shared Function Temp(ByVal a_strExtension As String, ByVal a_arrbyteData As Byte()) As String
        ' A GUID in "N" format gives 32 hex digits, so names don't collide. The extension alone
        ' decides how frmMain.GetMediaType classifies the file.
        Dim l_strPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & a_strExtension)
        File.WriteAllBytes(l_strPath, a_arrbyteData)
        Return l_strPath
    End Function

    ''' <summary>
    ''' 400 bytes counting 0..255 and then 0..143. It is not real audio, just content whose survival
    ''' the tests check byte for byte.
    ''' </summary>
    Private Shared ReadOnly Audio As Byte() = Enumerable.Range(0, 400).Select(Function(i) CByte(i Mod 256)).ToArray()

    ' A main window with an MP3 open and the media information confirmed.
    Private Shared Function MainWithMP3(ByVal a_strMP3 As String) As frmMain
        Dim l_frmMain As New frmMain
        l_frmMain.txtMediaFile.Text = a_strMP3
        ' The form's own m_frmID3Input, the instance CreateTaggedMP3 reads, so the values
        ' confirmed here reach the tag.
        Dim l_frm As frmID3Input = l_frmMain.m_frmID3Input
        InDialog(l_frm, Sub()
                            ' The spaces check that OK trims to "My Title". The ü checks that a
                            ' non-ASCII character comes back from the tag.
                            l_frm.txtTitle.Text = "  My Title "
                            l_frm.txtArtist.Text = "Artist ü"
                            l_frm.cmdOK.PerformClick()
                        End Sub)
        Return l_frmMain
    End Function

    <Fact>
    Public Sub StartOpensTheMainWindowAndRunsUntilItCloses()
        Dim l_objProcess As Process = Process.Start(New ProcessStartInfo("mono", "MediaAudioCutter.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardError = True})
        Try
            ' WaitForExit returns True only if the process ended within 5 s. In that case its
            ' error output goes into the failure message.
            Assert.False(l_objProcess.WaitForExit(5000), "The program ended: " & If(l_objProcess.HasExited, l_objProcess.StandardError.ReadToEnd(), ""))
        Finally
            ' Killed so no window outlives the test.
            If Not l_objProcess.HasExited Then l_objProcess.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub MediaInformationOKKeepsTrimmedValuesAndCancelKeepsTheLast()
        Dim l_frm As New frmID3Input
        InDialog(l_frm, Sub()
                            l_frm.txtTitle.Text = "  Title  " : l_frm.txtArtist.Text = " Artist"
                            l_frm.cmdOK.PerformClick()
                        End Sub)
        ' The second round is cancelled, so the trimmed values from the first OK must remain.
        InDialog(l_frm, Sub()
                            l_frm.txtTitle.Text = "Other" : l_frm.txtArtist.Text = "Other"
                            l_frm.cmdCancel.PerformClick()
                        End Sub)
        Assert.Equal({"Title", "Artist"}, {l_frm.id3Title, l_frm.id3Artist})
    End Sub

    <Fact>
    Public Sub SaveAsMP3WritesTheMediaInformationIntoACopy()
        Dim l_strMP3 As String = Temp(".mp3", Audio)
        Dim l_strOut As String = Temp(".mp3", {})
        MainWithMP3(l_strMP3).SaveAs("MP3", l_strOut)
        Dim l_objTag As New ID3Sync.IO.ID3v2(l_strOut)
        Assert.Equal({"My Title", "Artist ü"}, {l_objTag.Title, l_objTag.Artist})
        ' The opened file is unchanged, which shows the tag was written to a copy.
        Assert.Equal(Audio, File.ReadAllBytes(l_strMP3))
        ' The last 400 bytes of the output equal Audio, so the tag sits ahead of the untouched
        ' audio.
        Assert.Equal(Audio, File.ReadAllBytes(l_strOut).Skip(File.ReadAllBytes(l_strOut).Length - Audio.Length).ToArray())
    End Sub

    <Fact>
    Public Sub SaveAsDMPacksTheMediaBetweenHeaderAndBoundary()
        Dim NL As String = Environment.NewLine
        Dim l_strOut As String = Temp(".dm", {})
        Dim l_frmMain As New frmMain
        l_frmMain.txtMediaFile.Text = Temp(".aac", Audio)
        l_frmMain.SaveAs("DM", l_strOut)
        Dim l_strHeader As String = "--mime_content_boundary" & NL & "Content-Type: audio/mp4" & NL & "Content-Transfer-Encoding: binary" & NL & NL
        ' For an AAC+ file, the media sits unchanged between the header and NL followed by the
        ' closing boundary.
        Dim l_arrbyteExpected As Byte() = Text.Encoding.ASCII.GetBytes(l_strHeader).Concat(Audio).Concat(Text.Encoding.ASCII.GetBytes(NL & "--mime_content_boundary--")).ToArray()
        Assert.Equal(l_arrbyteExpected, File.ReadAllBytes(l_strOut))

        ' An MP3 is tagged before packing, so only the header can be compared exactly.
        MainWithMP3(Temp(".mp3", Audio)).SaveAs("DM", l_strOut)
        Dim l_arrbyteDM As Byte() = File.ReadAllBytes(l_strOut)
        l_strHeader = l_strHeader.Replace("audio/mp4", "audio/mpeg")
        Assert.Equal(l_strHeader, Text.Encoding.ASCII.GetString(l_arrbyteDM, 0, l_strHeader.Length))
        ' The bytes after the header, minus NL and the 25 characters of
        ' "--mime_content_boundary--". With a one-character NL, the media is the total length less
        ' the header less 26.
        Dim l_strMedia As String = Temp(".mp3", l_arrbyteDM.Skip(l_strHeader.Length).Take(l_arrbyteDM.Length - l_strHeader.Length - NL.Length - 25).ToArray())
        Assert.Equal("My Title", New ID3Sync.IO.ID3v2(l_strMedia).Title)
    End Sub

    <Fact>
    Public Sub UploadShowsTheFileIdAndMinutesOfTheTaggedMP3()
        Dim l_strMessage As String = MainWithMP3(Temp(".mp3", Audio)).UploadDRMMP3()
        Dim l_strId As String = Text.RegularExpressions.Regex.Match(l_strMessage, "File ID: (\S+)").Groups(1).Value
        Assert.Contains("valid for 60 minutes", l_strMessage)
        Dim l_arrbyteDM As Byte() = CType(New dbsMediaAudioCutter.dbDMService().GetDMUploadByFileId(l_strId).Tables(0).Rows(0)("dm_data"), Byte())
        ' Decodes as UTF-16 at both byte alignments, so the title is found whether its bytes start
        ' at an even or an odd offset.
        Assert.Contains("My Title", Text.Encoding.Unicode.GetString(l_arrbyteDM.Skip(1).ToArray()) & Text.Encoding.Unicode.GetString(l_arrbyteDM))
    End Sub

    <Fact>
    Public Sub FilesOfTheWrongTypeGetAMessage()
        Dim l_frmMain As New frmMain
        l_frmMain.txtMediaFile.Text = Temp(".mp3", Audio)
        ' An MP3 is open, so AAC+ is refused before any encoding.
        Assert.Equal("Please open a WAV file to save it as AAC+.", Assert.ThrowsAny(Of Exception)(Sub() l_frmMain.SaveAs("AAC+", Temp(".aac", {}))).Message)
        l_frmMain.txtMediaFile.Text = Temp(".wav", Audio)
        Assert.Equal("Please open an MP3 or AAC+ file to save it as DM.", Assert.ThrowsAny(Of Exception)(Sub() l_frmMain.SaveAs("DM", Temp(".dm", {}))).Message)
        ' With a WAV open, upload and MP3 save both fail in CreateTaggedMP3's type check, which
        ' each calls first.
        Assert.Equal("Please open an MP3 file for this function.", Assert.ThrowsAny(Of Exception)(Sub() l_frmMain.UploadDRMMP3()).Message)
        Assert.Equal("Please open an MP3 file for this function.", Assert.ThrowsAny(Of Exception)(Sub() l_frmMain.SaveAs("MP3", Temp(".mp3", {}))).Message)
    End Sub

    <Fact>
    Public Sub RegisterSendsOnlyLongIdsAndShowsTheRefusal()
        Dim l_frm As New frmRegister
        l_frm.Show()
        l_frm.txtRegistrationId.Text = New String("x"c, 36)
        Dim l_colShown As List(Of String) = Shown(Sub() l_frm.cmdRegister.PerformClick())
        Assert.Equal(1, l_colShown.Count)
        Assert.StartsWith("Error while registering Media Audio Cutter: The registration ID is not recognised.", l_colShown(0))

        Dim l_objProxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        ' Every service call now goes to a loopback proxy on port 1, so any request fails to
        ' connect.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:1")
        Try
            For Each l_strId As String In {"", "   ", New String("x"c, 35)}
                l_frm.txtRegistrationId.Text = l_strId
                ' No box at all, not even the connection error, shows that blank, whitespace-only
                ' and 35-character IDs never reach a request.
                Assert.Empty(Shown(Sub() l_frm.cmdRegister.PerformClick()))
            Next
            l_frm.txtRegistrationId.Text = New String("x"c, 36)
            Assert.Equal({"Error: Please connect to the internet for the registration."}, Shown(Sub() l_frm.cmdRegister.PerformClick()))
            ' After the failure the button must be usable again.
            Assert.True(l_frm.cmdRegister.Enabled)
        Finally
            ' Restored so later tests reach the service.
            Net.WebRequest.DefaultWebProxy = l_objProxy
        End Try
    End Sub

    <Fact>
    Public Sub RegistrationLinkGoesToTheBrowser()
        Dim l_strFile As String = Temp(".txt", {})
        ' A script that writes its first argument into l_strFile. The test expects the link's
        ' address to be handed to the command named in BROWSER.
        Dim l_strBrowser As String = Temp(".sh", Text.Encoding.ASCII.GetBytes("#!/bin/sh" & vbLf & "echo ""$1"" > " & l_strFile & vbLf))
        Process.Start("chmod", "+x " & l_strBrowser).WaitForExit()
        Environment.SetEnvironmentVariable("BROWSER", l_strBrowser)
        Dim l_frm As New frmRegister
        ' Calls the private handler as a click on the label's first link would.
        GetType(frmRegister).GetMethod("lnkRegistration_LinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(l_frm, {l_frm.lnkRegistration, New LinkLabelLinkClickedEventArgs(l_frm.lnkRegistration.Links(0))})
        ' The script runs in another process, so the file is polled up to 50 times at 100 ms,
        ' about 5 s.
        For i As Integer = 1 To 50
            If File.ReadAllText(l_strFile) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Trim drops the newline that echo adds.
        Assert.Equal("http://www.vendor.example/mediaaudiocutter/register.htm", File.ReadAllText(l_strFile).Trim())
    End Sub
End Class

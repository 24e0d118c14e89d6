Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The one media information dialog. Its confirmed title and artist are written as the ID3v2
    ''' tag when the file is saved as MP3 or DM or uploaded as DRM-MP3.
    ''' </summary>
    Friend m_frmID3Input As New frmID3Input

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.cboBitrate.SelectedItem = "48"
    End Sub

#End Region

#Region "Class Level Methods"

    Private Sub HandleError(ByVal a_eErr As Exception)
        System.Windows.Forms.MessageBox.Show(a_eErr.Message, "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
    End Sub

    ' Gets the type of the opened media file from its extension: "MP3", "WAV", "AAC+" or "".
    Private Function GetMediaType() As String
        Select Case IO.Path.GetExtension(Me.txtMediaFile.Text).ToLower()
            Case ".mp3"
                Return "MP3"
            Case ".wav"
                Return "WAV"
            Case ".aac"
                Return "AAC+"
            Case Else
                Return String.Empty
        End Select
    End Function

    ' Copies the opened MP3 to a temporary file and writes the media information into its ID3v2
    ' tag, so the opened file is never changed. The caller deletes the copy.
    Private Function CreateTaggedMP3() As String
        If GetMediaType() <> "MP3" Then Throw New Exception("Please open an MP3 file for this function.")

        Dim l_strTempFile As String = IO.Path.GetTempFileName()
        IO.File.Copy(Me.txtMediaFile.Text, l_strTempFile, True)

        Dim l_objTag As New ID3Sync.IO.ID3v2(l_strTempFile)
        l_objTag.Title = m_frmID3Input.id3Title
        l_objTag.Artist = m_frmID3Input.id3Artist
        l_objTag.WriteTag()
        Return l_strTempFile
    End Function

    ' Saves the opened media file as the given type ("MP3", "AAC+" or "DM") to the output path.
    Friend Sub SaveAs(ByVal a_strFileType As String, ByVal a_strOutputPath As String)
        Dim l_strMediaType As String = GetMediaType()
        Dim l_strTempFile As String = String.Empty
        Try
            Select Case a_strFileType
                Case "MP3"
                    l_strTempFile = CreateTaggedMP3()
                    IO.File.Copy(l_strTempFile, a_strOutputPath, True)
                Case "AAC+"
                    If l_strMediaType <> "WAV" Then Throw New Exception("Please open a WAV file to save it as AAC+.")
                    AACEncoding.EncodeWAVToAACPlus(Me.txtMediaFile.Text, CInt(Me.cboBitrate.SelectedItem), a_strOutputPath)
                Case "DM"
                    Dim l_strDMFile As String
                    If l_strMediaType = "AAC+" Then
                        l_strDMFile = DMCreation.CreateDMFile(Me.txtMediaFile.Text, "AAC+")
                    ElseIf l_strMediaType = "MP3" Then
                        l_strTempFile = CreateTaggedMP3()
                        l_strDMFile = DMCreation.CreateDMFile(l_strTempFile, "MP3")
                    Else
                        Throw New Exception("Please open an MP3 or AAC+ file to save it as DM.")
                    End If
                    IO.File.Copy(l_strDMFile, a_strOutputPath, True)
                    IO.File.Delete(l_strDMFile)
            End Select
        Finally
            If l_strTempFile <> String.Empty Then IO.File.Delete(l_strTempFile)
        End Try
    End Sub

    ' Uploads the opened MP3 with the media information as DRM-MP3. Returns the message that
    ' tells the file ID and how long it stays valid.
    Friend Function UploadDRMMP3() As String
        Dim l_strTempFile As String = CreateTaggedMP3()
        Try
            Dim l_strFileId As String = DMCreation.UploadDMFile(l_strTempFile, "MP3")
            Return "The DRM-MP3 file has been uploaded." & Environment.NewLine & Environment.NewLine & _
                "File ID: " & l_strFileId & Environment.NewLine & _
                "It stays valid for " & DMCreation.GetExpireTimeInMinute() & " minutes."
        Finally
            IO.File.Delete(l_strTempFile)
        End Try
    End Function

#End Region

#Region "Event Handlers"

    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpen.Click
        If Me.ofdOpen.ShowDialog(Me) = DialogResult.OK Then
            Me.txtMediaFile.Text = Me.ofdOpen.FileName
        End If
    End Sub

    Private Sub cmdMediaInformation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMediaInformation.Click
        m_frmID3Input.ShowDialog(Me)
    End Sub

    Private Sub cmdSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveAs.Click
        If Me.txtMediaFile.Text = String.Empty Then
            HandleError(New Exception("Please open a media file first."))
            Exit Sub
        End If
        If Me.sfdSave.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

        Me.Cursor = Cursors.WaitCursor
        Try
            ' The filter lists MP3, AAC+ and DM in this order.
            SaveAs(New String() {"MP3", "AAC+", "DM"}(Me.sfdSave.FilterIndex - 1), Me.sfdSave.FileName)
            System.Windows.Forms.MessageBox.Show("The file has been saved as " & Me.sfdSave.FileName & ".", "Save As", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        Catch eErr As Exception
            HandleError(eErr)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub cmdUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpload.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            System.Windows.Forms.MessageBox.Show(UploadDRMMP3(), "DRM-MP3 Upload", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        Catch eErr As Exception
            HandleError(eErr)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        Dim l_frmRegister As New frmRegister
        l_frmRegister.ShowDialog(Me)
        l_frmRegister.Dispose()
    End Sub

#End Region

End Class

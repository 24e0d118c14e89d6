''' <summary>
''' Collects a title and artist, trimmed when OK is pressed, while Cancel closes without changing
''' the stored values. Each activation refills the text boxes from the stored values, so a reopened
''' form shows the last accepted entries. Callers read id3Title and id3Artist after closing.
''' </summary>
Public Class frmID3Input
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both start empty, so the properties return String.Empty until OK is pressed.
    ''' </summary>
    Private m_strTitle As String = String.Empty
    Private m_strArtist As String = String.Empty

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public ReadOnly Property id3Title() As String
        Get
            Return m_strTitle
        End Get
    End Property

    Public ReadOnly Property id3Artist() As String
        Get
            Return m_strArtist
        End Get
    End Property
#End Region

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        m_strTitle = Me.txtTitle.Text.Trim
        m_strArtist = Me.txtArtist.Text.Trim
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub frmID3Input_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Me.txtTitle.Text = id3Title
        Me.txtArtist.Text = id3Artist
    End Sub
End Class

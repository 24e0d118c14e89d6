''' <summary>
''' Form that activates the program with a registration ID typed by the user. Clicking Register
''' sends the trimmed ID and a key built from the machine's network adapter addresses to the
''' registration service. On success, the returned code is written beside the executable and the
''' application quits. On failure, the service's remarks are shown. While the request runs, the
''' buttons are disabled and a wait cursor shows. The Finally block always restores them, including
''' when an input check exits early.
''' </summary>
Public Class frmRegister
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

#Region "Class Level Methods"

    Private Sub HandleError(ByVal a_eErr As Exception)
        System.Windows.Forms.MessageBox.Show(a_eErr.Message, "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
    End Sub

#End Region

#Region "Web Server Related Methods"

    Private Sub lnkRegistration_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkRegistration.LinkClicked
        ' Mono's Process.Start(url) finds no browser, so there the URL goes to xdg-open.
        If Type.GetType("Mono.Runtime") Is Nothing Then
            System.Diagnostics.Process.Start("http://www.vendor.example/mediaaudiocutter/register.htm")
        Else
            System.Diagnostics.Process.Start("xdg-open", "http://www.vendor.example/mediaaudiocutter/register.htm")
        End If
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close() ' Close the window 
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        Me.Cursor = Cursors.WaitCursor
        cmdRegister.Enabled = False
        cmdClose.Enabled = False
        ' Lets the form repaint the wait cursor and disabled buttons before the blocking service
        ' call starts.
        Application.DoEvents()

        Try
            ' Too short or blank IDs return silently with no message. The Finally block still
            ' re-enables the buttons.
            If Me.txtRegistrationId.Text.Trim = String.Empty Then Exit Sub
            If Me.txtRegistrationId.Text.Trim.Length < 36 Then Exit Sub
            Dim objRegistrationServices As New dbsMediaAudioCutter.dbRegistrationService
            ' Sends the trimmed ID and the machine key from GetUniqueMagicKey. Only the first row
            ' of the result is read.
            Dim dsRegistrationResult As dbsMediaAudioCutter.dsMediaAudioCutter_RegistrationResult = objRegistrationServices.GetRegistrationResult(Me.txtRegistrationId.Text.Trim, Me.GetUniqueMagicKey)
            If dsRegistrationResult.mediaaudiocutter_registrationresult.Rows.Count = 0 Then
                Exit Sub
            Else
                Dim drRegistrationResult As dbsMediaAudioCutter.dsMediaAudioCutter_RegistrationResult.mediaaudiocutter_registrationresultRow
                drRegistrationResult = dsRegistrationResult.mediaaudiocutter_registrationresult.Item(0)
                If drRegistrationResult.is_registration_successful Then
                    ' Passing False overwrites, rather than appends, the file named after the
                    ' executable with ".config" added. It then holds only the registration code.
                    Dim s As New System.IO.StreamWriter(Application.ExecutablePath & ".config", False, System.Text.Encoding.UTF8)
                    s.Write(drRegistrationResult.registration_code)
                    s.Close()
                    System.Windows.Forms.MessageBox.Show("Thank you for registering Media Audio Cutter. Please restart the software to make the registration take effect. The software will now quit.", "Thank you for registering Media Audio Cutter", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                    System.Windows.Forms.Application.Exit()
                Else
                    System.Windows.Forms.MessageBox.Show(drRegistrationResult.remarks & Environment.NewLine & Environment.NewLine & "Please contact our technical support (info@vendor.example) if you have any question about the registration.", "Error while registering Media Audio Cutter", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                End If
            End If
        Catch eWeb As Net.WebException
            ' Any network failure is shown as a request to connect, replacing the original
            ' message.
            HandleError(New Exception("Please connect to the internet for the registration."))
        Catch eErr As Exception
            HandleError(eErr)
        Finally
            Me.Cursor = Cursors.Default
            cmdRegister.Enabled = True
            cmdClose.Enabled = True
        End Try
    End Sub

    Private Function GetUniqueMagicKey() As String
        Dim strDeviceID As String = ""
        Try
            ' Collects the MacAddress of every adapter that WMI reports. Adapters without one
            ' throw on ToString and are skipped. A query failure leaves the collected text empty.
            Dim s As New Management.ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapter")
            For Each mo As Management.ManagementObject In s.Get()
                Try
                    strDeviceID += mo("MacAddress").ToString()
                Catch
                End Try
            Next
        Catch eErr As Exception
        End Try

        Dim strSuffledDeviceID As String = ""
        For Each chrItem As Char In strDeviceID
            If Char.IsDigit(chrItem) Then
                ' Shifts each digit 32 places up the character table, so "0" becomes "P" and "9"
                ' becomes "Y". Separators such as colons are dropped.
                strSuffledDeviceID &= Chr(Asc(chrItem) + 32)
            ElseIf Char.IsLetter(chrItem) Then
                strSuffledDeviceID &= chrItem
            End If

        Next

        ' Pads with X and then keeps the first 20 characters, so the result is always exactly 20
        ' long. For example, "00:1A" gives "PPQA" followed by sixteen X characters.
        Return strSuffledDeviceID.PadRight(21, "X"c).Substring(0, 20).ToUpper
    End Function

#End Region
 
End Class

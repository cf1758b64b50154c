' Collects SMTP settings from the window's fields and either hands them to a Testmail dialog for a
' test send or stores them through CL_DB. Saving writes with SMTP_Daten_update, reads the record
' back with SMTP_Daten_auslesen, and colours the main window's BT_SMTP button from the value read
' back. SMTP_ID has to be set before saving, because it is passed on as db.smtp_id.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Media


Public Class SMTP_Server

    Public SMTP_ID As Integer

    Private Sub BT_Beenden_Click(sender As Object, e As RoutedEventArgs) Handles BT_Beenden.Click
        Me.Close()
    End Sub
    Private Sub BT_Mail_Click(sender As Object, e As RoutedEventArgs) Handles BT_Mail.Click
        Dim mail As New Testmail
        mail.smtp_server = TXB_SMTPServer.Text
        mail.smtp_user = TXB_Username.Text
        mail.smtp_password = TXB_Password.Text
        mail.from_name = TXB_FromName.Text
        mail.from_mail = TXB_FromMail.Text
        mail.Subject = "Testmail sent successfully!"
        mail.Body = "Testmail from the SMTP server settings was sent successfully."
        mail.tls = CB_TLS.SelectedIndex
        ' An empty port field falls back to "25"; any other text is passed on as typed, without a
        ' check.
        If Not TXB_Port.Text = "" Then
            mail.port = TXB_Port.Text
        Else
            mail.port = "25"
        End If
        ' IsChecked is a nullable Boolean, so an unset checkbox also gives 0.
        If CB_SSL.IsChecked = True Then
            mail.ssl = 1
        Else
            mail.ssl = 0
        End If
        mail.ShowDialog()
    End Sub

    Private Sub BT_Save_Click(sender As Object, e As RoutedEventArgs) Handles BT_Save.Click
        Dim db As New CL_DB
        db.smtp_server = TXB_SMTPServer.Text
        db.smtp_user = TXB_Username.Text
        db.smtp_password = TXB_Password.Text
        db.from_name = TXB_FromName.Text
        db.from_mail = TXB_FromMail.Text
        db.smtp_id = SMTP_ID ' Is needed for Server ID!
        db.tls = CB_TLS.SelectedIndex
        If Not TXB_Port.Text = "" Then
            db.port = TXB_Port.Text
        Else
            db.port = "25"
        End If
        If CB_SSL.IsChecked = True Then
            db.ssl = 1
        Else
            db.ssl = 0
        End If
        db.SMTP_Daten_update()
        MsgBox("Data has been saved")
        db.SMTP_Daten_auslesen()
        ' The check runs on the value read back after saving, so the colour shows what was stored:
        ' the literal smtp.server.com turns the button salmon, and any other server turns it
        ' green.
        If db.smtp_server = "smtp.server.com" Then
            My.Windows.MainWindow.BT_SMTP.Background = Brushes.LightSalmon
        Else
            My.Windows.MainWindow.BT_SMTP.Background = Brushes.LightGreen
        End If

    End Sub
End Class

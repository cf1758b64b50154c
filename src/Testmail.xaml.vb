' A window that sends one test mail to the address typed into TXB_Mail, using SMTP settings,
' subject and body that the caller sets in the public fields before showing it. When db_update is
' 5 and the send returns True, the record Update_ID gets the current time as its mail send date.
Imports System.Windows

Public Class Testmail
    Public smtp_server As String
    Public smtp_user As String
    Public smtp_password As String
    Public from_name As String
    Public from_mail As String
    Public port As String
    Public ssl As Integer
    Public Body As String
    Public Subject As String
    Public db_update As Integer
    Public Update_ID As Integer
    Public tls As Integer

    Private Sub BT_Beenden_Click(sender As Object, e As RoutedEventArgs) Handles BT_Beenden.Click
        Me.Close()
    End Sub

    Private Sub BT_Sendmail_Click(sender As Object, e As RoutedEventArgs) Handles BT_Sendmail.Click

        Dim mail As New CL_Mail
        Dim db As New CL_DB
        Dim ret As Boolean

        If TXB_Mail.Text <> "" Then
            ret = mail.CheckMail(TXB_Mail.Text)
            If ret = True Then
                ' This runs before the field assignments below, so those assignments are the last
                ' writes to these mail properties.
                mail.SMTP_Daten_Einlesen()
                mail.to_mail_counter = 1
                mail.to_mail(0) = TXB_Mail.Text
                mail.smtp_server = smtp_server
                mail.smtp_user = smtp_user
                mail.smtp_password = smtp_password
                mail.from_name = from_name
                mail.from_mail = from_mail
                ' CInt throws if port is empty or not numeric.
                mail.port = CInt(port)
                mail.ssl = ssl
                mail.tls = tls
                ret = mail.SMTP_Mail_Send(Subject, Body, "")
            Else
                MsgBox("Please check the E-Mail address!")
            End If
        Else
            MsgBox("Please check the E-Mail address!")
        End If
        ' ret stays False for an empty or rejected address, so the database is only updated after
        ' a send attempt that returned True.
        If db_update = 5 And ret = True Then db.Mail_Send_Date_Update(Update_ID, Date.Now)
    End Sub

    Private Sub TXB_Mail_GotFocus(sender As Object, e As RoutedEventArgs) Handles TXB_Mail.GotFocus
        ' Clears the sample address on focus so the user can type straight away.
        If TXB_Mail.Text = "mail@domain.com" Then
            TXB_Mail.Text = ""
        End If
    End Sub
End Class

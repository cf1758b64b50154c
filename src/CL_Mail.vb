Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions

''' <summary>
''' Checks mail addresses and sends one mail over SMTP to the addresses in to_mail.
''' </summary>
Public Class CL_Mail
    ''' <summary>
    ''' These fields copy the CL_DB fields. They are filled by SMTP_Daten_Einlesen or set directly
    ''' before calling SMTP_Mail_Send.
    ''' </summary>
    Public smtp_server As String
    Public smtp_user As String
    Public smtp_password As String
    Public from_name As String
    Public from_mail As String
    Public port As Integer
    Public ssl As Integer
    Public tls As Integer
    Public to_mail_counter As Integer
    Public to_mail() As String

    'Lokaler Teil @ Domain mit Punkt, ohne Leerzeichen
    Public Function CheckMail(Mail As String) As Boolean
        Return Regex.IsMatch(Mail, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    'Gespeicherte SMTP Daten und Empfaenger einlesen
    Public Sub SMTP_Daten_Einlesen()
        ' A fresh CL_DB opens the file, creating the tables and default rows if needed.
        Dim db As New CL_DB
        db.SMTP_Daten_auslesen()
        db.To_Mails_auslesen()
        smtp_server = db.smtp_server
        smtp_user = db.smtp_user
        smtp_password = db.smtp_password
        from_name = db.from_name
        from_mail = db.from_mail
        port = db.port
        ssl = db.ssl
        tls = db.tls
        to_mail_counter = db.to_mail_counter
        ' to_mail keeps the array from To_Mails_auslesen, including the placeholder slot when
        ' there are no recipients.
        to_mail = db.to_mail
    End Sub

    'Gibt True zurueck, wenn die Mail uebergeben wurde, sonst False
    Public Function SMTP_Mail_Send(Betreff As String, Body As String, Anhang As String) As Boolean
        ' Sets the process-wide ServicePointManager.SecurityProtocol before the Try, so the
        ' setting stays in place even when sending fails.
        Select Case tls
            Case 1
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls
            Case 2
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11
            Case 3
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Case Else
                ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
        End Select
        Try
            Using Nachricht As New MailMessage(), Client As New SmtpClient(smtp_server, port)
                Nachricht.From = New MailAddress(from_mail, from_name)
                ' Only the first to_mail_counter entries are used, and all of them go into one
                ' message.
                For i = 0 To to_mail_counter - 1
                    Nachricht.To.Add(to_mail(i))
                Next
                Nachricht.Subject = Betreff
                Nachricht.Body = Body
                ' Credentials are set only when a user name is stored. Otherwise the mail is sent
                ' without authentication.
                If smtp_user <> "" Then Client.Credentials = New NetworkCredential(smtp_user, smtp_password)
                Client.EnableSsl = (ssl = 1)
                Client.Send(Nachricht)
            End Using
            Return True
        Catch ex As Exception
            ' Any failure becomes False, such as an invalid address, no recipients or an
            ' unreachable server.
            Return False
        End Try
    End Function
End Class

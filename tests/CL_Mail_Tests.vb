Imports System.Net
Imports System.Net.Sockets
Imports netDumbster.smtp
Imports Xunit

''' <summary>
''' Inherits Neue_DB, so each test also starts without Backup.db.
''' </summary>
Public Class CL_Mail_Tests
    Inherits Neue_DB

    'Ein freier Port auf 127.0.0.1
    Private Shared Function Freier_Port() As Integer
        ' Port 0 lets the system choose a free port, and stopping the listener releases that port
        ' for the test server.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Freier_Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub Mail_an_zwei_Empfaenger_kommt_an()
        Dim port = Freier_Port()
        Using server = SimpleSmtpServer.Start(port)
            ' An empty smtp_user means no credentials, and the default ssl of 0 means no SSL,
            ' which suits a plain local test server.
            Dim mail As New CL_Mail With {.smtp_server = "127.0.0.1", .port = port, .smtp_user = "",
                .from_name = "Backup", .from_mail = "backup@example.com", .to_mail_counter = 2, .to_mail = {"a@example.com", "b@example.com"}}
            Assert.True(mail.SMTP_Mail_Send("Backup successful", "Alles gut", ""))

            ' Both recipients go into one message, so exactly one mail arrives.
            Dim m = Assert.Single(server.ReceivedEmail)
            Assert.Equal("Backup successful", m.Subject)
            Assert.Equal("Alles gut", m.MessageParts(0).BodyData.Trim())
            Assert.Equal("backup@example.com", m.FromAddress.Address)
            Assert.Contains("""Backup""", m.Headers("From"))
            Assert.Equal({"a@example.com", "b@example.com"}, m.ToAddresses.Select(Function(a) a.Address))
        End Using
    End Sub

    <Fact>
    Public Sub Ohne_Server_gibt_SMTP_Mail_Send_False_mit_der_gewaehlten_TLS_Version()
        ' Nothing listens on this free port, so every send fails.
        Dim mail As New CL_Mail With {.smtp_server = "127.0.0.1", .port = Freier_Port(), .smtp_user = "",
            .from_name = "Backup", .from_mail = "backup@example.com", .to_mail_counter = 1, .to_mail = {"a@example.com"}}
        'tls wie CB_TLS: 0 Default, 1 TLS 1.0, 2 TLS 1.1, 3 TLS 1.2, -1 nichts gewaehlt
        Dim Protokolle = {SecurityProtocolType.SystemDefault, SecurityProtocolType.Tls, SecurityProtocolType.Tls11, SecurityProtocolType.Tls12}
        For Each tls In {1, 2, 3, 0, -1}
            mail.tls = tls
            ' The protocol is set before the send fails, so it can still be checked after the
            ' False result.
            Assert.False(mail.SMTP_Mail_Send("Test", "Test", ""))
            ' Math.Max maps -1 to index 0, because values outside 1 to 3 fall through to
            ' SystemDefault.
            Assert.Equal(Protokolle(Math.Max(tls, 0)), ServicePointManager.SecurityProtocol)
        Next
    End Sub

    <Fact>
    Public Sub CheckMail_prueft_die_Adresse()
        Dim mail As New CL_Mail
        Assert.True(mail.CheckMail("a.b@example.com"))
        ' These fail in turn for being empty, having no @, having no dot after the @, and
        ' containing whitespace.
        For Each falsch In {"", "abc", "a@b", "a b@example.com"}
            Assert.False(mail.CheckMail(falsch), falsch)
        Next
    End Sub

    <Fact>
    Public Sub SMTP_Daten_Einlesen_liest_was_CL_DB_gespeichert_hat()
        ' Reading first sets smtp_id so the update below finds the row.
        Dim db As New CL_DB
        db.SMTP_Daten_auslesen()
        db.smtp_server = "mail.example.com"
        db.port = 465
        db.ssl = 1
        db.tls = 2
        db.SMTP_Daten_update()

        Dim mail As New CL_Mail
        mail.SMTP_Daten_Einlesen()
        Assert.Equal("mail.example.com", mail.smtp_server)
        ' No recipients are stored, so the counter is 0.
        Assert.Equal({465, 1, 2, 0}, {mail.port, mail.ssl, mail.tls, mail.to_mail_counter})
        'Wie Testmail: ein Empfaenger an Index 0, auch wenn keiner gespeichert ist
        mail.to_mail(0) = "x@example.com"
    End Sub
End Class

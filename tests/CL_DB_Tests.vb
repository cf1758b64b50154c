Imports Microsoft.Data.Sqlite
Imports Xunit

'Alle Tests teilen die eine Datenbankdatei im Ausgabeordner
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts every test from a fresh Backup.db in the output folder, as CL_DB finds it.
''' </summary>
Public MustInherit Class Neue_DB
    ''' <summary>
    ''' Same path that CL_DB.Verbinden builds, so the tests work on the file the class uses.
    ''' </summary>
    Protected ReadOnly Datei As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Backup.db")

    Protected Sub New()
        ' Pooled connections keep the file open, and clearing them lets the delete succeed.
        SqliteConnection.ClearAllPools()
        ' xUnit builds a new instance for each test, so each test starts without the file.
        ' File.Delete does nothing if the file is already missing.
        IO.File.Delete(Datei)
    End Sub
End Class

Public Class CL_DB_Tests
    Inherits Neue_DB

    <Fact>
    Public Sub Neue_Datei_gibt_die_Standardwerte_der_Button_Pruefung()
        ' The first CL_DB call creates the file, the tables and the default rows.
        Dim db As New CL_DB
        db.SMTP_Daten_auslesen()
        db.To_Mails_auslesen()
        db.Mail_Content_auslesen()
        Assert.Equal("smtp.server.com", db.smtp_server)
        ' The default SMTP row has ID 1, port 25, and ssl and tls both 0.
        Assert.Equal({1, 25, 0, 0}, {db.smtp_id, db.port, db.ssl, db.tls})
        Assert.Equal(0, db.to_mail_counter)
        Assert.Equal(1, db.content_id)
        Assert.Equal({"", "", "", ""}, {db.Betreff_OK, db.Body_OK, db.Betreff_Fehler, db.Body_Fehler})
    End Sub

    <Fact>
    Public Sub SMTP_Daten_und_Mailtexte_bleiben_nach_dem_Speichern()
        Dim db As New CL_DB
        ' Reading first sets smtp_id, so the update below finds the row.
        db.SMTP_Daten_auslesen()
        db.smtp_server = "mail.example.com"
        db.smtp_user = "user"
        db.smtp_password = "geheim"
        db.from_name = "Backup"
        db.from_mail = "backup@example.com"
        db.port = 587
        db.ssl = 1
        db.tls = 3
        db.SMTP_Daten_update()
        ' Reading first sets content_id in the same way before Mail_Content_update.
        db.Mail_Content_auslesen()
        db.Betreff_OK = "OK $status$"
        db.Body_OK = "Alles gut"
        db.Betreff_Fehler = "Fehler $status$"
        db.Body_Fehler = "$detail$"
        db.Mail_Content_update()

        ' A second instance reads only from the file, which shows the values were stored.
        Dim neu As New CL_DB
        neu.SMTP_Daten_auslesen()
        Assert.Equal({"mail.example.com", "user", "geheim", "Backup", "backup@example.com"},
                     {neu.smtp_server, neu.smtp_user, neu.smtp_password, neu.from_name, neu.from_mail})
        Assert.Equal({587, 1, 3}, {neu.port, neu.ssl, neu.tls})
        ' Betreff_Auslesen and Body_Auslesen load the texts themselves, without a prior
        ' Mail_Content_auslesen.
        Assert.Equal("OK $status$", neu.Betreff_Auslesen(True))
        Assert.Equal("Alles gut", neu.Body_Auslesen(True))
        Assert.Equal("Fehler $status$", neu.Betreff_Auslesen(False))
        Assert.Equal("$detail$", neu.Body_Auslesen(False))
    End Sub

    <Fact>
    Public Sub Backup_Daten_kommen_in_ID_Reihenfolge_und_werden_als_gemailt_markiert()
        Dim db As New CL_DB
        ' Creates the empty tables that the direct inserts below depend on.
        db.Daten_laden()
        Assert.Equal(0, db.Daten_counter)
        'Wie der Dienst: Ende (ID 2) vor Start (ID 1) geschrieben
        Using con As New SqliteConnection("Data Source=" & Datei)
            con.Open()
            Dim cmd = con.CreateCommand()
            ' Only five columns are given, so Mail and Mail_Datum take their defaults of 0 and an
            ' empty string.
            cmd.CommandText = "INSERT INTO Daten (ID, Record_ID, Zeit, Event_ID, Meldung) VALUES (2, 701, '2026-12-01 23:10:00', 4, 'fertig');" &
                              "INSERT INTO Daten (ID, Record_ID, Zeit, Event_ID, Meldung) VALUES (1, 700, '2026-12-01 22:00:00', 1, 'Start')"
            cmd.ExecuteNonQuery()
        End Using

        db.Mail_Send_Date_Update(2, New Date(2026, 12, 2, 8, 5, 9))
        db.Daten_laden()
        Assert.Equal(2, db.Daten_counter)
        ' ORDER BY ID puts ID 1 first even though it was inserted second. The unmarked row shows
        ' the defaults as text.
        Assert.Equal({"1", "700", "2026-12-01 22:00:00", "1", "Start", "0", ""}, Enumerable.Range(0, 7).Select(Function(s) db.Daten(0, s)))
        ' The marked row has Mail set to 1 and the time written in Zeitformat.
        Assert.Equal({"2", "701", "2026-12-01 23:10:00", "4", "fertig", "1", "2026-12-02 08:05:09"}, Enumerable.Range(0, 7).Select(Function(s) db.Daten(1, s)))

        'Nur der temporaere Datensatz wird geleert, nicht die Tabelle
        db.Daten_loeschen()
        Assert.Equal(0, db.Daten_counter)
        Assert.Null(db.Daten)
        db.Daten_laden()
        Assert.Equal(2, db.Daten_counter)
    End Sub

    <Fact>
    Public Sub Empfaenger_hinzufuegen_und_loeschen()
        Dim db As New CL_DB
        db.To_Mail_hinzufuegen("a@example.com")
        db.To_Mail_hinzufuegen("b@example.com")
        ' Deleting by address leaves only the other address, now at index 0.
        db.To_Mail_loeschen("a@example.com")
        db.To_Mails_auslesen()
        Assert.Equal(1, db.to_mail_counter)
        Assert.Equal("b@example.com", db.to_mail(0))
    End Sub
End Class

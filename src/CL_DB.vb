Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' Reads and writes the database file Backup.db in the program's folder, which the backup
''' notification service shares: SMTP settings, recipients, the two mail texts and the backup
''' records. Missing tables are created with their default rows.
''' </summary>
Public Class CL_DB
    'SMTP Daten
    Public smtp_id As Integer
    Public smtp_server As String
    Public smtp_user As String
    Public smtp_password As String
    Public from_name As String
    Public from_mail As String
    Public port As Integer
    ''' <summary>
    ''' ssl is 1 to turn on SSL in CL_Mail. Any other value leaves SSL off.
    ''' </summary>
    Public ssl As Integer
    ''' <summary>
    ''' tls picks the protocol in CL_Mail: 1, 2 and 3 select TLS 1.0, 1.1 and 1.2, and any other
    ''' value selects the system default.
    ''' </summary>
    Public tls As Integer

    'Empfaenger
    Public to_mail_counter As Integer
    ''' <summary>
    ''' Holds to_mail_counter addresses starting at index 0. With no recipients it still has one
    ''' empty slot, so loops must use the counter and not the array length.
    ''' </summary>
    Public to_mail() As String

    'Mail Inhalt
    Public content_id As Integer
    Public Betreff_OK As String
    Public Body_OK As String
    Public Betreff_Fehler As String
    Public Body_Fehler As String

    'Backup Daten: Spalten 0 ID, 1 Record_ID, 2 Zeit, 3 Event_ID, 4 Meldung, 5 Mail, 6 Mail_Datum
    Public Daten(,) As String
    ''' <summary>
    ''' Row count of Daten. It is 0 after Daten_loeschen or when the table is empty.
    ''' </summary>
    Public Daten_counter As Integer

    ''' <summary>
    ''' Invariant format for Mail_Datum. For example, a time of 8:05:09 in the morning is stored as
    ''' 08:05:09 in the time part.
    ''' </summary>
    Private Const Zeitformat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' Runs on every connection. CREATE IF NOT EXISTS keeps existing tables, and each INSERT ...
    ''' WHERE NOT EXISTS adds the default row only to an empty table, so SMTP and Mail_Content
    ''' always have a row to read and update.
    ''' </summary>
    Private Const Tabellen As String =
        "CREATE TABLE IF NOT EXISTS SMTP (ID INTEGER PRIMARY KEY, smtp_server TEXT, smtp_user TEXT, smtp_password TEXT, from_name TEXT, from_mail TEXT, port INTEGER, ssl INTEGER, tls INTEGER);" &
        "INSERT INTO SMTP SELECT 1, 'smtp.server.com', '', '', '', '', 25, 0, 0 WHERE NOT EXISTS (SELECT 1 FROM SMTP);" &
        "CREATE TABLE IF NOT EXISTS To_Mail (ID INTEGER PRIMARY KEY, Mail TEXT);" &
        "CREATE TABLE IF NOT EXISTS Mail_Content (ID INTEGER PRIMARY KEY, Betreff_OK TEXT, Body_OK TEXT, Betreff_Fehler TEXT, Body_Fehler TEXT);" &
        "INSERT INTO Mail_Content SELECT 1, '', '', '', '' WHERE NOT EXISTS (SELECT 1 FROM Mail_Content);" &
        "CREATE TABLE IF NOT EXISTS Daten (ID INTEGER PRIMARY KEY, Record_ID INTEGER, Zeit TEXT, Event_ID INTEGER, Meldung TEXT, Mail INTEGER NOT NULL DEFAULT 0, Mail_Datum TEXT NOT NULL DEFAULT '');"

    'Verbindung oeffnen, fehlende Tabellen anlegen
    Private Function Verbinden() As SqliteConnection
        ' Each public method opens its own connection to the file beside the executable, and
        ' SQLite creates the file if it is missing.
        Dim con As New SqliteConnection("Data Source=" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Backup.db"))
        con.Open()
        Ausfuehren(con, Tabellen)
        Return con
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and disposes the command afterwards.
    ''' </summary>
    Private Sub Ausfuehren(con As SqliteConnection, sql As String, ParamArray Werte() As Object)
        Using cmd = Befehl(con, sql, Werte)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    'Werte werden als @p0, @p1, ... uebergeben
    Private Function Befehl(con As SqliteConnection, sql As String, Werte() As Object) As SqliteCommand
        Dim cmd = con.CreateCommand()
        cmd.CommandText = sql
        ' Parameter names follow the ParamArray order, so the n-th value must match @pn in the
        ' SQL.
        For i = 0 To Werte.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, Werte(i))
        Next
        Return cmd
    End Function

    Public Sub SMTP_Daten_auslesen()
        ' ORDER BY ID with LIMIT 1 reads the lowest-ID row. If no row is found, the fields keep
        ' their previous values.
        Using con = Verbinden(), r = Befehl(con, "SELECT ID, smtp_server, smtp_user, smtp_password, from_name, from_mail, port, ssl, tls FROM SMTP ORDER BY ID LIMIT 1", {}).ExecuteReader()
            If r.Read() Then
                smtp_id = r.GetInt32(0)
                smtp_server = Convert.ToString(r(1))
                smtp_user = Convert.ToString(r(2))
                smtp_password = Convert.ToString(r(3))
                from_name = Convert.ToString(r(4))
                from_mail = Convert.ToString(r(5))
                ' port, ssl and tls are read with GetInt32, which expects a non-NULL integer
                ' column.
                port = r.GetInt32(6)
                ssl = r.GetInt32(7)
                tls = r.GetInt32(8)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Precondition: smtp_id must hold the row's ID from SMTP_Daten_auslesen. With the default 0
    ''' the WHERE clause matches no row and nothing is saved.
    ''' </summary>
    Public Sub SMTP_Daten_update()
        Using con = Verbinden()
            Ausfuehren(con, "UPDATE SMTP SET smtp_server = @p0, smtp_user = @p1, smtp_password = @p2, from_name = @p3, from_mail = @p4, port = @p5, ssl = @p6, tls = @p7 WHERE ID = @p8",
                       smtp_server, smtp_user, smtp_password, from_name, from_mail, port, ssl, tls, smtp_id)
        End Using
    End Sub

    Public Sub To_Mails_auslesen()
        Dim Liste As New List(Of String)
        Using con = Verbinden(), r = Befehl(con, "SELECT Mail FROM To_Mail ORDER BY ID", {}).ExecuteReader()
            While r.Read()
                Liste.Add(Convert.ToString(r(0)))
            End While
        End Using
        to_mail_counter = Liste.Count
        'Index 0 gibt es immer, auch ohne Empfaenger
        ReDim to_mail(Math.Max(Liste.Count - 1, 0))
        ' CopyTo fills the array from index 0. With zero addresses nothing is copied and
        ' to_mail(0) stays Nothing.
        Liste.CopyTo(to_mail)
    End Sub

    ''' <summary>
    ''' There is no duplicate check, so adding the same address twice stores two rows.
    ''' </summary>
    Public Sub To_Mail_hinzufuegen(Mail As String)
        Using con = Verbinden()
            Ausfuehren(con, "INSERT INTO To_Mail (Mail) VALUES (@p0)", Mail)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every row with this exact address, so duplicates are removed together. An unknown
    ''' address changes nothing.
    ''' </summary>
    Public Sub To_Mail_loeschen(Mail As String)
        Using con = Verbinden()
            Ausfuehren(con, "DELETE FROM To_Mail WHERE Mail = @p0", Mail)
        End Using
    End Sub

    Public Sub Mail_Content_auslesen()
        Using con = Verbinden(), r = Befehl(con, "SELECT ID, Betreff_OK, Body_OK, Betreff_Fehler, Body_Fehler FROM Mail_Content ORDER BY ID LIMIT 1", {}).ExecuteReader()
            If r.Read() Then
                content_id = r.GetInt32(0)
                Betreff_OK = Convert.ToString(r(1))
                Body_OK = Convert.ToString(r(2))
                Betreff_Fehler = Convert.ToString(r(3))
                Body_Fehler = Convert.ToString(r(4))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Like SMTP_Daten_update, this needs content_id from Mail_Content_auslesen to match the row.
    ''' </summary>
    Public Sub Mail_Content_update()
        Using con = Verbinden()
            Ausfuehren(con, "UPDATE Mail_Content SET Betreff_OK = @p0, Body_OK = @p1, Betreff_Fehler = @p2, Body_Fehler = @p3 WHERE ID = @p4",
                       Betreff_OK, Body_OK, Betreff_Fehler, Body_Fehler, content_id)
        End Using
    End Sub

    'Gespeicherter Betreff fuer erfolgreiche (True) oder fehlgeschlagene (False) Backups
    Public Function Betreff_Auslesen(OK As Boolean) As String
        ' Re-reads all four text fields from the file first, so unsaved changes to those fields
        ' are overwritten.
        Mail_Content_auslesen()
        Return If(OK, Betreff_OK, Betreff_Fehler)
    End Function

    Public Function Body_Auslesen(OK As Boolean) As String
        Mail_Content_auslesen()
        Return If(OK, Body_OK, Body_Fehler)
    End Function

    'Leert nur den temporaeren Datensatz dieses Objekts, keine Tabellenzeile
    Public Sub Daten_loeschen()
        Daten = Nothing
        Daten_counter = 0
    End Sub

    Public Sub Daten_laden()
        Dim Zeilen As New List(Of String())
        Using con = Verbinden(), r = Befehl(con, "SELECT ID, Record_ID, Zeit, Event_ID, Meldung, Mail, Mail_Datum FROM Daten ORDER BY ID", {}).ExecuteReader()
            While r.Read()
                Dim Zeile(6) As String
                For s = 0 To 6
                    ' Convert.ToString turns integers into text such as "1" and turns NULL into an
                    ' empty string.
                    Zeile(s) = Convert.ToString(r(s))
                Next
                Zeilen.Add(Zeile)
            End While
        End Using
        Daten_counter = Zeilen.Count
        ' With zero rows this becomes ReDim Daten(-1, 6), an empty array, and the loops below do
        ' not run.
        ReDim Daten(Daten_counter - 1, 6)
        For i = 0 To Daten_counter - 1
            For s = 0 To 6
                Daten(i, s) = Zeilen(i)(s)
            Next
        Next
    End Sub

    'Datensatz als gemailt markieren
    Public Sub Mail_Send_Date_Update(ID As Integer, Datum As Date)
        Using con = Verbinden()
            ' Sets Mail to 1 and stores the formatted time. An ID that does not exist changes no
            ' row.
            Ausfuehren(con, "UPDATE Daten SET Mail = 1, Mail_Datum = @p0 WHERE ID = @p1", Datum.ToString(Zeitformat, CultureInfo.InvariantCulture), ID)
        End Using
    End Sub
End Class

' Shows a backup status window. It rebuilds a grid of backup runs from event records read through
' CL_DB. It colours four buttons green or salmon by whether SMTP settings, recipients, mail texts
' and a Windows service are in place, and it opens modal dialogs for editing each. Window
' initialization and the refresh button both recolour the buttons, start a two-second timer that
' rechecks only the service, and load the grid by start column in direction 1. Column header
' clicks flip a per-column direction field and reload the grid, and a double-click passes the
' chosen row's cells to a details dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Threading
Imports System.ServiceProcess

Class MainWindow
    Public test As String
    ''' <summary>
    ''' Current direction per sortable column, flipped between 1 and 2 by DGV_Backups_Sorting;
    ''' Daten_aktualisieren keeps load order for 1 and reverses it for any other value.
    ''' </summary>
    Public Sortierung_Start, Sortierung_End, Sortierung_Mail As Integer
    Dim status_smtp_server As Boolean = False, status_sc As Boolean = False, status_recipients As Boolean = False, status_mc As Boolean = False

    'Aktualisierung timer
    WithEvents T As New System.Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 2), .IsEnabled = False}

    'Button beenden click
    Private Sub BT_Beenden_Click(sender As Object, e As RoutedEventArgs) Handles BT_Beenden.Click
        Close()
    End Sub

    'SMTP Server Button Click
    Private Sub BT_SMTP_Click(sender As Object, e As RoutedEventArgs) Handles BT_SMTP.Click
        ' Fills the SMTP dialog from the stored record before showing it; tls is used directly as
        ' the combo box index, so it must lie within the combo's item range, and only an ssl value
        ' of 1 checks the box.
        Dim DB As New CL_DB, SMTP As New SMTP_Server
        'DB Klasse
        DB.SMTP_Daten_auslesen()
        'SMTP Fenster
        SMTP.TXB_FromMail.Text = DB.from_mail
        SMTP.TXB_FromName.Text = DB.from_name
        SMTP.TXB_SMTPServer.Text = DB.smtp_server
        SMTP.TXB_Username.Text = DB.smtp_user
        SMTP.TXB_Password.Text = DB.smtp_password
        SMTP.TXB_Port.Text = DB.port
        SMTP.CB_TLS.SelectedIndex = DB.tls
        SMTP.SMTP_ID = DB.smtp_id
        If DB.ssl = 1 Then
            SMTP.CB_SSL.IsChecked = True
        Else
            SMTP.CB_SSL.IsChecked = False
        End If
        SMTP.ShowDialog()
        ' Runs after the modal dialog has closed, so the colours reflect whatever the dialog
        ' saved.
        Button_Status_auslesen()

    End Sub
    'Services Button Click
    Private Sub BT_Services_Click(sender As Object, e As RoutedEventArgs) Handles BT_Services.Click
        Dim serviceControl As New ServiceControl
        ' No status refresh follows here; the service button is recoloured only by the timer tick
        ' once the timer has been enabled.
        serviceControl.ShowDialog()
    End Sub
    'To Recepient click
    Private Sub BT_To_Click(sender As Object, e As RoutedEventArgs) Handles BT_To.Click
        Dim Recipeint As New Recipeint
        Recipeint.ShowDialog()
        'Button Status neu Laden
        Button_Status_auslesen()

    End Sub
    'Mail Contentbutton click
    Private Sub BT_Subject_Click(sender As Object, e As RoutedEventArgs) Handles BT_Subject.Click
        Dim MailContent As New MailContent
        MailContent.ShowDialog()
        'Button Status neu laden
        Button_Status_auslesen()
    End Sub


    'Button Status pruefen
    Sub Button_Status_auslesen()
        ' One CL_DB instance is filled by all three loaders before any test, because each colour
        ' check reads fields set by a different loader.
        Dim db As New CL_DB
        'SMTP Daten laden
        db.SMTP_Daten_auslesen()
        'To Maildaten laden
        db.To_Mails_auslesen()
        'Mail Content auslesen
        db.Mail_Content_auslesen()

        'Button Subject auf rot oder Gruen setzen
        If db.Body_Fehler <> "" And db.Body_OK <> "" And db.Betreff_Fehler <> "" And db.Betreff_OK <> "" Then
            ' Green needs all four texts, body and subject for both error and success, to be
            ' non-empty; a single empty text turns the button salmon.
            BT_Subject.Background = Brushes.LightGreen
        Else
            BT_Subject.Background = Brushes.LightSalmon
        End If

        'Button SMTP auf Rot
        If db.smtp_server = "smtp.server.com" Then
            ' Only the exact literal host counts as unconfigured; any other value, even an empty
            ' one, shows green.
            BT_SMTP.Background = Brushes.LightSalmon
        Else
            BT_SMTP.Background = Brushes.LightGreen
        End If
        'Button Recpeint auf rot
        If db.to_mail_counter = 0 Then
            ' Green as soon as at least one recipient was counted.
            BT_To.Background = Brushes.LightSalmon
        Else
            BT_To.Background = Brushes.LightGreen
        End If
        'Button Services auf rot
        SC_Button_Pruefen()
    End Sub


    Private Sub BT_Services_Initialized(sender As Object, e As EventArgs) Handles BT_Services.Initialized

    End Sub

    ''' <summary>
    ''' Rebuilds the grid: it pairs each start event with the relevant end events after it, orders
    ''' the runs for the requested column (1 start, 2 end, 3 mail) and direction, and binds them as
    ''' string arrays.
    ''' </summary>
    Private Sub Daten_aktualisieren(Spalte As Integer, Richtung As Integer)
        'DB Verbindung erzeugen
        Dim DB As New CL_DB
        'Datensatz ist temporaer. Alle Daten werden aus der DB gelöscht
        DB.Daten_loeschen()
        'neue Daten werden aus der DB gelesen
        DB.Daten_laden()

        'Temporäre Daten DB nach DGV Format umwandeln
        Dim DT_Temp(DB.Daten_counter, 6) As String
        ' counter is incremented before a start row is written, so DT_Temp rows 1 to counter hold
        ' runs and row 0 stays spare.
        Dim counter As Integer = 0, i = 0

        For i = 0 To DB.Daten_counter - 1
            'Prüfen Start oder Ende Backup
            If DB.Daten(i, 3) = "1" Then
                'Start Backup
                counter = counter + 1
                ' Event code "1" opens a new run; its time fills columns 0 and 1, and end, status
                ' and mail hold "-" until an end event arrives.
                DT_Temp(counter, 0) = DB.Daten(i, 2)
                DT_Temp(counter, 1) = DB.Daten(i, 2)
                DT_Temp(counter, 2) = "-"
                DT_Temp(counter, 3) = "-"
                DT_Temp(counter, 4) = "-"
            End If

            ' An end event updates the most recent open run, so a later relevant event overwrites
            ' an earlier one for the same run; one before any start lands in spare row 0, which is
            ' never displayed.
            If BackupID_Pruefen_Relevant(DB.Daten(i, 3)) = True Then
                'Ende Backup
                DT_Temp(counter, 5) = DB.Daten(i, 4)
                DT_Temp(counter, 6) = DB.Daten(i, 0)
                DT_Temp(counter, 3) = DB.Daten(i, 2)
                ' Backup Succesful oder Backup Failed
                If Backup_Pruefen(DB.Daten(i, 3)) = True Then
                    ' Only code 4 is reported as success; every other relevant code shows as
                    ' failed.
                    DT_Temp(counter, 2) = "Backup Successful"
                Else
                    DT_Temp(counter, 2) = "Backup failed"
                End If
                If DB.Daten(i, 5) = 1 Then
                    ' Mail text is copied only when column 5 equals 1; otherwise the "-"
                    ' placeholder stays.
                    DT_Temp(counter, 4) = DB.Daten(i, 6)
                End If

            End If
        Next

        'DGV zeilen um Kopfzeile ergänzen
        Dim Data(counter, 6) As String
        ' Row 0 holds header labels but is skipped when rows are bound, so it never shows in the
        ' grid.
        Data(0, 0) = "Color"
        Data(0, 1) = "Start"
        Data(0, 2) = "Status"
        Data(0, 3) = "Ende"
        Data(0, 4) = "Mail"
        Data(0, 5) = "Message"
        Data(0, 6) = "ID"

        'Sortierung nach Startzeit
        Dim row As Integer = 0, Spalte_DB As Integer = 1, counter2 As Integer = 0
        ' Maps the grid column to a DT_Temp column: 1 stays 1, 2 becomes 3, 3 becomes 4, and any
        ' other value keeps 1.
        If Spalte = 2 Then
            Spalte_DB = 3
        End If
        If Spalte = 3 Then
            Spalte_DB = 4
        End If
        Dim k As Integer = 0
        Dim DT_Daten(counter, 6) As String
        Dim count = 0
        Dim vergleich As String = ""
        'Daten umsortieren [1,2] mit (2,0)
        '</https://www.youtube.com/watch?v=YEIR53G-279>
        'Daten nach oberem Infolink umsortiert
        For row = 0 To counter - 1


            ' Every non-empty key overwrites the same target row, so each pass keeps the last run
            ' whose key cell is still non-empty, and that key is then blanked so the next pass
            ' takes the run before it. Order follows load position, not key values: with runs A,
            ' B, C, direction 1 gives A, B, C and any other direction gives C, B, A.
            While count < counter
                If DT_Temp(count + 1, Spalte_DB) <> "" Then
                    If Richtung = 1 Then
                        DT_Daten(counter - row, 1) = DT_Temp(count + 1, 1)
                        DT_Daten(counter - row, 2) = DT_Temp(count + 1, 2)
                        DT_Daten(counter - row, 3) = DT_Temp(count + 1, 3)
                        DT_Daten(counter - row, 4) = DT_Temp(count + 1, 4)
                        DT_Daten(counter - row, 5) = DT_Temp(count + 1, 5)
                        DT_Daten(counter - row, 6) = DT_Temp(count + 1, 6)
                        counter2 = count + 1
                    Else
                        DT_Daten(row + 1, 1) = DT_Temp(count + 1, 1)
                        DT_Daten(row + 1, 2) = DT_Temp(count + 1, 2)
                        DT_Daten(row + 1, 3) = DT_Temp(count + 1, 3)
                        DT_Daten(row + 1, 4) = DT_Temp(count + 1, 4)
                        DT_Daten(row + 1, 5) = DT_Temp(count + 1, 5)
                        DT_Daten(row + 1, 6) = DT_Temp(count + 1, 6)
                        counter2 = count + 1
                    End If
                End If
                count = count + 1
            End While
            ' counter2 stays 0 when no non-empty key was left, as with a run whose key was empty
            ' from the start; that pass writes nothing and its target row stays empty.
            If counter2 > 0 Then
                DT_Temp(counter2, Spalte_DB) = ""
            End If
            counter2 = 0
            count = 0
        Next
        ' Farbe gives the displayed rows 0, 1, 0, ... in column 0, starting with 0.
        Dim Farbe As Integer = 0
        'Bereinigung gleicher Zeiten im SpalteX_DB
        For k = 0 To counter - 1
            ' vergleich stays empty, so only key cells left unfilled by the passes are turned into
            ' "-".
            If DT_Daten(k + 1, Spalte_DB) = vergleich Then
                DT_Daten(k + 1, Spalte_DB) = "-"
            End If
            'Sortierten Daten nach oben kopieren
            Data(k + 1, 0) = CStr(Farbe)
            Data(k + 1, 1) = DT_Daten(k + 1, 1)
            Data(k + 1, 2) = DT_Daten(k + 1, 2)
            Data(k + 1, 3) = DT_Daten(k + 1, 3)
            Data(k + 1, 4) = DT_Daten(k + 1, 4)
            Data(k + 1, 5) = DT_Daten(k + 1, 5)
            Data(k + 1, 6) = DT_Daten(k + 1, 6)
            If Farbe = 1 Then
                Farbe = 0
            Else
                Farbe = 1
            End If
        Next
        'DGV Erstellen
        Dim rows = New ArrayList()
        Dim Wiederholer As Integer
        ' Starts at 1 to skip the header. With no runs the upper bound is 0, so the loop does not
        ' run and the grid is emptied. Each row becomes a 7-element string array, the shape the
        ' double-click handler indexes.
        For Wiederholer = 1 To Data.GetUpperBound(0)
            Dim rowData(Data.GetUpperBound(1)) As String
            Dim SpaltenWiederholer As Integer
            For SpaltenWiederholer = 0 To Data.GetUpperBound(1)
                rowData(SpaltenWiederholer) = Data(Wiederholer, SpaltenWiederholer)
            Next
            rows.Add(rowData)
        Next
        DGV_Backups.ItemsSource = rows
    End Sub

    Private Sub T_Tick(sender As Object, e As EventArgs) Handles T.Tick
        ' Only the service is polled every two seconds; the other buttons are recoloured on
        ' refresh or after their dialogs close.
        SC_Button_Pruefen()
    End Sub

    'Serives Status pruefen
    Private Sub SC_Button_Pruefen()
        ' Green only while the named service is both installed and running.
        If Dienst_pruefen("Chef-BackupNotification") = True Then
            BT_Services.Background = Brushes.LightGreen
        Else
            BT_Services.Background = Brushes.LightSalmon
        End If
    End Sub

    Function Dienst_pruefen(Dienstname As String) As Boolean
        Dim ergebnis As Boolean = False
        Dim sc As New System.ServiceProcess.ServiceController(Dienstname)
        ' The installed services are listed first so that Status is read only for a name that
        ' exists, since reading it for a missing service throws.
        Dim serviceControllers As ServiceProcess.ServiceController() = ServiceController.GetServices()
        For Each service As ServiceProcess.ServiceController In serviceControllers
            If service.ServiceName = Dienstname Then
                ' Status is read from sc, built for the same name, not from the listed entry.
                If sc.Status = ServiceControllerStatus.Running Then
                    ergebnis = True
                End If
            End If
            ' Every listed controller is disposed, whether it matched or not.
            service.Dispose()
        Next
        sc.Dispose()
        Dienst_pruefen = ergebnis
    End Function

    'BackupID prüfen
    Function BackupID_Pruefen_Relevant(BackupID As Integer) As Boolean
        Dim ergebnis As Boolean = False
        ' Listed codes count as a run's end events; anything else, start code 1 included, leaves
        ' the end columns untouched.
        Select Case BackupID
            Case 4
                ergebnis = True
            Case 5
                ergebnis = True
            Case 8
                ergebnis = True
            Case 9
                ergebnis = True
            Case 17
                ergebnis = True
            Case 18
                ergebnis = True
            Case 19
                ergebnis = True
            Case 20
                ergebnis = True
            Case 21
                ergebnis = True
            Case 22
                ergebnis = True
            Case 49
                ergebnis = True
            Case 50
                ergebnis = True
            Case 52
                ergebnis = True
            Case 100
                ergebnis = True
            Case 517
                ergebnis = True
            Case 518
                ergebnis = True
            Case 521
                ergebnis = True
            Case 527
                ergebnis = True
            Case 528
                ergebnis = True
            Case 544
                ergebnis = True
            Case 545
                ergebnis = True
            Case 546
                ergebnis = True
            Case 561
                ergebnis = True
            Case 564
                ergebnis = True
            Case 612
                ergebnis = True
            Case Else
                ergebnis = False
        End Select
        BackupID_Pruefen_Relevant = ergebnis
    End Function

    'BackupID prüfen
    Function Backup_Pruefen(BackupID As Integer) As Boolean
        Dim ergebnis As Boolean = False
        ' Daten_aktualisieren calls this only for codes already accepted by
        ' BackupID_Pruefen_Relevant, so the False branch means a relevant code other than 4.
        Select Case BackupID
            Case 4
                ergebnis = True
            Case Else
                ergebnis = False
        End Select
        Backup_Pruefen = ergebnis
    End Function

    ''' <summary>
    ''' Same refresh as on window initialization, but it leaves the direction fields unchanged and
    ''' always reloads by start column in direction 1.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        'Button Status neu laden
        Button_Status_auslesen()
        'Prüpfen ob Timer schon aktiv
        If T.IsEnabled Then
        Else
            T.IsEnabled = True
        End If
        'Daten aktualisieren
        Daten_aktualisieren(1, 1)
    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs)
        'Button Status neu laden
        Button_Status_auslesen()
        'Prüpfen ob Timer schon aktiv

        If T.IsEnabled Then
        Else
            T.IsEnabled = True
        End If
        ' With these values the first header click on start gives direction 2 (reversed), while
        ' the first click on end or mail gives 1.
        Sortierung_Start = 1
        Sortierung_End = 2
        Sortierung_Mail = 2
        Daten_aktualisieren(1, 1)
    End Sub

    Private Sub DGV_Backups_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles DGV_Backups.MouseDoubleClick
        ' SelectedIndex is -1 when nothing is selected, which guards the item lookup.
        If DGV_Backups.SelectedIndex >= 0 Then
            Dim row = DGV_Backups.Items.Item(DGV_Backups.SelectedIndex)
            Dim Details As New Details
            ' Indexes follow the row array layout: 5 message, 1 start, 3 end, 2 status, 6 ID.
            Details.TB_Details.Text = row(5)
            Details.TB_Start.Text = row(1)
            Details.TB_End.Text = row(3)
            Details.TB_Status.Text = row(2)
            Details.Update_ID = 999999
            Details.Update_ID = row(6)
            Details.ShowDialog()
        End If
    End Sub


    Private Sub DGV_Backups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DGV_Backups.SelectionChanged

    End Sub

    Private Sub DGV_Backups_Sorting(sender As Object, e As DataGridSortingEventArgs) Handles DGV_Backups.Sorting
        ' Each SortMemberPath match flips that column's direction between 1 and 2 and reloads, so
        ' repeated clicks alternate between load order and reversed order.
        If e.Column.SortMemberPath = "Sort_Start" Then
            If Sortierung_Start = 1 Then
                Sortierung_Start = 2
            Else
                Sortierung_Start = 1
            End If
            Daten_aktualisieren(1, Sortierung_Start)
        End If

        If e.Column.SortMemberPath = "Sort_End" Then
            If Sortierung_End = 1 Then
                Sortierung_End = 2
            Else
                Sortierung_End = 1
            End If
            Daten_aktualisieren(2, Sortierung_End)
        End If

        If e.Column.SortMemberPath = "Sort_Mail" Then
            If Sortierung_Mail = 1 Then
                Sortierung_Mail = 2
            Else
                Sortierung_Mail = 1
            End If
            Daten_aktualisieren(3, Sortierung_Mail)
        End If
    End Sub
End Class

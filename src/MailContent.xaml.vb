' Code-behind for a window that edits the subject and body templates of the success and failure
' backup mails. When the window's XAML builds the parameters button, the four text boxes are
' filled from CL_DB, and the record's id is kept in content_id. Save writes the text boxes back
' only when that id is positive. The two test buttons replace the placeholders with current
' values, load SMTP settings from CL_DB into a Testmail dialog and open it. The parameters button
' lists the supported placeholders in a Parameter dialog.
Imports System.Windows
Imports System.Windows.Controls

Public Class MailContent
    ''' <summary>
    ''' Stays 0 until the Initialized handler copies db.content_id, and Save does nothing while it
    ''' is not positive.
    ''' </summary>
    Public content_id As Integer
    Private Sub BT_Show_Parameters_Click(sender As Object, e As RoutedEventArgs) Handles BT_Show_Parameters.Click
        Dim parameter As New Parameter

        ' Column names are used again as string keys in every row assignment below, so renaming a
        ' column means changing each of those keys, including the spelling "Varible".
        Dim table = New DataTable
        table.Columns.Add("Color")
        table.Columns.Add("Varible")
        table.Columns.Add("Description")

        Dim row1 = table.NewRow()
        Dim row2 = table.NewRow()
        Dim row3 = table.NewRow()
        Dim row4 = table.NewRow()
        Dim row5 = table.NewRow()
        Dim row6 = table.NewRow()
        Dim row7 = table.NewRow()

        ' The Color value alternates between "1" and "2" from row to row.
        row1("Color") = "1"
        row1("Varible") = "$status$"
        row1("Description") = "Backup status (successfully, failed)"

        table.Rows.Add(row1)

        row2("Color") = "2"
        row2("Varible") = "$startdate$"
        row2("Description") = "Backup start date (20.01.2020)"

        table.Rows.Add(row2)

        row3("Color") = "1"
        row3("Varible") = "$enddate$"
        row3("Description") = "Backup end date (20.01.2020)"

        table.Rows.Add(row3)

        row4("Color") = "2"
        row4("Varible") = "$starttime$"
        row4("Description") = "Backup start time (20:00)"

        table.Rows.Add(row4)

        row5("Color") = "1"
        row5("Varible") = "$endtime$"
        row5("Description") = "Backup end time (22:00)"

        table.Rows.Add(row5)

        row6("Color") = "2"
        row6("Varible") = "$computername$"
        row6("Description") = "Name of the computer (Server01)"

        table.Rows.Add(row6)

        row7("Color") = "1"
        row7("Varible") = "$detail$"
        row7("Description") = "Dateil information about the status of the backup (only in body)"

        table.Rows.Add(row7)

        ' The grid is bound before ShowDialog, so the rows are already there when the modal dialog
        ' opens.
        parameter.DGV_Parameters.ItemsSource = table.DefaultView

        parameter.ShowDialog()

    End Sub


    Private Sub BT_Close_Click(sender As Object, e As RoutedEventArgs) Handles BT_Close.Click
        Close()
    End Sub

    Private Sub BT_Test_Failed_Click(sender As Object, e As RoutedEventArgs) Handles BT_Test_Failed.Click
        Dim testmail As New Testmail
        Dim db As New CL_DB

        Dim Subject As String = TB_Betreff_Fehler.Text
        Dim body As String = TB_Body_Fehler.Text

        ' Replace is case-sensitive by default, so "$Status$" stays as typed. Each placeholder
        ' reads DateTime.Now on its own, so start and end values can differ by a second. The
        ' subject never has $detail$ replaced, so it stays literal there.
        Subject = Replace(Subject, "$status$", "failed")
        Subject = Replace(Subject, "$startdate$", DateTime.Now.ToShortDateString)
        Subject = Replace(Subject, "$starttime$", DateTime.Now.ToLongTimeString)
        Subject = Replace(Subject, "$enddate$", DateTime.Now.ToShortDateString)
        Subject = Replace(Subject, "$endtime$", DateTime.Now.ToLongTimeString)
        Subject = Replace(Subject, "$computername$", My.Computer.Name)

        body = Replace(body, "$status$", "failed")
        body = Replace(body, "$startdate$", DateTime.Now.ToShortDateString)
        body = Replace(body, "$starttime$", DateTime.Now.ToLongTimeString)
        body = Replace(body, "$enddate$", DateTime.Now.ToShortDateString)
        body = Replace(body, "$endtime$", DateTime.Now.ToLongTimeString)
        body = Replace(body, "$computername$", My.Computer.Name)
        body = Replace(body, "$detail$", "Backup failed, because of....................")

        ' Must run before the db fields are copied below, because the copies read whatever this
        ' call has loaded.
        db.SMTP_Daten_auslesen()

        testmail.smtp_server = db.smtp_server
        testmail.smtp_user = db.smtp_user
        testmail.smtp_password = db.smtp_password
        testmail.from_name = db.from_name
        testmail.from_mail = db.from_mail
        testmail.Subject = Subject
        testmail.Body = body
        testmail.port = db.port
        testmail.ssl = db.ssl

        testmail.ShowDialog()
    End Sub

    ''' <summary>
    ''' Same sequence as the failure test, but it reads the OK text boxes and fills "successful" and
    ''' a success detail text.
    ''' </summary>
    Private Sub BT_Test_Success_Click(sender As Object, e As RoutedEventArgs) Handles BT_Test_Success.Click
        Dim testmail As New Testmail
        Dim db As New CL_DB

        Dim Subject As String = TB_Betreff_OK.Text
        Dim body As String = TB_Body_OK.Text

        Subject = Replace(Subject, "$status$", "successful")
        Subject = Replace(Subject, "$startdate$", DateTime.Now.ToShortDateString)
        Subject = Replace(Subject, "$starttime$", DateTime.Now.ToLongTimeString)
        Subject = Replace(Subject, "$enddate$", DateTime.Now.ToShortDateString)
        Subject = Replace(Subject, "$endtime$", DateTime.Now.ToLongTimeString)
        Subject = Replace(Subject, "$computername$", My.Computer.Name)

        body = Replace(body, "$status$", "successful")
        body = Replace(body, "$startdate$", DateTime.Now.ToShortDateString)
        body = Replace(body, "$starttime$", DateTime.Now.ToLongTimeString)
        body = Replace(body, "$enddate$", DateTime.Now.ToShortDateString)
        body = Replace(body, "$endtime$", DateTime.Now.ToLongTimeString)
        body = Replace(body, "$computername$", My.Computer.Name)
        body = Replace(body, "$detail$", "Backup was Successful, everthing is fine")

        db.SMTP_Daten_auslesen()

        testmail.smtp_server = db.smtp_server
        testmail.smtp_user = db.smtp_user
        testmail.smtp_password = db.smtp_password
        testmail.from_name = db.from_name
        testmail.from_mail = db.from_mail
        testmail.Subject = Subject
        testmail.Body = body
        testmail.port = db.port
        testmail.ssl = db.ssl

        testmail.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs once when the button is initialized while the window's XAML loads, and this is where
    ''' the stored templates are read in.
    ''' </summary>
    Private Sub BT_Show_Parameters_Initialized(sender As Object, e As EventArgs) Handles BT_Show_Parameters.Initialized
        Dim db As New CL_DB

        db.Mail_Content_auslesen()

        TB_Betreff_OK.Text = db.Betreff_OK
        TB_Body_OK.Text = db.Body_OK
        TB_Betreff_Fehler.Text = db.Betreff_Fehler
        TB_Body_Fehler.Text = db.Body_Fehler
        content_id = db.content_id
    End Sub

    Private Sub BT_Save_Click(sender As Object, e As RoutedEventArgs) Handles BT_Save.Click
        Dim db As New CL_DB

        ' A content_id of 0 means no record id came back from the database on load, so the handler
        ' quietly skips saving and shows no message.
        If content_id > 0 Then
            db.Betreff_OK = TB_Betreff_OK.Text
            db.Body_OK = TB_Body_OK.Text
            db.Betreff_Fehler = TB_Betreff_Fehler.Text
            db.Body_Fehler = TB_Body_Fehler.Text
            ' The id loaded at startup is passed back so that Mail_Content_update can use it to
            ' find which stored record to change.
            db.content_id = content_id

            db.Mail_Content_update()

            MsgBox("Data has been saved")
        End If
    End Sub

End Class

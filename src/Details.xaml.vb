' Window showing one backup run's status, start and end times and details, from which the user can
' close it or send a mail about that run. The send handler chooses the success or failure subject
' and body templates from CL_DB by the status text and fills in their $…$ placeholders from the
' text boxes and the computer name. It then copies the SMTP settings from CL_DB into a Testmail
' window and shows that window modally. Update_ID is read only by the send handler, which passes
' it on unless it equals 999999.
Imports System.Windows

Class Details

    Public Update_ID As Integer

  
    Private Sub BT_Close_Click(sender As Object, e As RoutedEventArgs) Handles BT_Close.Click

        Me.Close()


    End Sub
   
  
    Private Sub BT_Mailsend_Click(sender As Object, e As RoutedEventArgs) Handles BT_Mailsend.Click

        Dim Fenster_Testmail As New Testmail
        Dim CL_Sql As New CL_DB

        Dim Body As String = ""
        Dim Subject As String = ""


        ' The match is exact, so any other status text, including empty or differently cased text,
        ' gets the failure templates.
        If TB_Status.Text = "Backup Successful" Then

            Subject = CL_Sql.Betreff_Auslesen(True)
            Body = CL_Sql.Body_Auslesen(True)

            Subject = Replace(Subject, "$status$", "successful")
            Body = Replace(Body, "$status$", "successful")

        Else

            Subject = CL_Sql.Betreff_Auslesen(False)
            Body = CL_Sql.Body_Auslesen(False)

            Subject = Replace(Subject, "$status$", "failed")
            Body = Replace(Body, "$status$", "failed")


        End If

        ' CDate parses the box text with the current culture and throws if it is not a valid date,
        ' so no mail window opens.
        Subject = Replace(Subject, "$startdate$", CDate(TB_Start.Text).ToShortDateString)
        Subject = Replace(Subject, "$starttime$", CDate(TB_Start.Text).ToLongTimeString)
        Subject = Replace(Subject, "$enddate$", CDate(TB_End.Text).ToShortDateString)
        Subject = Replace(Subject, "$endtime$", CDate(TB_End.Text).ToLongTimeString)
        Subject = Replace(Subject, "$computername$", My.Computer.Name)


        Body = Replace(Body, "$startdate$", CDate(TB_Start.Text).ToShortDateString)
        Body = Replace(Body, "$starttime$", CDate(TB_Start.Text).ToLongTimeString)
        Body = Replace(Body, "$enddate$", CDate(TB_End.Text).ToShortDateString)
        Body = Replace(Body, "$endtime$", CDate(TB_End.Text).ToLongTimeString)
        Body = Replace(Body, "$computername$", My.Computer.Name)
        ' Only the body takes the $detail$ placeholder, so the subject keeps it as literal text.
        Body = Replace(Body, "$detail$", TB_Details.Text)

        ' This call must come before the copies below, since they read the fields it fills.
        CL_Sql.SMTP_Daten_auslesen()
        Fenster_Testmail.smtp_server = CL_Sql.smtp_server
        Fenster_Testmail.smtp_user = CL_Sql.smtp_user
        Fenster_Testmail.smtp_password = CL_Sql.smtp_password
        Fenster_Testmail.from_name = CL_Sql.from_name
        Fenster_Testmail.from_mail = CL_Sql.from_mail

        Fenster_Testmail.Subject = Subject
        Fenster_Testmail.Body = Body
        Fenster_Testmail.port = CStr(CL_Sql.port)
        Fenster_Testmail.ssl = CL_Sql.ssl


        ' Any value other than 999999, including the field's default 0, also passes db_update 5
        ' and the ID to Testmail.
        If Update_ID <> 999999 Then

            Fenster_Testmail.db_update = 5
            Fenster_Testmail.Update_ID = Update_ID

        End If

        Fenster_Testmail.ShowDialog()

    End Sub
End Class

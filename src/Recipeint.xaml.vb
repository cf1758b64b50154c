Imports System.Windows

''' <summary>
''' Window for the recipients of the notification mails.
''' </summary>
Public Class Recipeint

    ''' <summary>
    ''' Fills the list once, when the window is built.
    ''' </summary>
    Private Sub Window_Initialized(sender As Object, e As EventArgs)
        Liste_laden()
    End Sub

    'Gespeicherte Empfaenger anzeigen
    Private Sub Liste_laden()
        Dim db As New CL_DB
        db.To_Mails_auslesen()
        LB_Mails.Items.Clear()
        ' Loops up to to_mail_counter so the empty placeholder slot is not listed.
        For i = 0 To db.to_mail_counter - 1
            LB_Mails.Items.Add(db.to_mail(i))
        Next
    End Sub

    Private Sub BT_Add_Click(sender As Object, e As RoutedEventArgs) Handles BT_Add.Click
        Dim mail As New CL_Mail
        ' Only addresses that pass CheckMail are stored. Duplicates are not rejected.
        If mail.CheckMail(TXB_Mail.Text) Then
            Dim db As New CL_DB
            db.To_Mail_hinzufuegen(TXB_Mail.Text)
            ' Reloads from the file so the list shows what was actually saved.
            Liste_laden()
        Else
            MsgBox("Please check the E-Mail address!")
        End If
    End Sub

    Private Sub BT_Delete_Click(sender As Object, e As RoutedEventArgs) Handles BT_Delete.Click
        If LB_Mails.SelectedItem IsNot Nothing Then
            Dim db As New CL_DB
            ' Removes every row that has the selected address.
            db.To_Mail_loeschen(LB_Mails.SelectedItem)
            Liste_laden()
        End If
    End Sub

    Private Sub BT_Close_Click(sender As Object, e As RoutedEventArgs) Handles BT_Close.Click
        Me.Close()
    End Sub
End Class

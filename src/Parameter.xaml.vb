Imports System.Windows

''' <summary>
''' Shows the placeholders that MailContent puts into DGV_Parameters.
''' </summary>
Public Class Parameter

    Private Sub BT_Close_Click(sender As Object, e As RoutedEventArgs) Handles BT_Close.Click
        Me.Close()
    End Sub
End Class

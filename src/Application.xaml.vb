''' <summary>
''' Empty application class that adds no members to the WPF application.
''' </summary>
Class Application

End Class

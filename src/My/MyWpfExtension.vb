Namespace My
    ''' <summary>
    ''' My.Windows for this WPF program: the windows that are open.
    ''' </summary>
    <HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Windows As New MyWindows
    End Module

    Friend NotInheritable Class MyWindows
        'Das offene Hauptfenster, kein neues
        Public ReadOnly Property MainWindow As Global.ChefsWindowsBackupNotification_GUI.MainWindow
            Get
                Return Global.System.Windows.Application.Current.MainWindow
            End Get
        End Property
    End Class
End Namespace

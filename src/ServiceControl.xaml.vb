' Shows whether the Windows service named in Dienstname is running, and lets the user start, stop
' or restart it. Status_ausgabe sets the label text and colour from Dienst_pruefen; it runs at
' initialisation, on each timer tick and after each button action. Each button makes its own
' ServiceController and checks the service through the two enumeration helpers before calling
' Start or Stop. Starting and restarting block the UI thread while they wait, and DoEvents flushes
' pending rendering during a restart.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class ServiceControl

    Public Dienstname As String = "Chef-BackupNotification"

    ''' <summary>
    ''' T starts disabled. Window_Initialized enables it, and from then on T_Tick re-reads the
    ''' status every second until Window_Closed stops it.
    ''' </summary>
    Private WithEvents T As New System.Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 1), .IsEnabled = False}
    Private Sub BT_Close_Click(sender As Object, e As RoutedEventArgs) Handles BT_Close.Click
        Me.Close()
    End Sub
    Private Sub T_Tick(sender As Object, e As EventArgs) Handles T.Tick
        Status_ausgabe()
    End Sub
    ''' <summary>
    ''' Returns True only when a service with this exact name is in the installed-service list and
    ''' sc reports Running. sc.Status is read only after the name is found, so a missing service
    ''' gives False and not an exception from the controller.
    ''' </summary>
    Public Function Dienst_pruefen(ByVal Dienstname As String) As Boolean
        Dim result As Boolean = False
        Dim sc As New ServiceProcess.ServiceController(Dienstname)
        Dim services() As ServiceProcess.ServiceController = ServiceController.GetServices
        For Each service In services
            If service.ServiceName = Dienstname Then
                If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    result = True
                End If
            End If
            service.Dispose()
        Next
        sc.Dispose()
        Return result
    End Function
    ''' <summary>
    ''' Uses the same enumeration as Dienst_pruefen but ignores the status, so a stopped service
    ''' still gives True.
    ''' </summary>
    Public Function Dienst_existiert(ByVal Dienstname As String) As Boolean
        Dim result As Boolean = False
        Dim services() As ServiceProcess.ServiceController = ServiceController.GetServices
        For Each service In services
            If service.ServiceName = Dienstname Then
                result = True
            End If
        Next
        Return result
    End Function

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        T.Stop()

    End Sub

    Private Sub BT_Close_Initialized(sender As Object, e As EventArgs) Handles BT_Close.Initialized
    End Sub


    Private Sub Window_Initialized(sender As Object, e As EventArgs)
        Status_ausgabe()
        If T.IsEnabled = False Then
            T.IsEnabled = True
        End If
    End Sub
    Private Sub Status_ausgabe()
        If Dienst_pruefen(Dienstname) = True Then
            LB_Status.Content = "Service is running"
            LB_Status.Background = Brushes.LightGreen
        Else
            LB_Status.Content = "Service stopped"
            LB_Status.Background = Brushes.LightSalmon
        End If
    End Sub

    Private Sub BT_StartService_Click(sender As Object, e As RoutedEventArgs) Handles BT_StartService.Click
        Dim sc As New System.ServiceProcess.ServiceController(Dienstname)
        If Dienst_pruefen(Dienstname) = False Then
            If Dienst_existiert(Dienstname) = True Then
                sc.Start()
            End If
        End If
        ' Blocks the UI thread for one second so the service has time to change state before the
        ' label is read again. A service that takes longer still shows as stopped until the next
        ' tick.
        Thread.Sleep(1000)
        Status_ausgabe()
    End Sub

    Private Sub BT_RestartService_Click(sender As Object, e As RoutedEventArgs) Handles BT_RestartService.Click
        Dim sc As New System.ServiceProcess.ServiceController(Dienstname)
        ' And evaluates both calls, so the service list is enumerated twice.
        If Dienst_pruefen(Dienstname) = True And Dienst_existiert(Dienstname) = True Then
            sc.Stop()
            Status_ausgabe()
            ' Processes pending dispatcher work so the label change is drawn before the thread
            ' waits for the service to stop.
            DoEvents()
            ' This wait has no timeout, so the window stays frozen until the service reaches
            ' Stopped.
            sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
            sc.Start()
        Else
            If Dienst_existiert(Dienstname) = True Then
                sc.Start()
            End If
        End If
        Thread.Sleep(1000)
        Status_ausgabe()
    End Sub
    ''' <summary>
    ''' Queues ExitFrame at Background priority and pushes a nested frame. The dispatcher runs all
    ''' queued work of higher priority, including rendering, and then ExitFrame ends the frame so
    ''' the call returns.
    ''' </summary>
    Public Sub DoEvents()
        Dim frame As DispatcherFrame = New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), frame)
        Dispatcher.PushFrame(frame)
    End Sub
    Public Function ExitFrame(ByVal f As Object) As Object
        CType(f, DispatcherFrame).Continue = False
        Return Nothing
    End Function
    Private Sub BT_StopService_Click(sender As Object, e As RoutedEventArgs) Handles BT_StopService.Click
        Dim sc As New System.ServiceProcess.ServiceController(Dienstname)
        If Dienst_pruefen(Dienstname) = True And Dienst_existiert(Dienstname) = True Then
            sc.Stop()
        End If
        Status_ausgabe()
    End Sub

End Class

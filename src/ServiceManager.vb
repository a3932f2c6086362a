Imports System.Security.Principal
Imports System.ServiceProcess
''' <summary>
''' Tools for starting and stopping the service
''' </summary>
Public Class ServiceManager

    ''' <summary>
    ''' The name TicketingService gives itself, which IsServiceRunning and frmStartStopService
    ''' look it up by. ServiceController throws when reading Status if no service of this name is
    ''' installed.
    ''' </summary>
    Public Const SERVICE_NAME As String = "LineQueueTicketingService"

    ''' <summary>
    ''' Triggers a process to start this service and stop execution of the current process
    ''' We use this to start the service in elevated rights, since we don't know where we're stopping from
    ''' </summary>
    Public Shared Sub TriggerServiceStart()

        Dim strPath As String = Process.GetCurrentProcess().MainModule.FileName
        ' The "runas" verb relies on UseShellExecute, which is the .NET Framework default. It
        ' raises a UAC prompt, and declining that prompt makes Process.Start throw Win32Exception.
        Process.Start(New ProcessStartInfo(strPath) With {.Verb = "runas", .Arguments = "-start"})

    End Sub

    ''' <summary>
    ''' Starts the service (run this elevated)
    ''' </summary>
    Public Shared Sub StartService(Optional fOwner As IWin32Window = Nothing)

        ' Controlling a service needs administrator rights. Without them, this executable is
        ' relaunched elevated with the given argument instead.
        If IsAdministrator() Then

            ' We're admin, so start it directly
            Using fStartService As New frmStartStopService()
                fStartService.Action = ServiceStartStopMode.StartService
                ' With an owner, the form is shown modally over an existing window. When called
                ' from Main there is no message loop yet, so Application.Run provides one.
                If fOwner IsNot Nothing Then
                    fStartService.ShowDialog(fOwner)
                Else
                    Application.Run(fStartService)
                End If
            End Using

        Else

            ' We're not admin, so re-run the app as admin and put the service start logic in there
            RunElevated("-start")

        End If

    End Sub

    ''' <summary>
    ''' Stops the service (run this elevated)
    ''' </summary>
    Public Shared Sub StopService(Optional fOwner As IWin32Window = Nothing)

        If IsAdministrator() Then

            ' We're admin, so stop it directly
            Using fStopService As New frmStartStopService()
                fStopService.Action = ServiceStartStopMode.StopService
                If fOwner IsNot Nothing Then
                    fStopService.ShowDialog(fOwner)
                Else
                    Application.Run(fStopService)
                End If
            End Using

        Else

            ' We're not admin, so re-run the app as admin and put the service stop logic in there
            RunElevated("-stop")

        End If

    End Sub

    ''' <summary>
    ''' Determines whether the user is an administrator
    ''' </summary>
    ''' <returns>True if the user is an administrator, false otherwise</returns>
    Public Shared Function IsAdministrator()

        ' Get our principal
        Dim idCurrent As WindowsIdentity = WindowsIdentity.GetCurrent()
        ' Under UAC, IsInRole returns False for an administrator whose token is not elevated, so
        ' such a user still goes through RunElevated.
        Return New WindowsPrincipal(idCurrent).IsInRole(WindowsBuiltInRole.Administrator)

    End Function

    ''' <summary>
    ''' Checks if the service is running
    ''' </summary>
    ''' <returns>True if the service is not stopped, false otherwise</returns>
    Public Shared Function IsServiceRunning() As Boolean

        Using scService As New ServiceController() With {.ServiceName = SERVICE_NAME}
            ' Any state other than Stopped, including StartPending and StopPending, counts as
            ' running.
            Return scService.Status <> ServiceControllerStatus.Stopped
        End Using

    End Function

    ''' <summary>
    ''' Runs the application elevated
    ''' </summary>
    ''' <param name="strArguments">The arguments to use</param>
    Private Shared Sub RunElevated(strArguments As String)

        Dim strPath As String = Process.GetCurrentProcess().MainModule.FileName
        Process.Start(New ProcessStartInfo(strPath) With {.Verb = "runas", .Arguments = strArguments})

    End Sub

    ' Block instantiation
    Private Sub New()
    End Sub

End Class

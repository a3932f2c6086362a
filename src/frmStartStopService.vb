Imports System.ServiceProcess
Imports Valtatia.Logging

''' <summary>
''' Starts or stops the installed service when shown, waits for it to reach the new state and
''' shows the result or the error.
''' </summary>
Public Class frmStartStopService

    Public Property Action As ServiceStartStopMode

    Private Async Sub frmStartStopService_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim blnStart As Boolean = (Action = ServiceStartStopMode.StartService)
        Dim strVerb As String = If(blnStart, "start", "stop")
        lblStatus.Text = If(blnStart, "Starting service...", "Stopping service...")
        Try
            ' The wait runs off the UI thread so the form keeps painting.
            Await Task.Run(Sub() ChangeServiceState(blnStart))
            lblStatus.Text = If(blnStart, "Service started.", "Service stopped.")
        Catch ex As Exception
            Log.LogError($"Failed to {strVerb} service. {ex.GetType().Name}: {ex.Message}", ex)
            lblStatus.Text = $"Failed to {strVerb} service: {ex.Message}"
        End Try
        btnClose.Enabled = True
    End Sub

    Private Shared Sub ChangeServiceState(blnStart As Boolean)
        Using scService As New ServiceController(ServiceManager.SERVICE_NAME)
            If blnStart Then
                scService.Start()
                scService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            Else
                scService.Stop()
                scService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
            End If
        End Using
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class

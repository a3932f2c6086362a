''' <summary>
''' Edits modMain.Settings in a property grid. OK saves them and closes with DialogResult.OK, which
''' debug mode checks; Cancel closes without saving.
''' </summary>
Public Class frmConfig

    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        pgSettings.SelectedObject = Settings
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Settings.SaveSettings()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnStartService_Click(sender As Object, e As EventArgs) Handles btnStartService.Click
        ServiceManager.StartService(Me)
    End Sub

    Private Sub btnStopService_Click(sender As Object, e As EventArgs) Handles btnStopService.Click
        ServiceManager.StopService(Me)
    End Sub

    Private Sub btnDebug_Click(sender As Object, e As EventArgs) Handles btnDebug.Click
        ' The debug console runs the daemon on the settings as they stand in the grid.
        Using fDebug As New frmDebug()
            fDebug.ShowDialog(Me)
        End Using
    End Sub

End Class

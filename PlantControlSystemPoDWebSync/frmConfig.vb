''' <summary>
''' Shows Settings in a property grid. OK saves through SaveSettings and closes; Cancel closes
''' without calling SaveSettings.
''' </summary>
Public Class frmConfig
    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        pgSettings.SelectedObject = Settings
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        Close()
    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click
        Settings.SaveSettings()
        Close()
    End Sub
End Class

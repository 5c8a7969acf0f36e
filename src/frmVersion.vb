''' <summary>
''' Once shown, runs Init, GetLastVersion and Update in order, then closes.
''' </summary>
Public Class frmVersion
    Private Sub frmVersion_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Version.Init()
        Version.GetLastVersion()
        Version.Update()
        Me.Close()
    End Sub
End Class

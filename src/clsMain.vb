' What the calling application uses to show the sync settings
Public Class clsMain

    Public ConnectionString As String

    Public Sub ShowSyncSetting()
        gs_ConnectString = ConnectionString
        Dim frmSettings As New frmSyncSettings
        frmSettings.ShowDialog()
    End Sub

End Class

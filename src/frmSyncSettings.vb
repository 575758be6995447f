' The sync settings: the QuickBooks company file that the sync works with
Public Class frmSyncSettings
    Inherits Form

    ''' <summary>
    ''' Label and text box have no WithEvents because no handler listens to them; the path is read
    ''' from txtCompanyFile.Text only when OK is clicked.
    ''' </summary>
    Friend lblCompanyFile As New Label With {.Text = "QuickBooks company file:",
        .Location = New Point(12, 12), .AutoSize = True}
    Friend txtCompanyFile As New TextBox With {.Location = New Point(12, 34), .Size = New Size(360, 20)}
    Friend WithEvents cmdBrowse As New Button With {.Text = "Browse...", .Location = New Point(380, 32)}
    Friend WithEvents cmdOK As New Button With {.Text = "OK", .Location = New Point(218, 70)}
    ''' <summary>
    ''' Only Cancel has a DialogResult, so a Cancel click closes the modal dialog without saving,
    ''' while OK closes only after its handler has saved.
    ''' </summary>
    Friend WithEvents cmdCancel As New Button With {.Text = "Cancel", .Location = New Point(299, 70),
        .DialogResult = DialogResult.Cancel}
    Friend WithEvents cmdHelp As New Button With {.Text = "Help", .Location = New Point(380, 70)}

    Public Sub New()
        ' gf_GetSettings below reads the database named by gs_ConnectString, so that global must
        ' be set before New, as ShowSyncSetting does.
        Text = gs_AppName & " QuickBooks Sync Settings"
        ClientSize = New Size(467, 104)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        cmdHelp.Visible = gs_HelpURL <> ""
        Controls.AddRange({lblCompanyFile, txtCompanyFile, cmdBrowse, cmdOK, cmdCancel, cmdHelp})
        ' The key "" & "QBSYNC_COMPANYFILE" is the one fp_ConnectToQB reads, so the path saved
        ' here is the file every sync opens.
        txtCompanyFile.Text = gf_GetSettings("", "QBSYNC_COMPANYFILE", "")
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowse.Click
        Dim dlgOpen As New OpenFileDialog With {.FileName = txtCompanyFile.Text,
            .Filter = "QuickBooks company files (*.qbw)|*.qbw|All files (*.*)|*.*"}
        ' A cancelled file dialog leaves the text as it was.
        If dlgOpen.ShowDialog(Me) = DialogResult.OK Then txtCompanyFile.Text = dlgOpen.FileName
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        gf_WriteSettings("", "QBSYNC_COMPANYFILE", txtCompanyFile.Text)
        ' Set after the write, since setting DialogResult on a modal form closes it.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdHelp.Click
        Process.Start(gs_HelpURL)
    End Sub

End Class

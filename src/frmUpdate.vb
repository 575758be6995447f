' Tells of a newer version: what is new, and a link to the change log
Public Class frmUpdate
    Inherits Form

    Friend txtMessage As New RichTextBox With {.ReadOnly = True, .Location = New Point(12, 12),
        .Size = New Size(460, 260)}
    ''' <summary>
    ''' The address opened comes from lblLink.Tag, which whoever shows the form must fill; the link
    ''' text holds none.
    ''' </summary>
    Friend WithEvents lblLink As New LinkLabel With {.Text = "Change log", .Location = New Point(12, 282),
        .AutoSize = True}
    ''' <summary>
    ''' DialogResult OK lets this button close the modal form with no handler, and AcceptButton
    ''' gives Enter the same effect.
    ''' </summary>
    Friend WithEvents cmdOK As New Button With {.Text = "OK", .Location = New Point(397, 280),
        .DialogResult = DialogResult.OK}

    Public Sub New()
        Text = gs_AppName & " QuickBooks Sync Tool Update"
        ClientSize = New Size(484, 316)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = cmdOK
        Controls.AddRange({txtMessage, lblLink, cmdOK})
    End Sub

    Private Sub lblLink_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) _
        Handles lblLink.LinkClicked
        Process.Start(CStr(lblLink.Tag))
    End Sub

End Class

' Progress window of downloads and of the sync, with a Cancel button
Public Class msgForm
    Inherits Form

    ''' <summary>
    ''' Text2 takes the caption from fp_ShowProgress; txtProg takes the "n of total" text from
    ''' fp_Cancelled.
    ''' </summary>
    Friend Text2 As New Label With {.Location = New Point(12, 12), .Size = New Size(360, 20)}
    Friend txtProg As New Label With {.Location = New Point(12, 36), .Size = New Size(360, 20)}
    Friend pbProg As New ProgressBar With {.Location = New Point(12, 60), .Size = New Size(360, 20)}
    ''' <summary>
    ''' Cancel neither closes the form nor has a DialogResult: it only sets the flag, the loop stops
    ''' at its next fp_Cancelled check, and fp_EndSync closes the form.
    ''' </summary>
    Friend WithEvents cmdCancel As New Button With {.Text = "Cancel", .Location = New Point(297, 90)}

    Public Sub New()
        Text = gs_AppName
        ClientSize = New Size(384, 124)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        Controls.AddRange({Text2, txtProg, pbProg, cmdCancel})
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        gb_CancelPressed = True
    End Sub

End Class

Imports AOQBClient2011Net

' The tests show forms and share the program's globals: one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The update check of every start, gp_GetUpdates(True), from a network update folder of the test's own
Public Class UpdateTests

    <Fact>
    Public Sub NewerVersionWithLowerMinorAndMakeIsOffered()
        Dim strFolder As String =
            Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        ' 2.0.0 against the program's own 1.0.0
        File.WriteAllText(Path.Combine(strFolder, "AOQB2011Updates.txt"),
            String.Join(vbCrLf, {"Major", "2", "Minor", "0", "Make", "0", "URL", "", "Critical", "0"}))
        File.WriteAllText(Path.Combine(strFolder, "AOQB2011Update.exe"), "")
        gs_AutoUpdateFolder = strFolder
        Dim bOffered As Boolean = False
        Dim tmrClose As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler tmrClose.Tick,
            Sub()
                For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
                    bOffered = bOffered OrElse TypeOf frmOpen Is frmUpdate
                    frmOpen.Close()
                Next
            End Sub
        gp_GetUpdates(True)
        tmrClose.Dispose()
        Directory.Delete(strFolder, True)
        Assert.True(bOffered)
    End Sub

End Class

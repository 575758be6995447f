Imports System.Data.OleDb
Imports AOQBClient2011Net

' The sync as mdlMain runs it (in a batch, so that no message waits), on a database made from
' src/AODatabase.sql and a company file of each test's own
Public Class QBSyncTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder, database and
    ''' company file, all deleted in Dispose.
    ''' </summary>
    Private ReadOnly m_strFolder As String =
        Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly m_strCompanyFile As String = Path.Combine(m_strFolder, "company.qbw")

    Public Sub New()
        ' An empty file lets the connection find DBF; SQLite treats a zero-length file as an empty
        ' database, and the schema script then fills it.
        File.WriteAllBytes(Path.Combine(m_strFolder, "ao.db"), {})
        ' DBF points at the file just made, so ENG is not needed to find it.
        gs_ConnectString = "Provider=SAOLEDB.11;UID=dba;Pwd=sql;ENG=ao;DBF=" & Path.Combine(m_strFolder, "ao.db")
        fp_Query(File.ReadAllText("AODatabase.sql"))
        ' A fresh bridge per test, so no company document stays open from another test.
        g_objAOQB = New AOQBClient2011.CAOQBBridge
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_strFolder, True)
    End Sub

    Private Function fp_Query(ByVal strSQL As String) As Object
        Dim cn As New OleDbConnection(gs_ConnectString)
        cn.Open()
        Dim cmd As New OleDbCommand(strSQL, cn)
        fp_Query = cmd.ExecuteScalar()
        cn.Close()
    End Function

    <Fact>
    Public Sub GetAddsQuickBooksRecordsThenUpdatesThem()
        ' The Vendor element is ignored because type 0 reads only Employee elements; the
        ' apostrophe in the name would break SQL if values were not passed as parameters.
        File.WriteAllText(m_strCompanyFile, "<Company><Employee><ListID>E1</ListID><Name>Ann O'Neil</Name></Employee>" &
            "<Employee><ListID>E2</ListID><Name>Bob</Name></Employee><Vendor><ListID>V1</ListID><Name>Vic</Name></Vendor></Company>")
        gf_WriteSettings("", "QBSYNC_COMPANYFILE", m_strCompanyFile)
        ' bAll is True so no closing message box waits for a click.
        GetDataFromQB(0, "", True, False)
        File.WriteAllText(m_strCompanyFile, File.ReadAllText(m_strCompanyFile).Replace("Bob", "Robert"))
        ' The second run finds E2 by qb_id and updates it instead of adding a row, so the count
        ' stays 2.
        GetDataFromQB(0, "", True, False)
        ' 2L because SQLite returns Count(*) as a Long.
        Assert.Equal(2L, fp_Query("SELECT Count(*) FROM Employees"))
        Assert.Equal("Ann O'Neil", fp_Query("SELECT Name FROM Employees WHERE qb_id = 'E1'"))
        Assert.Equal("Robert", fp_Query("SELECT Name FROM Employees WHERE qb_id = 'E2'"))
    End Sub

    <Fact>
    Public Sub SendAddsNewRowsToQuickBooksOnce()
        gf_WriteSettings("", "QBSYNC_COMPANYFILE", m_strCompanyFile)
        ' The new row's qb_id is NULL, so SendDataToQB picks it.
        fp_Query("INSERT INTO Clients (Name) VALUES ('Acme')")
        SendDataToQB(2, "", True, False)
        ' The first send filled qb_id, so this one finds no rows and the list keeps one customer.
        SendDataToQB(2, "", True, False)
        ' Reloads the file that AddRecord saved.
        g_objAOQB.ConnectToQB(True, m_strCompanyFile)
        Dim colCustomers = g_objAOQB.GetList("Customer")
        Assert.Single(colCustomers)
        Assert.Equal("Acme", colCustomers(0)("Name"))
        Assert.Equal(colCustomers(0)("ListID"), fp_Query("SELECT qb_id FROM Clients"))
    End Sub

    <Fact>
    Public Sub SendAllSendsExpenseEntries()
        gf_WriteSettings("", "QBSYNC_COMPANYFILE", m_strCompanyFile)
        fp_Query("INSERT INTO ExpenseEntries (Employee, Amount) VALUES ('Ann', 12.5)")
        ' SendAll ends the program, and its last send waits on a message: it runs apart until the entry is sent
        Dim prcSync As Process = Process.Start("mono",
            """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AOQBClient2011Net.exe") & """ ""SendAll?" & gs_ConnectString & """")
        Dim objID As Object = DBNull.Value
        ' Up to 120 polls half a second apart, about a minute in all.
        For intTry As Integer = 1 To 120
            Threading.Thread.Sleep(500)
            Try
                ' The query can fail while the other process holds the database; the error is
                ' dropped and the poll retried.
                objID = fp_Query("SELECT qb_id FROM ExpenseEntries")
            Catch ex As Exception
            End Try
            If Not IsDBNull(objID) Then Exit For
        Next
        ' Killed, since the process waits on its last message.
        prcSync.Kill()
        g_objAOQB.ConnectToQB(True, m_strCompanyFile)
        ' Single throws unless the Bill list holds exactly one record, whose ListID must equal the
        ' stored qb_id.
        Assert.Equal(objID, g_objAOQB.GetList("Bill").Single()("ListID"))
    End Sub

    <Fact>
    Public Sub SyncSettingsOKStoresTheCompanyFileThatTheSyncReads()
        File.WriteAllText(m_strCompanyFile, "<Company><Customer><ListID>C1</ListID><Name>Acme</Name></Customer></Company>")
        Dim frmSettings As New frmSyncSettings
        ' Shown so the OK button can take PerformClick, which only raises Click on a button that
        ' can be selected.
        frmSettings.Show()
        frmSettings.txtCompanyFile.Text = m_strCompanyFile
        frmSettings.cmdOK.PerformClick()
        frmSettings.Close()
        Assert.Equal(m_strCompanyFile, gf_GetSettings("", "QBSYNC_COMPANYFILE", ""))
        ' The sync reads the same key the OK click wrote, so customer C1 lands in Clients.
        GetDataFromQB(2, "", True, False)
        Assert.Equal("C1", fp_Query("SELECT qb_id FROM Clients WHERE Name = 'Acme'"))
    End Sub

    <Fact>
    Public Sub MissingSettingReadsAsDefaultAndWritingAddsIt()
        ' Removed first so the test doesn't depend on whether the schema adds the row.
        fp_Query("DELETE FROM AOSTable WHERE ParamName = 'AOQB_CANCELPRESSED'")
        Assert.Equal("0", gf_GetSettings("", "AOQB_CANCELPRESSED", "0"))
        ' The row is missing, so the UPDATE touches nothing and the INSERT adds it.
        gf_WriteSettings("", "AOQB_CANCELPRESSED", "1")
        Assert.Equal("1", gf_GetSettings("", "AOQB_CANCELPRESSED", "0"))
    End Sub

End Class

Imports System.Data.OleDb

Module mdlQBSync
    ' Moves records between QuickBooks and the AO database

    ' The QuickBooks list and the AO table of each type of record, by the type's number
    Private ReadOnly mvstrQBLists As String() = {"Employee", "Vendor", "Customer", "Job", "ItemService",
        "ItemOtherCharge", "", "Bill", "TimeTracking", "Invoice", "ReceivePayment", "", "", "", "CreditMemo"}
    Private ReadOnly mvstrAOTables As String() = {"Employees", "Vendors", "Clients", "Projects", "Activities",
        "Expenses", "", "ExpenseEntries", "TimeEntries", "Invoices", "Payments", "", "", "", "CreditMemos"}

    ' Each QuickBooks record of the type updates the AO row whose qb_id is its ListID, else is added
    Public Sub GetDataFromQB(ByVal intType As Integer, ByVal strListID As String, ByVal bAll As Boolean,
                             ByVal bSilent As Boolean)
        ' The table is looked up before connecting, so an out-of-range type throws before
        ' QuickBooks is opened.
        Dim strTable As String = mvstrAOTables(intType)
        If Not fp_ConnectToQB(bAll) Then Exit Sub
        Dim colRecords As List(Of Dictionary(Of String, String)) = g_objAOQB.GetList(mvstrQBLists(intType))
        Dim cn As New OleDbConnection(gs_ConnectString)
        cn.Open()
        ' WHERE 1 = 0 returns no rows but still gives the table's column names, so only fields
        ' that are both table columns and record keys get written.
        Dim rdr As OleDbDataReader = New OleDbCommand("SELECT * FROM " & strTable & " WHERE 1 = 0", cn).ExecuteReader()
        Dim vstrColumns As String() = Enumerable.Range(0, rdr.FieldCount).Select(AddressOf rdr.GetName).ToArray()
        rdr.Close()
        Dim objProg As msgForm = fp_ShowProgress("Getting " & strTable & " from QuickBooks:", colRecords.Count)
        Dim intCount As Integer = 0
        For Each colRecord As Dictionary(Of String, String) In colRecords
            If fp_Cancelled(objProg, intCount) Then Exit For
            ' id is kept out so the AO key is never written, and qb_id is left out here and added
            ' once, last, below.
            Dim colFields As List(Of String) =
                vstrColumns.Where(Function(strColumn) strColumn <> "id" AndAlso strColumn <> "qb_id" AndAlso
                                      colRecord.ContainsKey(strColumn)).ToList()
            colFields.Add("qb_id")
            ' A record with no ListID key throws here.
            colRecord("qb_id") = colRecord("ListID")
            Dim cmd As New OleDbCommand("SELECT Count(*) FROM " & strTable & " WHERE qb_id = ?", cn)
            cmd.Parameters.AddWithValue("qb_id", colRecord("ListID"))
            ' Count(*) comes back as an Object and is compared to 0 late-bound.
            Dim bExists As Boolean = cmd.ExecuteScalar() > 0
            If bExists Then
                ' E.g. fields Name and qb_id on Employees give "UPDATE Employees SET Name = ?,
                ' qb_id = ? WHERE qb_id = ?".
                cmd.CommandText = "UPDATE " & strTable & " SET " & String.Join(" = ?, ", colFields) & " = ? WHERE qb_id = ?"
            Else
                ' The same fields give "INSERT INTO Employees (Name, qb_id) VALUES (?, ?)".
                cmd.CommandText = "INSERT INTO " & strTable & " (" & String.Join(", ", colFields) & ") VALUES (" &
                    String.Join(", ", colFields.Select(Function(strField) "?")) & ")"
            End If
            ' Drops the Count query's qb_id value; values are then added in colFields order to
            ' match the ? markers, with the update's WHERE value added last.
            cmd.Parameters.Clear()
            For Each strField As String In colFields
                cmd.Parameters.AddWithValue(strField, colRecord(strField))
            Next
            If bExists Then cmd.Parameters.AddWithValue("qb_id", colRecord("ListID"))
            cmd.ExecuteNonQuery()
            ' Counts only written records; a Cancel stops before the next record is touched.
            intCount += 1
        Next
        cn.Close()
        fp_EndSync(objProg, bAll, intCount & " record(s) got from QuickBooks into " & strTable & ".")
    End Sub

    ' Each AO row of the type with no qb_id is added to QuickBooks and gets the new ListID
    Public Sub SendDataToQB(ByVal intType As Integer, ByVal strListID As String, ByVal bAll As Boolean,
                            ByVal bSilent As Boolean)
        Dim strTable As String = mvstrAOTables(intType)
        If Not fp_ConnectToQB(bAll) Then Exit Sub
        Dim cn As New OleDbConnection(gs_ConnectString)
        cn.Open()
        ' Sent rows get a ListID below, so they are no longer picked here and a second send adds
        ' nothing.
        Dim rdr As OleDbDataReader =
            New OleDbCommand("SELECT * FROM " & strTable & " WHERE qb_id IS NULL OR qb_id = ''", cn).ExecuteReader()
        ' All rows are read into memory and the reader closed before any UPDATE runs on the same
        ' connection.
        Dim colRows As New List(Of Dictionary(Of String, String))
        Do While rdr.Read()
            Dim colRow As New Dictionary(Of String, String)
            For intField As Integer = 0 To rdr.FieldCount - 1
                ' NULL columns are left out, so QuickBooks receives only fields that have a value.
                If Not IsDBNull(rdr.GetValue(intField)) Then colRow(rdr.GetName(intField)) = CStr(rdr.GetValue(intField))
            Next
            colRows.Add(colRow)
        Loop
        rdr.Close()
        Dim objProg As msgForm = fp_ShowProgress("Sending " & strTable & " to QuickBooks:", colRows.Count)
        Dim intCount As Integer = 0
        For Each colRow As Dictionary(Of String, String) In colRows
            If fp_Cancelled(objProg, intCount) Then Exit For
            Dim strID As String = colRow("id")
            ' The AO key and the empty qb_id are removed so they are not sent as record fields.
            colRow.Remove("id")
            colRow.Remove("qb_id")
            Dim cmd As New OleDbCommand("UPDATE " & strTable & " SET qb_id = ? WHERE id = ?", cn)
            ' AddRecord runs before the UPDATE; if it throws, the row keeps an empty qb_id and is
            ' picked again next time.
            cmd.Parameters.AddWithValue("qb_id", g_objAOQB.AddRecord(mvstrQBLists(intType), colRow))
            cmd.Parameters.AddWithValue("id", strID)
            cmd.ExecuteNonQuery()
            intCount += 1
        Next
        cn.Close()
        fp_EndSync(objProg, bAll, intCount & " record(s) sent from " & strTable & " to QuickBooks.")
    End Sub

    ' Opens the company file of the sync settings; when it can't, a batch stops
    Private Function fp_ConnectToQB(ByVal bAll As Boolean) As Boolean
        If g_objAOQB.ConnectToQB(True, gf_GetSettings("", "QBSYNC_COMPANYFILE", "")) Then Return True
        gp_ShowMessage("Could not connect to the QuickBooks company file. Please check the sync settings.")
        ' A failed connection shows its message whether or not bAll is set, and in a batch also
        ' marks the batch as cancelled.
        If bAll Then gf_WriteSettings("", "AOQB_CANCELPRESSED", "1")
        Return False
    End Function

    Private Function fp_ShowProgress(ByVal strCaption As String, ByVal intTotal As Integer) As msgForm
        ' Clears a Cancel left over from an earlier run so it can't stop this one.
        gb_CancelPressed = False
        Dim objProg As New msgForm
        objProg.Text2.Text = strCaption
        objProg.pbProg.Maximum = intTotal
        objProg.Show()
        Return objProg
    End Function

    ' Shows how far the sync is; True when Cancel was pressed
    Private Function fp_Cancelled(ByVal objProg As msgForm, ByVal intDone As Integer) As Boolean
        ' Called before each record, so with 3 records it shows 0, 1 and 2 of 3; with none the
        ' loop never calls it.
        objProg.pbProg.Value = intDone
        objProg.txtProg.Text = intDone & " of " & objProg.pbProg.Maximum
        ' DoEvents lets the form repaint and runs a pending Cancel click, since the loop holds the
        ' UI thread.
        Application.DoEvents()
        Return gb_CancelPressed
    End Function

    ' Closes the progress; Cancel stops the rest of a batch, and a single sync tells how many records it moved
    Private Sub fp_EndSync(ByVal objProg As msgForm, ByVal bAll As Boolean, ByVal strMessage As String)
        objProg.Close()
        If bAll Then
            ' gb_CancelPressed stays set here; only the next fp_ShowProgress clears it.
            If gb_CancelPressed Then gf_WriteSettings("", "AOQB_CANCELPRESSED", "1")
        Else
            gp_ShowMessage(strMessage)
        End If
    End Sub

End Module

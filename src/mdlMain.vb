Imports System.Data.Oledb

''' <summary>
''' Main reads a command line of the form Command?ConnectionString, checks that the database
''' answers, and then hands control to the sync settings dialog, to fp_GetFromQB or to fp_SendToQB.
''' These routines share state through module-level globals such as gs_ConnectString, gs_AppName and
''' g_objAOQB rather than through parameters.
''' </summary>
Module mdlMain
    ' Main function
    ' Handles parameters from AOClient

    Sub Main()
        ' One variable holds three separate connections in turn. Each is opened from vstrParams(1)
        ' and closed again within its own block.
        Dim cn As OleDbConnection

        ' Stays empty until the user types a new server name after a "Database server not found"
        ' failure. Once it is set, every later successful probe writes it into AOSTable.
        Dim strSybaseInstance As String = ""



        Try
            ' The update folder is set to the startup folder, so gp_GetUpdates looks there first
            ' for an update executable. Passing True means a newer version only shows the
            ' information dialog and does not start a download.
            gs_AutoUpdateFolder = Application.StartupPath
            AppPath = Application.StartupPath
            gp_GetUpdates(True)
            ' The usage text is shown whenever the command is missing, malformed or not
            ' recognised. Each entry is a command name followed by '?' and the connection string.
            Dim strCommandList As String = "01. ConnectionString_Eg"
            strCommandList = strCommandList & vbCrLf & "02. SyncSettings?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "03. GetActivity?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "04. GetExpense?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "05. GetEmployee?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "06. GetVendor?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "07. GetClient?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "08. GetProject?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "09. GetTimeEntry?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "10. GetExpenseEntry?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "11. GetInvoice?{ConnectionString}"
            strCommandList = strCommandList & vbCrLf & "12. GetPayment?{ConnectionString}"


            ' Command() returns everything after the executable name. For example,
            ' "GetClient?A=1;B=2" later splits into vstrParams(0) = "GetClient" and vstrParams(1)
            ' = "A=1;B=2".
            Dim strParameters As String = Command()

            Dim vstrParams As String()
            ' Normally the loop body runs once and leaves through Exit Do. It repeats only through
            ' Continue Do, after strParameters has been rebuilt with a server name the user
            ' entered.
            Do
                ' Strips one surrounding quote at each end, so the whole argument can be passed
                ' quoted.
                If strParameters.StartsWith(ControlChars.Quote) Then strParameters = strParameters.Substring(1, strParameters.Length - 1)
                If strParameters.EndsWith(ControlChars.Quote) Then strParameters = strParameters.Substring(0, strParameters.Length - 1)
                ' Only element 1 is used as the connection string. Any further '?' inside the
                ' connection string would cut it short at that point.
                vstrParams = strParameters.Split("?"c)
                ' The global is assigned before validation, so it holds whatever followed the
                ' first '?' even when the checks below end the process.
                If vstrParams.Length > 1 Then g_strConnectString = vstrParams(1)

                ' String.Split always returns at least one element, so an empty command line
                ' arrives here as a single blank element.
                If vstrParams.Length = 0 OrElse
                    ((vstrParams.Length = 1) And (vstrParams(0).Trim = "")) Then
                    gp_ShowMessage("No parameter specified.")
                    gp_ShowMessage(strCommandList)
                    End
                ElseIf vstrParams.Length = 1 AndAlso
                        vstrParams(0).Trim.ToLower = "connectionstring_eg" Then
                    ' Prints a sample connection string and exits. This is the only command that
                    ' needs no second part.
                    gp_ShowMessage("Provider=SAOLEDB.11;UID=dba;Pwd=sql;ENG=servoy_repository;DBF=C:\Program Files\ArchiOffice 2011\Servoy\application_server\database\archioffice.db")
                    End
                ElseIf vstrParams.Length = 1 OrElse
                        vstrParams(1).Trim = "" Then
                    ' Reached when there is no '?' at all or nothing follows it. Every error
                    ' branch here ends the process with End, so the code below can rely on
                    ' vstrParams(1) being present and non-blank.
                    gp_ShowMessage("Connection string not specified or Parameter not in correct format.")
                    gp_ShowMessage(strCommandList)
                    End
                End If

                Try
                    Try
                        ' This probe opens the connection and counts rows in AOSTable. Any
                        ' failure, such as an unreachable server or a missing table, lands in the
                        ' Catch below.
                        cn = New OleDbConnection(vstrParams(1))
                        cn.Open()
                        Dim cmd As New OleDbCommand
                        cmd.Connection = cn
                        cmd.CommandText = "SELECT Count(*) FROM AOSTable"
                        cmd.ExecuteScalar()
                        Try
                            ' Runs only after a retry that used a new server name. The name is
                            ' stored under GENERAL_SYBASEINSTANCE, and a failure of this update is
                            ' ignored.
                            If strSybaseInstance <> "" Then
                                cmd.CommandText = "UPDATE AOSTable SET ParamValue = ? WHERE ParamName = 'GENERAL_SYBASEINSTANCE'"
                                cmd.Parameters.AddWithValue("ParamValue", strSybaseInstance)
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception
                        'Server not found error
                        If ex.Message = "Database server not found" Then
                            ' The prompt appears only when the exception text matches exactly.
                            ' Every other error falls through to the generic message and ends the
                            ' process. A blank answer also ends it.
                            strSybaseInstance = InputBox("Database could not be found. If you have changed the server name." &
                                "Please provide the new name. If you are not sure, ignore this prompt and contact your network administrator.",
                                gs_AppName)
                            If strSybaseInstance = "" Then
                                End
                            Else
                                ' Splits the whole parameter string, command included, on ';',
                                ' replaces the fourth segment (index 3) and joins the segments
                                ' again. For example, "GetClient?A=1;B=2;C=3;ENG=old;D=4" has
                                ' "ENG=old" at index 3, so that segment becomes "ENG= new". The
                                ' ENG entry must therefore be the fourth segment.
                                Dim arrConnectionStrings As String() = strParameters.Split(";"c)
                                arrConnectionStrings(3) = "ENG= " & strSybaseInstance
                                strParameters = ""
                                For Each connectionString As String In arrConnectionStrings
                                    strParameters = strParameters & connectionString & ";"

                                Next
                                ' Removes the ';' appended after the last segment.
                                strParameters = strParameters.Remove(strParameters.Length() - 1, 1)
                                ' Restarts the loop so that quote stripping, splitting and the
                                ' probe all run again on the rebuilt string.
                                Continue Do
                            End If
                        End If
                        gp_ShowMessage("Error encountered:" & vbCrLf & ex.Message)
                        cn = Nothing
                        End
                    End Try
                    ' This close follows a successful probe. The enclosing Try ignores any error
                    ' from it.
                    cn.Close()
                    cn = Nothing
                Catch ex As Exception

                End Try


                ' Leaves the retry loop once the probe has succeeded.
                Exit Do
            Loop


            Try
                ' A second connection reads eo_version from ol_client. A value of 1 switches
                ' gs_AppName and the help link. If the query fails, for example because the table
                ' is missing, the defaults stay in place.
                cn = New OleDbConnection(vstrParams(1))
                cn.Open()
                Dim cmd As New OleDbCommand
                cmd.Connection = cn
                cmd.CommandText = "SELECT eo_version FROM ol_client"
                If cmd.ExecuteScalar = 1 Then
                    gs_AppName = "EngineerOffice"
                    gs_HelpURL = "http://www.brinomex.com/engineeroffice2011/help/Synchronization_Settings.htm"
                End If
                cn.Close()
                cn = Nothing
            Catch ex As Exception

            End Try

            ' Commands are matched case-insensitively. The syncsettings command passes the
            ' connection string to clsMain, shows its settings dialog, releases both objects and
            ' ends the process.
            If vstrParams(0).ToLower = "syncsettings" Then
                gs_ConnectString = vstrParams(1)

                objAOQBNet =
                    New clsMain
                objAOQBNet.ConnectionString =
                    gs_ConnectString
                objAOQBNet.ShowSyncSetting()
                objAOQBNet = Nothing
                g_objAOQB = Nothing
                End
            ElseIf vstrParams(0).ToLower.StartsWith("get") Then
                ' fp_GetFromQB returns with Exit Sub, while the send routines end the process. As
                ' a result, the QBSYNC_COMPLETE flag below is written only after get commands,
                ' including a getall that the user declined.
                fp_GetFromQB(vstrParams)
                'Update setting value "QBSYNC_COMPLETE" to "1"
                Try
                    cn = New OleDbConnection(vstrParams(1))
                    cn.Open()
                    Dim cmd As New OleDbCommand
                    cmd.Connection = cn
                    ' Marks the sync as complete in AOSTable. A failure here is deliberately
                    ' ignored.
                    cmd.CommandText = "UPDATE AOSTABLE SET ParamValue = '1' WHERE ParamName = 'QBSYNC_COMPLETE'"
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    'Does not matter here if fails, will try later
                End Try
                cn.Close()
                cn = Nothing
            ElseIf vstrParams(0).ToLower.StartsWith("send") Then
                fp_SendToQB(vstrParams)
            Else
                ' Any command not starting with get or send only prints the usage list and then
                ' returns normally.
                gp_ShowMessage(strCommandList)
            End If

        Catch ex As Exception
            ' Any unexpected error in Main is shown to the user and ends the process.
            gp_ShowMessage(ex.Message)
            End

        End Try

    End Sub

    ''' <summary>
    ''' Every recognised case follows the same pattern: store the connection string in
    ''' gs_ConnectString, create a fresh bridge in g_objAOQB, call SendDataToQB with that case's
    ''' code, call ConnectToQB(False), release the bridge and end the process. An unrecognised send
    ''' command matches no case and simply returns.
    ''' </summary>
    Sub fp_SendToQB(ByVal strArray() As String)
        Select Case strArray(0).ToLower
            Case "sendactivity"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                ' Code mapping used by the send cases: activity 4, expense 5, employee 0, vendor
                ' 1, client 2, project 3, time entry 8, expense entry 7, invoice 9, payment 10.
                SendDataToQB(4, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendexpense"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(5, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendemployee"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(0, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendvendor"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(1, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendclient"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(2, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendproject"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(3, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendtimeentry"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(8, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendexpenseentry"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(7, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendinvoice"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(9, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendpayment"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                SendDataToQB(10, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
            Case "sendall"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                ' The sendall order is 4, 5, 0, 1, 2, 3, 8, 7, 9, 10, with True as the third
                ' argument for all but the final step. Before each step after the first,
                ' AOQB_CANCELPRESSED is read with a default of "0". Once it is non-zero, every
                ' remaining step is skipped, because nothing resets it until the end.
                SendDataToQB(4, "", True, False)
                ' The sub key and parameter name are reassigned before every read, so each check
                ' uses the same key.
                Dim strSubKey As String = ""
                Dim strParamName As String = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(5, "", True, False)
                End If

                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(0, "", True, False)
                End If
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(1, "", True, False)
                End If
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(2, "", True, False)
                End If
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(3, "", True, False)
                End If
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(8, "", True, False)
                End If
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(7, "", True, False)
                End If
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(9, "", True, False)
                End If
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"
                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then
                    SendDataToQB(10, "", False, False)
                End If
                ' Resets the cancel flag so that a cancel in this run does not skip steps in the
                ' next run.
                gf_WriteSettings("", "AOQB_CANCELPRESSED", "0")

                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                End
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same per-entity pattern and codes as fp_SendToQB, but leaves with Exit Sub so that
    ''' Main can go on to set QBSYNC_COMPLETE.
    ''' </summary>
    Sub fp_GetFromQB(ByVal strArray() As String)
        Select Case strArray(0).ToLower
            Case "getactivity"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(4, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getexpense"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(5, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getemployee"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(0, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getvendor"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(1, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getclient"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(2, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getproject"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(3, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "gettimeentry"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(8, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getexpenseentry"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(7, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getinvoice"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(9, "", False, False)
                ' The getinvoice command makes a second call with code 14 after the invoice call
                ' itself.
                GetDataFromQB(14, "", True, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getpayment"
                gs_ConnectString = strArray(1)
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                GetDataFromQB(10, "", False, False)
                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                Exit Sub
            Case "getall"
                gs_ConnectString = strArray(1)
                ' getall asks for confirmation, with No as the default button. Answering No
                ' returns before any bridge is created.
                If MessageBox.Show(
                    "Are you sure you want to get data from QuickBooks?",
                    gs_AppName,
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question,
                    MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then Return
                g_objAOQB = New AOQBClient2011.CAOQBBridge
                ' The first step always runs. Each later step runs only while AOQB_CANCELPRESSED
                ' still reads 0, so a cancel during any step stops all the steps after it.
                GetDataFromQB(4, "", True, False)
                Dim strSubKey As String = ""
                Dim strParamName As String = "AOQB_CANCELPRESSED"


                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(5, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(5, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(5, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(5, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(0, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(1, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(2, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(3, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(8, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(7, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(9, "", True, False)
                strSubKey = ""
                strParamName = "AOQB_CANCELPRESSED"

                If gf_GetSettings(strSubKey, strParamName, "0") = 0 Then GetDataFromQB(10, "", True, False)
                ' Clears the cancel flag before the bridge is released, so the next run starts
                ' unblocked.
                gf_WriteSettings("", "AOQB_CANCELPRESSED", "0")

                g_objAOQB.ConnectToQB(False)
                g_objAOQB = Nothing
                ' The completion message appears only after the bridge has been released, and it
                ' is shown even if a cancel skipped steps.
                MessageBox.Show(
                    "Get from QB task completed!",
                    gs_AppName,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Exit Sub
        End Select
    End Sub

    'Checks for AO updates every time the application starts
    Sub gp_GetUpdates(Optional ByVal MessageOnly As Boolean = False)
        ' With this setting every failing statement is skipped. A missing or short updates text
        ' therefore leaves some version fields unset instead of raising an error.
        On Error Resume Next
        Dim strArray() As String
        Dim strNewMakeVersion As String, strMajorV As String, strMinorV As String, strMakeV As String
        Dim strUpdateMajorV As String, strUpdateMinorV As String, strUpdateMakeV As String
        Dim strDownloadURL As String, strMessage As String = ""
        Dim strCriticalUpdate As String, strURLLog As String, strUpdatesText As String = ""
        Dim strFeature As String, strFeature1 As String, strFeature2 As String
        Dim bAuto As Boolean = False

        ' A RunUpdate value of "1" in the registry marks a download from an earlier run. Answering
        ' Yes starts the updater minimised, clears the flag and exits with code 1. Answering No
        ' keeps the flag, so the question comes back on the next start.
        If gf_GetRegSetting("AO2011", "GENERAL", "RunUpdate", "0") = "1" Then
            If MsgBox("Would you like to install the recently downloaded update?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, gs_AppName & " QuickBooks Sync Tool") = vbYes Then
                Shell(AppPath & "\AOQBUpdate.exe", AppWinStyle.MinimizedFocus)
                gf_SaveRegSetting("AO2011", "GENERAL", "RunUpdate", "0")
                Environment.Exit(1)
            End If
        End If
        'If you are using Network Updates
        If gs_AutoUpdateFolder <> "" Then
            'See if the updates file exists on the network
            If System.IO.File.Exists(gs_AutoUpdateFolder & "\AOQB2011Update.exe") Then
                'Read from there
                Dim objStreamReader As New System.IO.StreamReader(gs_AutoUpdateFolder & "\" &
                    My.Resources.CompactProductCode & "Updates.txt")
                ' When the update executable is present in the update folder, the updates text is
                ' read from that folder. bAuto marks that the network copy is the source.
                strUpdatesText = objStreamReader.ReadToEnd()
                objStreamReader.Close()
                bAuto = True
            Else
                'Otherwise write a new File based on the Web file
                strUpdatesText =
                    gf_GetWebDoc(
                        "http://www.brinomex.com/UserService/" & My.Resources.CompactProductCode & "Updates.txt",
                        False, "", 0, "", "", "", False)
                ' When no update executable is present, the updates text is downloaded from the
                ' web and cached in the update folder. bAuto stays False.
                Dim objStreamWriter As New System.IO.StreamWriter(gs_AutoUpdateFolder & "\" &
                    My.Resources.CompactProductCode & "Updates.txt")
                objStreamWriter.Write(strUpdatesText)
                objStreamWriter.Close()
            End If
        Else
            ' With no update folder configured, the text comes only from the web.
            strUpdatesText = gf_GetWebDoc("http://www.brinomex.com/UserService/" &
                My.Resources.CompactProductCode & "Updates.txt", False, "", 0, "", "", "", False)
            bAuto = False
        End If

        Do
            ' Removing LF and then splitting on CR yields one element per line for both CRLF and
            ' CR endings. Only the odd-indexed lines (1, 3, 5 and so on) are read as values, so
            ' the text needs at least 24 lines to fill every field.
            strUpdatesText = strUpdatesText.Replace(vbLf, "")
            strArray = strUpdatesText.Split(ControlChars.Cr)
            If UBound(strArray) > 0 Then
                strUpdateMajorV = strArray(1)
                strUpdateMinorV = strArray(3)
                strUpdateMakeV = strArray(5)
                strDownloadURL = strArray(7)
                strCriticalUpdate = strArray(9)
                strFeature = strArray(11)
                strFeature1 = strArray(13)
                strFeature2 = strArray(15)
                strURLLog = strArray(17)
                ' The values at 19, 21 and 23 replace the feature lines read from 11, 13 and 15.
                strFeature = strArray(19)
                strFeature1 = strArray(21)
                strFeature2 = strArray(23)
            End If
            ' The current version comes from the running assembly's file version: major, minor and
            ' build parts.
            strMajorV = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location) _
                .FileMajorPart
            strMinorV = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location) _
                .FileMinorPart
            strMakeV = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location) _
                .FileBuildPart

            ' The comparison uses Version semantics. For example, an update of 2.5.12 against a
            ' current 2.5.9 counts as newer, while an equal version does not.
            If New Version(CInt(strUpdateMajorV), CInt(strUpdateMinorV), CInt(strUpdateMakeV)) > New Version(CInt(strMajorV), CInt(strMinorV), CInt(strMakeV)) Then
                ' When the critical field is "1", nothing inside this block runs and the method
                ' returns silently.
                If strCriticalUpdate <> "1" Then
                    strUpdatesText = ""
                    If Not MessageOnly Then
                        ' When the source is the network folder, the update executable is copied
                        ' into the application folder as AOQBUpdate.exe. A non-zero return counts
                        ' as success. The result is forced to 1 when both folders are the same,
                        ' because the file is already in place. Success sets RunUpdate so the next
                        ' start offers to install.
                        If bAuto Then
                            Dim lngRC As Long
                            lngRC =
                                CopyFile(gs_AutoUpdateFolder & "\AOQB2011Update.exe",
                                         My.Application.Info.DirectoryPath & "\AOQBUpdate.exe", 0)
                            If gs_AutoUpdateFolder.Equals(My.Application.Info.DirectoryPath) Then
                                lngRC = 1
                            End If

                            If Not lngRC = 0 Then
                                gf_SaveRegSetting("AO2011", "GENERAL", "RunUpdate", "1")


                                MessageBox.Show(
                                    "Download from Network completed successfully!",
                                    "Message",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                            End If
                        Else
                            ' When the source is the web, the installer is downloaded with
                            ' ShowProgress True. gf_GetWebDoc then saves the file and offers to
                            ' install it.
                            strUpdatesText =
                                gf_GetWebDoc(strDownloadURL, False, "", 0, "", "", "", True)
                        End If
                    Else
                        ' With MessageOnly set, no download happens. An RTF message listing both
                        ' versions and the three feature lines is built and shown modally in
                        ' frmUpdate. The log link is stored in lblLink.Tag.
                        Dim strOldVersion As String
                        strOldVersion = strMajorV & "." & strMinorV & "." & strMakeV
                        strNewMakeVersion = strUpdateMajorV & "." & strUpdateMinorV & "." & strUpdateMakeV

                        strMessage =
                            "{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil Microsoft Sans Serif;}}"
                        strMessage = strMessage & "\viewkind4\uc1\pard\b\fs24 There is a free " & gs_AppName &
                                     " QuickBooks Sync Application 2011 Update available. \b0\fs20 We recommend "
                        strMessage = strMessage &
                                     "that you download it now. Updates are provided to you via Internet by BRINOMEX Software Inc., "
                        strMessage = strMessage &
                                     "based on the most requested features and known problems.\par"
                        strMessage = strMessage & "\par"
                        strMessage = strMessage & "Your Current Version is\b\fs24  \fs20 " & strOldVersion & "\par"
                        strMessage = strMessage & "\fs24 Upgrade Version available = " & strNewMakeVersion &
                                     "\b0\i\f1\par"
                        strMessage = strMessage & "\b\i0\f0\par"
                        strMessage = strMessage & "\ul Whats New is this Version?\par"
                        strMessage = strMessage & "\ulnone\b0\fs20 " & strFeature & "\par"
                        strMessage = strMessage & "\par"
                        strMessage = strMessage & "\ulnone\b0\fs20 " & strFeature1 & "\par"
                        strMessage = strMessage & "\par"
                        strMessage = strMessage & "\ulnone\b0\fs20 " & strFeature2 & "\par"
                        strMessage = strMessage & "\par"
                        strMessage = strMessage & "\b" &
                                     " For detailed list of changes, click on the log file click below.\par"
                        strMessage = strMessage & "\par"
                        strMessage = strMessage & "}"

                        Dim frmNewVersion As New frmUpdate
                        frmNewVersion.txtMessage.Rtf = strMessage
                        frmNewVersion.lblLink.Tag = strURLLog
                        frmNewVersion.ShowDialog()
                        frmNewVersion.BringToFront()
                    End If
                End If
                ' Once a newer version has been handled, the method returns, which skips the
                ' "latest version" message.
                Exit Sub
            Else
                ' When the network copy reports nothing newer, the web copy is fetched once and
                ' the loop runs again with bAuto False. A second result that is not newer leaves
                ' the loop.
                If bAuto Then
                    strUpdatesText =
                        gf_GetWebDoc("http://www.brinomex.com/userservice/AOQB2011Updates.txt", False, "", 0, "", "", "", False)
                    bAuto = False
                Else
                    Exit Do
                End If
            End If
        Loop

        ' The "latest version" message appears only when MessageOnly is False. Main passes True,
        ' so its start-up check stays silent here.
        If Not MessageOnly Then
            gp_ShowMessage("You are using the latest version of " & gs_AppName &
                           "-QuickBooks 2011 Sync Application")
        End If

    End Sub

    ' Returns web document
    Public Function gf_GetWebDoc(
        ByVal URL As String,
        Optional ByVal UseProxy As Boolean = False,
        Optional ByVal ProxyAddress As String = "",
        Optional ByVal ProxyPort As Integer = 0,
        Optional ByVal UserName As String = "",
        Optional ByVal PassWord As String = "",
        Optional ByVal Domain As String = "",
        Optional ByVal ShowProgress As Boolean = False) As String

        ' This variable stays Nothing if any step throws. The empty Catch then returns that
        ' Nothing to the caller.
        Dim GetWebDoc As String
        Try

            ' Dim bytDoc(999) gives indices 0 to 999, which is exactly the 1000 bytes requested
            ' per read.
            Dim bytDoc(999) As Byte ' byte array to receive data from the stream
            Dim intCount As Integer ' number of bytes read from the stream
            Dim objReq As System.Net.WebRequest
            Dim objRes As System.Net.WebResponse
            Dim strmWR As System.IO.Stream
            Dim objPx As System.Net.WebProxy

            'Create the request object.
            objReq = Net.WebRequest.Create(URL)

            ' Proxy credentials include the domain only when one is supplied.
            If UseProxy Then
                objPx = New System.Net.WebProxy(ProxyAddress, ProxyPort)
                If Domain <> "" Then
                    objPx.Credentials =
                        New System.Net.NetworkCredential(
                            UserName, PassWord, Domain)
                Else
                    objPx.Credentials = New System.Net.NetworkCredential(UserName, PassWord)
                End If
                objReq.Proxy = objPx
            End If

            ' WebRequestMethods.File.DownloadFile is the string "GET". The timeout of 5000
            ' milliseconds applies to obtaining the response.
            objReq.Method = Net.WebRequestMethods.File.DownloadFile
            objReq.Timeout = 5000
            objRes = objReq.GetResponse()

            Dim fstr As System.IO.FileStream
            If ShowProgress Then
                ' Clears the pending-install flag before writing, so a cancelled or failed
                ' download cannot leave the flag pointing at a partial file.
                gf_SaveRegSetting("AO2011", "GENERAL", "RunUpdate", "0")

                ' The installer is written to the update folder when that folder exists, and to
                ' AppPath otherwise.
                If gs_AutoUpdateFolder <> "" Then
                    If System.IO.Directory.Exists(gs_AutoUpdateFolder) Then
                        fstr =
                            New System.IO.FileStream(
                                gs_AutoUpdateFolder & "\AOQBUpdate.exe", System.IO.FileMode.Create)
                    Else
                        fstr = New System.IO.FileStream(AppPath & "\AOQBUpdate.exe", System.IO.FileMode.Create)
                    End If
                Else
                    fstr = New System.IO.FileStream(AppPath & "\AOQBUpdate.exe", System.IO.FileMode.Create)
                End If

                strmWR = objRes.GetResponseStream()

                Dim objprog As New msgForm
                objprog.cmdCancel.Visible = True
                objprog.Text2.Text = "Downloading Update:"
                objprog.Show()
                ' The progress bar's maximum is the response length reported by the server.
                objprog.pbProg.Maximum = CInt(objRes.ContentLength())
                gb_CancelPressed = False
                Dim bCancelled As Boolean = False
                ' Each pass reads up to 1000 bytes, writes them and advances the bar, clamped to
                ' the maximum. For a 2500-byte file the reads return 1000, 1000, 500 and then 0,
                ' and the zero read ends the loop. The kilobyte text rounds, so 1536 bytes shows
                ' as 2kb.
                Do
                    intCount = strmWR.Read(bytDoc, 0, 1000)
                    fstr.Write(bytDoc, 0, intCount)
                    If objprog.pbProg.Value + intCount <= objprog.pbProg.Maximum Then
                        objprog.pbProg.Value = objprog.pbProg.Value + intCount
                    Else
                        objprog.pbProg.Value = objprog.pbProg.Maximum
                    End If
                    objprog.txtProg.Text =
                        "Downloading " & CStr(CInt(objprog.pbProg.Value / 1024)) & "kb of " &
                        CStr(CInt(objRes.ContentLength / 1024)) & "kb"
                    ' DoEvents lets the cancel button's handler run and set gb_CancelPressed
                    ' between chunks. A cancel resets that flag, stops reading and leaves
                    ' RunUpdate at "0".
                    System.Windows.Forms.Application.DoEvents()
                    If gb_CancelPressed Then
                        gb_CancelPressed = False
                        bCancelled = True
                        Exit Do
                    End If
                Loop While Not intCount = 0

                If Not bCancelled Then
                    objprog.pbProg.Value = objprog.pbProg.Maximum
                    If gs_AutoUpdateFolder <> "" Then
                        ' The downloaded file is copied to AppPath. As in gp_GetUpdates, a
                        ' non-zero result or identical folders counts as success and sets
                        ' RunUpdate to "1".
                        If System.IO.File.Exists(gs_AutoUpdateFolder & "\AOQBUpdate.exe") Then
                            Dim lngRC As Long = 0
                            lngRC =
                                CopyFile(
                                    gs_AutoUpdateFolder & "\AOQBUpdate.exe",
                                    AppPath & "\AOQBUpdate.exe", 0)
                            If gs_AutoUpdateFolder.Equals(AppPath) Then
                                lngRC = 1
                            End If
                            If Not lngRC = 0 Then
                                gf_SaveRegSetting("AO2011", "GENERAL", "RunUpdate", "1")
                            End If
                        End If
                    Else
                        gf_SaveRegSetting("AO2011", "GENERAL", "RunUpdate", "1")
                    End If
                    ' Answering Yes starts the updater, clears the flag and exits with code 1.
                    ' Answering No leaves RunUpdate at "1", so gp_GetUpdates asks again on the
                    ' next start.
                    If MsgBox(
                        "Download completed successfully." & vbCrLf &
                        "Would you like to install the recently downloaded update?",
                        MsgBoxStyle.YesNo + MsgBoxStyle.Question, gs_AppName & " QuickBooks Sync Tool") = MsgBoxResult.Yes _
                        Then
                        Shell(AppPath & "\AOQBUpdate.exe", AppWinStyle.MinimizedFocus)
                        gf_SaveRegSetting("AO2011", "GENERAL", "RunUpdate", "0")
                        Environment.Exit(1)
                    End If
                End If

                ' Both streams and the progress form are closed. "Done" is returned even after a
                ' cancel.
                strmWR.Close()
                fstr.Close()
                objprog.Close()
                objprog = Nothing
                GetWebDoc = "Done"
            Else
                Dim sr As IO.StreamReader
                ' Without progress, the whole response is read as UTF-8 text and returned.
                sr = New System.IO.StreamReader(objRes.GetResponseStream(), System.Text.Encoding.UTF8)
                GetWebDoc = sr.ReadToEnd
                sr.Close()
            End If
        Catch

        End Try
        Return GetWebDoc
    End Function

End Module

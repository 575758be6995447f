Imports System.Data.OleDb

Module mdlGlobal
    ' Globals shared by the sync tool

    Public gs_AutoUpdateFolder As String = ""
    Public AppPath As String = ""
    Public g_strConnectString As String = ""
    Public gs_ConnectString As String = ""
    ''' <summary>
    ''' Caption of every message box and the prefix of each form title.
    ''' </summary>
    Public gs_AppName As String = "AO"
    Public gs_HelpURL As String = ""
    Public objAOQBNet As clsMain
    Public g_objAOQB As AOQBClient2011.CAOQBBridge
    ''' <summary>
    ''' Set by msgForm's Cancel button, read by the sync loops through fp_Cancelled, and reset to
    ''' False by fp_ShowProgress.
    ''' </summary>
    Public gb_CancelPressed As Boolean = False

    Sub gp_ShowMessage(ByVal strMessage As String)
        MessageBox.Show(strMessage, gs_AppName)
    End Sub

    Public Function gf_GetRegSetting(ByVal strApp As String, ByVal strSection As String, ByVal strKey As String,
                                     ByVal strDefault As String) As String
        ' GetSetting returns strDefault when the key is not stored.
        Return GetSetting(strApp, strSection, strKey, strDefault)
    End Function

    Public Function gf_SaveRegSetting(ByVal strApp As String, ByVal strSection As String, ByVal strKey As String,
                                      ByVal strValue As String) As Boolean
        SaveSetting(strApp, strSection, strKey, strValue)
        ' Always True; a failing SaveSetting throws instead of returning False.
        Return True
    End Function

    ' Reads a setting of AOSTable in the database of gs_ConnectString; a missing one reads as strDefault
    Public Function gf_GetSettings(ByVal strSubKey As String, ByVal strParamName As String,
                                   ByVal strDefault As String) As String
        ' Each call opens and closes its own connection, so no open connection is needed
        ' beforehand.
        Dim cn As New OleDbConnection(gs_ConnectString)
        cn.Open()
        Dim cmd As New OleDbCommand("SELECT ParamValue FROM AOSTable WHERE ParamName = ?", cn)
        ' The stored name is the prefix joined to the name, e.g. "" and "QBSYNC_COMPANYFILE" give
        ' "QBSYNC_COMPANYFILE".
        cmd.Parameters.AddWithValue("ParamName", strSubKey & strParamName)
        Dim objValue As Object = cmd.ExecuteScalar()
        cn.Close()
        ' ExecuteScalar gives Nothing when no row matches and DBNull when the row holds NULL; both
        ' give the default, e.g. a missing AOQB_CANCELPRESSED read with "0" gives "0".
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return strDefault
        Return CStr(objValue)
    End Function

    ' Writes a setting of AOSTable, adding its row when there is none
    Public Function gf_WriteSettings(ByVal strSubKey As String, ByVal strParamName As String,
                                     ByVal strValue As String) As Boolean
        Dim cn As New OleDbConnection(gs_ConnectString)
        cn.Open()
        Dim cmd As New OleDbCommand("UPDATE AOSTable SET ParamValue = ? WHERE ParamName = ?", cn)
        cmd.Parameters.AddWithValue("ParamValue", strValue)
        cmd.Parameters.AddWithValue("ParamName", strSubKey & strParamName)
        ' Zero rows updated means the name has no row; the insert reuses the same parameters, so
        ' its columns are listed as ParamValue, ParamName to match the order they were added,
        ' because ? binds by position.
        If cmd.ExecuteNonQuery() = 0 Then
            cmd.CommandText = "INSERT INTO AOSTable (ParamValue, ParamName) VALUES (?, ?)"
            cmd.ExecuteNonQuery()
        End If
        cn.Close()
        Return True
    End Function

    ' The Windows API's CopyFile: 1 when copied, 0 when it failed
    Public Function CopyFile(ByVal strFrom As String, ByVal strTo As String, ByVal lngFailIfExists As Long) As Long
        Try
            ' lngFailIfExists = 0 turns on overwrite; any other value makes an existing target
            ' throw, which returns 0, e.g. CopyFile(a, b, 1) with b present gives 0.
            IO.File.Copy(strFrom, strTo, lngFailIfExists = 0)
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Module

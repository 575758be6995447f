' Stand-in for System.Data.OleDb and the SQL Anywhere server behind it, neither of which can be had here
' (Mono's own OleDb only throws). It runs the same SQL on a SQLite file through Mono.Data.Sqlite:
' the DBF file when it exists, else <ENG>.db in the current folder. Only the members the program calls.
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Private ReadOnly m_strConnectionString As String
        Friend m_cnSqlite As SqliteConnection

        Public Sub New(ByVal strConnectionString As String)
            m_strConnectionString = strConnectionString
        End Sub

        Public Sub Open()
            Dim colKeys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each strPair As String In m_strConnectionString.Split(";"c)
                Dim intAt As Integer = strPair.IndexOf("="c)
                If intAt > 0 Then colKeys(strPair.Substring(0, intAt).Trim) = strPair.Substring(intAt + 1).Trim
            Next
            Dim strFile As String = ""
            If colKeys.TryGetValue("DBF", strFile) AndAlso IO.File.Exists(strFile) Then
            ElseIf colKeys.TryGetValue("ENG", strFile) AndAlso IO.File.Exists(strFile & ".db") Then
                strFile = strFile & ".db"
            Else
                ' This stub throws a plain Exception, where OleDb raises an OleDbException when it
                ' cannot connect.
                Throw New Exception("Database server not found")
            End If
            m_cnSqlite = New SqliteConnection("Data Source=" & strFile)
            m_cnSqlite.Open()
        End Sub

        Public Sub Close()
            If m_cnSqlite IsNot Nothing Then m_cnSqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(Optional ByVal strCommandText As String = "", Optional ByVal cn As OleDbConnection = Nothing)
            CommandText = strCommandText
            Connection = cn
        End Sub

        ' The SQL with its ? parameters bound in the order they were added
        Private Function fp_Command() As SqliteCommand
            Dim cmd As New SqliteCommand(CommandText, Connection.m_cnSqlite)
            For Each objValue As Object In Parameters.m_colValues
                cmd.Parameters.Add(New SqliteParameter With {.Value = objValue})
            Next
            Return cmd
        End Function

        Public Function ExecuteScalar() As Object
            Return fp_Command().ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return fp_Command().ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(fp_Command().ExecuteReader())
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly m_colValues As New List(Of Object)

        ''' <summary>
        ''' AddWithValue returns nothing in this stub, while OleDb's returns the new OleDbParameter.
        ''' </summary>
        Public Sub AddWithValue(ByVal strName As String, ByVal objValue As Object)
            m_colValues.Add(objValue)
        End Sub

        Public Sub Clear()
            m_colValues.Clear()
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly m_rdr As SqliteDataReader

        Friend Sub New(ByVal rdr As SqliteDataReader)
            m_rdr = rdr
        End Sub

        Public Function Read() As Boolean
            Return m_rdr.Read()
        End Function

        Public ReadOnly Property FieldCount As Integer
            Get
                Return m_rdr.FieldCount
            End Get
        End Property

        Public Function GetName(ByVal intIndex As Integer) As String
            Return m_rdr.GetName(intIndex)
        End Function

        Public Function GetValue(ByVal intIndex As Integer) As Object
            Return m_rdr.GetValue(intIndex)
        End Function

        Public Sub Close()
            m_rdr.Close()
        End Sub
    End Class

End Namespace

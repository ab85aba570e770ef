' Stand-in for System.Data.OleDb, which Mono does not implement, and for the SQL Server and Jet
' databases behind it, which these machines do not have. VELLABEX.vbproj references it when not
' on Windows: cDatabase finds these classes in its own namespace before the ones it imports.
' Only the classes and members that cDatabase uses; each hands on to SQLite (Mono.Data.Sqlite).
' A server is a folder: a connection string's Data Source (with any ",port" and "\instance")
' names the folder and Database=NAME the file NAME.db in it. A Jet Data Source is the SQLite file
' itself. The SQL Server statements that the project sends are rewritten for SQLite.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class OleDbConnection

    Private Sqlite As SqliteConnection
    ''' <summary>The folder that stands for the server, ending with "/".</summary>
    Friend ServerFolder As String
    ''' <summary>The table of the last INSERT, for SELECT @@IDENTITY.</summary>
    Friend LastInsertTable As String = ""

    Public Property ConnectionString As String

    Public ReadOnly Property State As ConnectionState
        Get
            If Sqlite Is Nothing Then Return ConnectionState.Closed
            Return Sqlite.State
        End Get
    End Property

    Public Sub Open()
        Dim oBuilder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        Dim sSource As String = ToPath(oBuilder("Data Source"))
        Dim sFile As String = sSource
        If Not CStr(oBuilder("Provider")).StartsWith("Microsoft.Jet", StringComparison.OrdinalIgnoreCase) Then
            ServerFolder = sSource.TrimEnd("/"c) & "/"
            sFile = ServerFolder & CStr(oBuilder("Database")) & ".db"
        End If
        ' The server has its master database from the start; any other must already exist.
        If Not IO.File.Exists(sFile) And Not sFile.EndsWith("/master.db") Then
            Throw New IO.FileNotFoundException("Cannot open database " & sFile & ": the file does not exist")
        End If
        Sqlite = New SqliteConnection("Data Source=" & sFile)
        Sqlite.Open()
    End Sub

    Public Sub Close()
        If Sqlite IsNot Nothing Then Sqlite.Close()
    End Sub

    Public Sub ResetState()
    End Sub

    Friend Function CreateCommand(ByVal sSql As String) As SqliteCommand
        Return New SqliteCommand(sSql, Sqlite)
    End Function

    ''' <summary>Windows paths name the same files with "/".</summary>
    Friend Shared Function ToPath(ByVal sPath As String) As String
        Return sPath.Replace("\"c, "/"c)
    End Function

End Class

Public Class OleDbCommand

    Private ReadOnly Sql As String
    Private ReadOnly Connection As OleDbConnection

    Public Sub New(ByVal sSql As String, ByVal oConnection As OleDbConnection)
        Sql = sSql
        Connection = oConnection
    End Sub

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(ToSqlite().ExecuteReader())
    End Function

    Public Function ExecuteNonQuery() As Integer
        Dim oRestore As Match = Regex.Match(Sql, "^\s*RESTORE\s+DATABASE\s+\[(.+)\]\s+FROM\s+DISK\s*=\s*'(.+)'\s+WITH\s+REPLACE\s*;?\s*$", RegexOptions.IgnoreCase)
        If oRestore.Success Then
            ' The backup is a database file of its own, so restoring it is a copy over the old one.
            IO.File.Copy(OleDbConnection.ToPath(oRestore.Groups(2).Value.Replace("''", "'")), Connection.ServerFolder & oRestore.Groups(1).Value.Replace("]]", "]") & ".db", True)
            Return -1
        End If
        Return ToSqlite().ExecuteNonQuery()
    End Function

    Public Function ExecuteScalar() As Object
        Return ToSqlite().ExecuteScalar()
    End Function

    ''' <summary>
    ''' The statement as SQLite reads it. Statements that SQLite reads already pass unchanged.
    ''' </summary>
    Friend Function ToSqlite() As SqliteCommand
        Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim sSql As String = Sql
        Dim oInsert As Match = Regex.Match(sSql, "^\s*INSERT\s+INTO\s+\[?(\w+)\]?", Options)
        If oInsert.Success Then Connection.LastInsertTable = oInsert.Groups(1).Value
        ' SQL Server: the identity of the last insert, none (0) when that table has no identity.
        If Regex.IsMatch(sSql, "^\s*SELECT\s+@@IDENTITY\s*;?\s*$", Options) Then
            sSql = "SELECT CASE WHEN EXISTS (SELECT 1 FROM pragma_table_info('" & Connection.LastInsertTable & "') WHERE pk=1 AND upper(type)='INTEGER') THEN last_insert_rowid() ELSE 0 END"
        End If
        sSql = Regex.Replace(sSql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)\s*;?\s*$", "SELECT $2 LIMIT $1", Options)
        sSql = Regex.Replace(sSql, "GETDATE\(\)", "datetime('now','localtime')", Options)
        sSql = Regex.Replace(sSql, "^\s*IF\s*(\(.*\))\s*=\s*0\s+TRUNCATE\s+TABLE\s+([\w\[\]]+)\s*;?\s*$", "DELETE FROM $2 WHERE $1=0", Options)
        sSql = Regex.Replace(sSql, "^\s*TRUNCATE\s+TABLE\s+([\w\[\]]+)\s*;?\s*$", "DELETE FROM $1", Options)
        ' SQL Server's UPDATE T SET ... FROM T [Q] WHERE Q.... updates the rows of T that Q picks.
        sSql = Regex.Replace(sSql, "^\s*UPDATE\s+([\w\[\]]+)\s+SET\s+(.*?)\s+FROM\s+\1\s+(\[?\w+\]?)\s+WHERE\s", "UPDATE $1 AS $3 SET $2 WHERE ", Options)
        Dim oBackup As Match = Regex.Match(sSql, "^\s*BACKUP\s+DATABASE\s+\[.+\]\s+TO\s+DISK\s*=\s*('.+')\s*;?\s*$", Options)
        If oBackup.Success Then sSql = "VACUUM INTO " & OleDbConnection.ToPath(oBackup.Groups(1).Value)
        ' With one connection to each database file there is nobody else to shut out.
        sSql = Regex.Replace(sSql, "^\s*ALTER\s+DATABASE\s+.+\s+SET\s+(SINGLE|MULTI)_USER\b.*$", "SELECT 0", Options)
        Return Connection.CreateCommand(sSql)
    End Function

End Class

Public Class OleDbDataAdapter

    Public Property SelectCommand As OleDbCommand

    Public Sub New()
    End Sub

    Public Sub New(ByVal sSql As String, ByVal oConnection As OleDbConnection)
        SelectCommand = New OleDbCommand(sSql, oConnection)
    End Sub

    Public Function Fill(ByVal oTable As DataTable) As Integer
        Return Adapter().Fill(oTable)
    End Function

    Public Function Fill(ByVal oDataSet As DataSet) As Integer
        Return Adapter().Fill(oDataSet)
    End Function

    Public Function Fill(ByVal oDataSet As DataSet, ByVal sTable As String) As Integer
        Return Adapter().Fill(oDataSet, sTable)
    End Function

    Public Function FillSchema(ByVal oDataSet As DataSet, ByVal eType As SchemaType, ByVal sTable As String) As DataTable()
        Return Adapter().FillSchema(oDataSet, eType, sTable)
    End Function

    Public Function FillSchema(ByVal oTable As DataTable, ByVal eType As SchemaType) As DataTable
        Return Adapter().FillSchema(oTable, eType)
    End Function

    Private Function Adapter() As SqliteDataAdapter
        Return New SqliteDataAdapter(SelectCommand.ToSqlite())
    End Function

End Class

''' <summary>What ExecuteReader gives: the rows of the statement, read with SQLite's reader.</summary>
Public Class OleDbDataReader

    Private ReadOnly Reader As SqliteDataReader

    Friend Sub New(ByVal oReader As SqliteDataReader)
        Reader = oReader
    End Sub

End Class

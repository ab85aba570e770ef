Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.OleDb
Imports Ionic.Zip
Imports System.IO

Public Class cDatabase

    Private DB As OleDbConnection
    Private DBCmd As OleDbCommand
    Private DBAdapter As OleDbDataAdapter

    Private LocalConnectedOk As Boolean
    Private LocalConnectionString As String = ""

    Public Sub New(Optional ByVal bIsPPDatabase As Boolean = False, _
                   Optional ByRef PPInstance As cBririFen = Nothing)
        Me.ConnectionString = ""
        Me.IsPPDatabase = bIsPPDatabase
        Me.OwnerPPInstance = PPInstance
    End Sub

    Public Property OwnerPPInstance() As cBririFen

    'database server config
    Public Property IsPPDatabase() As Boolean
    Public Property ServerProvider() As String
    Public Property ServerAddress() As String
    Public Property ServerPort() As String
    Public Property ServerInstance() As String
    Public Property ServerDatabaseName() As String
    Public Property ServerUsername() As String
    Public Property ServerPassword() As String
    Public Property Version() As Decimal
    Public ReadOnly Property VersionAsString() As String
        Get
            Return Format(Version, "0.00").ToString
        End Get
    End Property

    'is there a successful connection?
    Public ReadOnly Property ConnectedOk() As Boolean
        Get
            Return LocalConnectedOk
        End Get
    End Property

    'programmer can supply the full connection string, otherwise one is built from the db credentials
    Public Property ConnectionString() As String
    Public ReadOnly Property OleConnection() As OleDbConnection
        Get
            Return DB
        End Get
    End Property
    Public ReadOnly Property OleCommand() As OleDbCommand
        Get
            Return DBCmd
        End Get
    End Property
    Public ReadOnly Property OleAdapter() As OleDbDataAdapter
        Get
            Return DBAdapter
        End Get
    End Property

#Region "Database setup, open and close"

    Public Event Database_Message(ByVal message As String, ByVal isError As Boolean)

    Public Function BuildConnectionString(ByVal sProvider As String, _
                                          ByVal sAddress As String, _
                                          ByVal sPort As String, _
                                          ByVal sInstance As String, _
                                          ByVal sDatabase As String, _
                                          ByVal sUsername As String, _
                                          ByVal sPassword As String, _
                                          Optional ByVal sConnectionString As String = "") As String

        'connection string returns a proper database connection string built with individual database credentials
        Dim sTemp As String

        If sConnectionString = "" Then
            sTemp = "Provider=" & sProvider & ";Data Source=" & sAddress
            If sPort <> "" Then sTemp = sTemp & "," & sPort
            If sInstance <> "" Then sTemp = sTemp & "\" & sInstance
            If sDatabase <> "" Then sTemp = sTemp & ";Database=" & sDatabase
            If sUsername <> "" Then sTemp = sTemp & ";Uid=" & sUsername & ";Pwd=" & sPassword
        Else
            sTemp = sConnectionString
        End If

        Return sTemp

    End Function

    Public Sub UpdateConnectionString()

        'if there is a full provided string then use that otherwise build a new one
        If ConnectionString = "" Then
            LocalConnectionString = BuildConnectionString(ServerProvider, ServerAddress, ServerPort, ServerInstance, ServerDatabaseName, ServerUsername, ServerPassword)
        Else
            LocalConnectionString = ConnectionString
        End If

    End Sub

    Public Function Connect(Optional ByVal bQuickConnect As Boolean = False, Optional ByVal bShowErrors As Boolean = False) As String

        'runs thru connection logic and returns error or "" if all is ok

        Dim sMessage As String = ""

        On Error GoTo ErrPtr

        If bQuickConnect Then
            'only does minimal checking and conn object is already cempty - then opens a new connection
            If IsOpen() = False Then
                If LocalConnectionString <> "" Then
                    DB = New OleDbConnection
                    DB.ConnectionString = LocalConnectionString
                    DB.Open()
                Else
                    sMessage = "SQL server connection string has not been set!"
                End If
            End If
        Else
            'check a few basics
            If ServerAddress = "" And ConnectionString = "" Then sMessage = "Could not connect to database!" & vbNewLine & "Database settings are not configured."

            'if ok so far, check we can close any open connections
            If sMessage = "" Then
                If IsOpen() Then Me.Disconnect()
                If IsOpen() Then sMessage = "Could not close existing connection!"

                If sMessage = "" Then
                    'close any active connection so now we should be able to open a new one
                    Me.UpdateConnectionString()
                    DB = New OleDbConnection
                    DB.ConnectionString = LocalConnectionString
                    DB.Open()

                    'verify the db is open
                    If IsOpen() = False Then sMessage = "Failed to connect to the database!"
                End If
            End If
        End If

        'now set the global database state and error handling
        If sMessage = "" Then

            'we are good
            LocalConnectedOk = True
            If IsPPDatabase Then RefreshConnectedState(OwnerPPInstance, LocalConnectedOk)

        Else

            'something went wrong in the open db processing so disconnect
            'set globals to closed
            LocalConnectedOk = False
            If IsPPDatabase Then RefreshConnectedState(OwnerPPInstance, LocalConnectedOk)

            'generate the error
            If bShowErrors Then
                Call Disconnect()
                RaiseEvent Database_Message(sMessage, True)
            Else
                'return the error message
                Return sMessage
            End If

        End If

        Exit Function

ErrPtr:

        'if something fails, assume all is closed
        'but if we was a quick connect, logic doesnt apply the same
        LocalConnectedOk = False
        If IsOpen() = False Then
            If IsPPDatabase Then RefreshConnectedState(OwnerPPInstance, LocalConnectedOk)
        End If

        'process error
        'raise error to caller if we want
        If bShowErrors Then ShowError(Err)

        Return "Database connection failed with error:" & vbNewLine & Err.Description

    End Function

    Public Function ConnectToMaster(Optional ByVal bShowErrors As Boolean = False) As Boolean

        'connects to the master db - typically used to backup or restore databases from scratch
        'builds a special connection string that mimics the target database with the master database

        On Error GoTo ErrPtr

        Dim sMessage As String = ""
        Dim sConnectionString As String = ""

        'check a few basics
        If ServerProvider = "" Or ServerAddress = "" Then sMessage = "Could not connect to database!" & vbNewLine & "SQL server settings are not configured."

        'if ok so far, check we can close any open connections
        If sMessage = "" Then
            If IsOpen() Then Me.Disconnect()
            If IsOpen() Then sMessage = "Could not close existing connection!"

            If sMessage = "" Then

                'can now build a special connection string that points to the master db
                sConnectionString = BuildConnectionString(ServerProvider, ServerAddress, ServerPort, ServerInstance, "master", ServerUsername, ServerPassword, ConnectionString.ToString.Replace(ServerDatabaseName, "master"))

                DB = New OleDbConnection
                DB.ConnectionString = sConnectionString
                DB.Open()
            End If
        End If
        If sMessage <> "" Then
            If bShowErrors Then
                'disconnect and raise error
                Call Disconnect()
                RaiseEvent Database_Message(sMessage, True)
            End If
            Return False
        End If
        Return True

ErrPtr:
        'if something fails, assume all is closed
        'process error
        'raise error to caller if we want
        ShowError(Err)
        If bShowErrors Then RaiseEvent Database_Message("Database connection failed with error:" & vbNewLine & Err.Description, True)
        Return False

    End Function

    Public Sub Disconnect()
        'simply close the database
        If IsOpen() Then
            DB.Close()
        End If
    End Sub

    Public Function IsOpen() As Boolean

        'returns true if the database connection is open
        'connlocal global not used - actual database used as this also reflects if something elsewhere closes it
        'also - resetStaste() used in favour of updating the connection here because otherwise other part of the system may not know its open
        'e.g. PP main updates the connection state so it knows when to connect, so cant update here

        If DB Is Nothing Then Return False
        DB.ResetState()
        Return (DB.State = ConnectionState.Open)

    End Function

#End Region

    Default Public Property ConfigValue(ByVal sName As String, Optional ByVal oDefaultValue As Object = Nothing) As String
        Get
            Dim sReturn As String = ""
            Dim dt As DataTable

            On Error Resume Next

            If Not IsOpen() Then Connect(True)
            dt = OpenTable("*", "Config", "Name='" & Replace(sName, "'", "''") & "'")

            If dt.Rows.Count = 1 Then
                sReturn = ToStr(dt.Rows(0).Item("Data"))
            ElseIf dt.Rows.Count > 1 Then
                RaiseEvent Database_Message("Config name '" & sName & "' found more than once", True)
            Else
                If oDefaultValue Is Nothing Then RaiseEvent Database_Message("Config name '" & sName & "' not found", True)
            End If

            'use default value if is provided
            If sReturn = "" And Not oDefaultValue Is Nothing Then sReturn = oDefaultValue.ToString

            Return sReturn
        End Get
        Set(ByVal value As String)
            On Error Resume Next

            If ExecuteNonQuery("UPDATE Config SET " & IIf(Me.Version >= 2.5, "Modified=GETDATE(),", "") & "Data='" & Replace(value, "'", "''") & "' WHERE Name='" & Replace(sName, "'", "''") & "'") < 1 Then RaiseEvent Database_Message("Could not save config value for '" & sName & "'", True)
        End Set
    End Property

    Public Function Execute(ByVal sSQL As String, Optional ByVal bHandleError As Boolean = True, Optional ByVal bClearError As Boolean = True) As OleDbDataReader

        If bHandleError Or bClearError Then On Error GoTo ErrPtr
        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'create a command based on the inputted sql statement
        'then execute it
        'then if a select query was put in (not an action query) then return the results
        DBCmd = New OleDbCommand(sSQL, DB)
        Execute = DBCmd.ExecuteReader()

ErrPtr:
        'handle error
        If bHandleError Then ShowError(Err)
        If bClearError Then Err.Clear()

    End Function

    Public Function ExecuteNonQuery(ByVal sSQL As String, _
                                    Optional ByVal bHandleError As Boolean = True, _
                                    Optional ByVal bClearError As Boolean = True) As Integer

        If bHandleError Or bClearError Then On Error GoTo ErrPtr
        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'build the command and execute it
        DBCmd = New OleDbCommand(sSQL, DB)
        ExecuteNonQuery = DBCmd.ExecuteNonQuery

ErrPtr:
        'handle error
        If bHandleError Then ShowError(Err)
        If bClearError Then Err.Clear()

    End Function

    Public Function ExecuteScalar(ByVal sSQL As String, _
                                    Optional ByVal bHandleError As Boolean = True, _
                                    Optional ByVal bClearError As Boolean = True)

        If bHandleError Or bClearError Then On Error GoTo ErrPtr
        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        Dim oResult As Object

        'build the command and execute it
        DBCmd = New OleDbCommand(sSQL, DB)
        oResult = DBCmd.ExecuteScalar

        'null (and empty values) cause errors in the returning values
        'overcome this with a default value
        If oResult Is Nothing Then Return "" Else If oResult.ToString = "" Then Return ""

        Return oResult

ErrPtr:

        'handle error

        'if returning value is empty (an expected response when the query returns nothing) then dont return an error
        If Err.Number = &H5 Then Resume Next

        If bHandleError Then ShowError(Err)
        If bClearError Then Err.Clear()

    End Function

#Region "Open data sets and tables"

    Public Function OpenDataSet(ByVal sSql As String, _
                                Optional ByVal sSelectTable As String = "", _
                                Optional ByRef oleDBAdapter As OleDbDataAdapter = Nothing) As DataSet

        'opens a dataset and its underlying table and returns the dataset
        'such as having datasets fully populated and not having to maintain the connection while they are active elsewhere
        'particularily useful for loops that need to stay in action when data underneath them may change

        On Error GoTo ErrPtr

        Dim DS As DataSet = New DataSet

        'mapping is essential to push the dataset to the backend db
        'mapping names follow the source names as default, so tables without underlying structure can be used as the source
        'this sets the database table names, not the dataset table names

        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'if the adapter is not supplied then use the global adapter
        If oleDBAdapter Is Nothing Then oleDBAdapter = DBAdapter
        'without a name the table takes the adapter's default source table name
        If sSelectTable = "" Then sSelectTable = "Table"

        'init the oledb adapter and the commands within it that underpin it
        oleDBAdapter = New OleDbDataAdapter

        DBCmd = New OleDbCommand(sSql, DB)
        oleDBAdapter.SelectCommand = DBCmd

        'populate the dataset with the underlying table structure and all records
        'the table table name is mapped to the name in the source database
        'replacing the dataset vbase table name with that of the database table.
        'thie is essential for later table updates
        oleDBAdapter.FillSchema(DS, SchemaType.Source, sSelectTable)
        oleDBAdapter.Fill(DS, sSelectTable)

        Return DS

ErrPtr:
        'handle error
        ShowError(Err)

    End Function

    Public Function OpenTable(ByVal sSelect As String, _
                                ByVal sFrom As String, _
                                Optional ByVal sWhere As String = "", _
                                Optional ByVal sOrderBy As String = "") As DataTable


        Dim sSQL As String

        On Error GoTo ErrPtr

        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'build the sql statement from the table vars provided
        sSQL = "SELECT " & sSelect & " FROM " & sFrom
        If sWhere <> "" Then
            sSQL = sSQL & " WHERE " & sWhere
        End If
        If sOrderBy <> "" Then
            sSQL = sSQL & " ORDER BY " & sOrderBy
        End If

        'open the data set
        'create new instances of the adapter and command classes in order to fill the adapter
        DBAdapter = New OleDbDataAdapter
        DBCmd = New OleDbCommand(sSQL, DB)
        DBAdapter.SelectCommand = DBCmd

        'creates a new instance of the datatable and populates it with the data from the adapter just set up
        OpenTable = New DataTable
        DBAdapter.Fill(OpenTable)

ErrPtr:

        If Err.Number <> &H5 Then
            ShowError(Err)
        End If

    End Function

    Public Function OpenCustomTable(ByVal sSQL As String, Optional ByVal bShowError As Boolean = True) As DataTable

        On Error GoTo ErrPtr

        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'open the data set
        'create new instances of the adapter and command classes in order to fill the adapter
        DBAdapter = New OleDbDataAdapter
        DBCmd = New OleDbCommand(sSQL, DB)
        DBAdapter.SelectCommand = DBCmd

        'creates a new instance of the datatable and populates it with the data from the adapter just set up
        OpenCustomTable = New DataTable
        DBAdapter.Fill(OpenCustomTable)

ErrPtr:

        If bShowError Then ShowError(Err)

    End Function

    Public Function OpenSchema(ByVal sSQL As String) As DataTable

        On Error GoTo ErrPtr

        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'open the data set
        'create new instances of the adapter and command classes in order to fill the adapter
        DBAdapter = New OleDbDataAdapter
        DBCmd = New OleDbCommand(sSQL, DB)
        DBAdapter.SelectCommand = DBCmd

        'creates a new instance of the datatable and populates it with the data from the adapter just set up
        OpenSchema = New DataTable
        DBAdapter.FillSchema(OpenSchema, SchemaType.Source)


ErrPtr:
        ShowError(Err)

    End Function

    Public Function FillDataSet(ByVal sSql As String) As DataSet

        On Error GoTo ErrPtr

        Dim DS As DataSet = New DataSet

        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'fill a dataset from raw sql
        'no underlying structure in the resultant dataset

        Dim adapter As OleDbDataAdapter
        adapter = New OleDbDataAdapter(sSql, DB)
        adapter.Fill(DS)
        Return DS

ErrPtr:
        'handle error
        ShowError(Err)

    End Function

    Public Function FillDataTable(ByVal sSql As String, ByVal sTableName As String) As DataTable

        On Error GoTo ErrPtr

        Dim DT As New DataTable

        If Not ConnectedOk Then Exit Function
        If Not IsOpen() Then Connect(True)

        'fill a datatable from raw sql
        'no underlying structure in the resultant datatable
        'need to set table name so its available when used from a dataset

        Dim adapter As OleDbDataAdapter
        adapter = New OleDbDataAdapter(sSql, DB)
        adapter.Fill(DT)
        DT.TableName = sTableName
        Return DT

ErrPtr:
        'handle error
        ShowError(Err)

    End Function

#End Region

#Region "Get records from datasets and tables"

    Public Function ExistsInTable(ByRef rTable As DataTable, ByVal sWhere As String) As Boolean
        'returns true if >0 entries found in es live or data table returned from above functions
        Return rTable.Select(sWhere).Length > 0
    End Function

    Public Function SelectFirstRow(ByRef rTable As DataTable, Optional ByVal sWhere As String = "") As DataRow
        'returns the first row matching a filter or nothing
        If rTable Is Nothing Then
            Return Nothing
        ElseIf sWhere = "" Then
            'if no filter has been specasfied, just return the 1st row in the table
            If rTable.Rows.Count = 0 Then
                Return Nothing
            Else
                Return rTable.Rows(0)
            End If
        Else
            'filter has been specified, return 1st matching row if there is one
            Dim rRows() As DataRow = rTable.Select(sWhere)
            If rRows.Length > 0 Then
                Return rRows(0)
            Else
                Return Nothing
            End If
        End If
    End Function

#End Region

#Region "Update and delete records"

    Public Function UpdateRSRow(ByVal sWhere As String, _
                                ByVal sTable As String, _
                                ByRef dData As Dictionary(Of String, String)) As Long

        'Updates the table sent in sTable using the sWhere clause and the data dictionary dData
        'Returns the identity of an inserted row or the number of rows affected

        On Error GoTo ErrPtr

        Dim sSQL As String = ""
        Dim sValue As String, sFields As String, sValues As String
        Dim bInsert As Boolean

        'determines user requirement and builds the resultant SQL statement
        'if the request includes a where referring to a single ID = 0 record, or no record specified at all
        '   because in both cases, we need a new record to be inserted in the db
        'i) need to generate insert sql statement to create the new record
        'otherwise the sql is known to be an update instead of an insert
        'ii) need to generate update sql to update a single existing record

        Dim sSplitWhere() As String = Split(sWhere, "=")
        Dim ivValue As Object = -1

        'see if v ID is specified and get it
        'required to be able to return the reference of the record later
        If sSplitWhere.Length = 2 AndAlso IsNumber(sSplitWhere(1)) Then
            ivValue = ToLng(sSplitWhere(1))
        End If

        'test to see if we want an insert or an update
        'all of the following trigger an insert, otherwise it is an update
        ' ID=0 specifically asks for a zero ID
        ' ID= specifically asks for a zero ID
        ' anything else we assume is an update
        If sWhere = "" Or sWhere = "ID=0" Or (sSplitWhere.Length = 2 And ivValue = 0) Then

            bInsert = True

            sFields = ""
            sValues = ""
            'builds the resultant sql statement on the where and table request
            For Each kvp As KeyValuePair(Of String, String) In dData
                sValue = kvp.Value
                If sValue <> "NULL" Then sValue = "'" & Replace(sValue, "'", "''") & "'"
                sFields = sFields & "[" & kvp.Key & "],"
                sValues = sValues & sValue & ","
            Next
            TrimEnd(sFields, ",")
            TrimEnd(sValues, ",")
            sSQL = "INSERT INTO " & sTable & " (" & sFields & ") VALUES (" & sValues & ")"

        Else
            bInsert = False

            'build the resultant sql statement on the where and table request
            For Each kvp As KeyValuePair(Of String, String) In dData
                sValue = kvp.Value
                If sValue <> "NULL" Then sValue = "'" & Replace(sValue, "'", "''") & "'"
                sSQL = sSQL & "[" & kvp.Key & "]=" & sValue & ","
            Next
            TrimEnd(sSQL, ",")

            sSQL = "UPDATE " & sTable & " SET " & sSQL

            'add where clause if user is interested
            'which should always be
            If sWhere <> "" Then sSQL = sSQL & " WHERE " & sWhere

        End If

        'now can update the table
        Dim iResult As Integer = ExecuteNonQuery(sSQL, True, True)

        If iResult > 0 Then

            'there was a valid update occurred

            'always return the id of the inserted row if caller asked for it with ID=0 or a known ID>0
            'caller asked for a specific row to be updated
            If ivValue > 0 Then Return ivValue

            'caller wanted a new row but didnt specify a row so query the inserted row and return it
            If bInsert Then ivValue = GetInsertedID()
            If ivValue > 0 Then Return ivValue

            'otherwise just return the number of rows affected
            Return iResult

        Else

            'nothing has been updated
            If bInsert Then
                RaiseEvent Database_Message("Failed to insert a new record! No new record added.", True)
            Else
                RaiseEvent Database_Message("Failed to update record with '" & sWhere & "'!", True)
            End If
            Return 0

        End If

ErrPtr:

        ShowError(Err)

    End Function

    Public Function DeleteRSRow(ByVal sTable As String, _
                                ByVal sWhere As String, _
                                Optional ByVal bShowMsg As Boolean = True) As Boolean

        'Returns true if record is deleted
        Dim dataTableDeletingFrom As DataTable
        Dim sSQL As String
        Dim answer As MsgBoxResult

        Dim iCount As Integer

        dataTableDeletingFrom = OpenTable("*", sTable, sWhere)
        If dataTableDeletingFrom Is Nothing Then Return False
        iCount = dataTableDeletingFrom.Rows.Count

        If iCount < 1 Then
            'nothing to delete
            If bShowMsg Then RaiseEvent Database_Message("There are no records to delete!", True)
            Return False
        End If

        If bShowMsg Then
            If iCount = 1 Then
                answer = MsgBox("Are you sure you want to delete the selected record?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Delete Confirmation")
                If answer <> MsgBoxResult.Yes Then Return False
            ElseIf iCount > 1 Then
                answer = MsgBox("Are you sure you want to delete the selected " & iCount & " records?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Delete Confirmation")
                If answer <> MsgBoxResult.Yes Then Return False
            End If
        End If

        sSQL = "DELETE FROM " & sTable & " WHERE " & sWhere

        Return (ExecuteNonQuery(sSQL, True, True) = iCount)

    End Function

#End Region

#Region "Info functions"

    Public Function RecordCount(ByVal sTable As String, Optional ByVal sWhere As String = "", Optional ByVal bHandleError As Boolean = True) As Integer
        On Error GoTo ErrPtr
        Dim iCount As Object
        If sWhere <> "" Then
            iCount = ExecuteScalar("SELECT COUNT(*) FROM " & sTable & " WHERE " & sWhere, bHandleError, True)
        Else
            iCount = ExecuteScalar("SELECT COUNT(*) FROM " & sTable, bHandleError, True)
        End If
        If iCount < 0 Then iCount = 0
        Return CInt(iCount)
ErrPtr:
        If bHandleError Then
            Return 0
        Else
            If Err.Number > 0 Then Err.Raise(Err.Number, "RecordCount", Err.Description)
        End If
    End Function

    Public Function GetInsertedID() As Long
        'after running an update query with an inset
        'queries the database to return the insert reference
        Return ToLng(ExecuteScalar("SELECT @@IDENTITY", True, True))
    End Function

    Public Function GetFieldValue(ByVal sSelectField As String, ByVal sTable As String, Optional ByVal sWhere As String = "", Optional ByVal sOrderBy As String = "") As Object
        'returns the first record that matches the given selection criteria
        'may return null or empty strings
        Dim sSQL As String
        Dim oScalar As Object

        sSQL = "SELECT " & sSelectField & " FROM " & sTable
        If sWhere <> "" Then sSQL = sSQL & " WHERE " & sWhere
        If sOrderBy <> "" Then sSQL = sSQL & " ORDER BY " & sOrderBy

        oScalar = ExecuteScalar(sSQL, True, True)
        If oScalar Is Nothing OrElse oScalar.GetType.ToString = "System.DBNull" Then oScalar = ""

        Return oScalar
    End Function

    Public Function GetFieldType(ByVal sSelectField As String, ByVal sTable As String) As String
        'returns the data type of a given field
        Dim dt As DataTable
        dt = OpenTable("TOP 1 " & sSelectField, sTable, "", "")
        If dt.Rows.Count = 1 Then
            Return dt.Rows(0).Item(0).GetType().ToString
        Else
            Return ""
        End If
    End Function

    Public Function OffsetFieldValue(ByVal sSelectField As String, ByVal sTable As String, ByVal sWhere As String, ByVal dOffsetValue As Decimal) As Boolean

        'this function adds a numeric value to any single field in the selected table
        'can be used to add 1 to an Id field for example
        'returns true if table has been updated successfully

        Dim sSQL As String

        sSQL = "UPDATE " & sTable & " SET " & sSelectField & "=(" & sSelectField _
            & "+'" & dOffsetValue.ToString(Globalization.CultureInfo.InvariantCulture) & "')"
        If sWhere <> "" Then sSQL = sSQL & " WHERE " & sWhere

        Return ExecuteNonQuery(sSQL) > 0

    End Function

#End Region

    Public Function RestoreDatabase(ByVal sFile As String, ByVal sDBName As String, Optional ByVal bShowMessages As Boolean = True) As Boolean

        'restores sFile to sDBName
        'if sFile is compressed then first decompresses it

        On Error GoTo ErrPtr

        Dim sMessage As String = ""
        Dim sNewFile As String
        Dim slFiles As ArrayList

        If sFile = "" Then GoTo RestoreFailed

        sNewFile = ""
        If sDBName = "" Then
            sDBName = InputBox("Specify the database name")
        End If
        If sDBName = "" Then
            sMessage = "No database name was specified to restore to"
            GoTo RestoreFailed
        End If

        If InStr(sFile, ".bak.zip") Then
            'file is compressed so first decompress it
            'supply the dir name as a filter so if the zip contains other files we dont extract them
            slFiles = ExtractFile(sFile, GetPathOnly(sFile))
            If slFiles.Count > 0 Then sNewFile = slFiles.Item(0)
            If Not IO.File.Exists(sNewFile) Then
                sMessage = "Unable to decompress backup file"
                GoTo RestoreFailed
            End If

            'file successfully extracted so point to it now
            sFile = sNewFile
        End If

        'sFile is now a plain file

        'connect to the restore database
        If ConnectToMaster(True) = False Then
            OwnerPPInstance.OpenConnection()
            Return False
        End If

        'quote the database name and the file path so they cannot break out of the statements
        Dim sSafeDBName As String = "[" & Replace(sDBName, "]", "]]") & "]"
        Dim sSafeFile As String = Replace(sFile, "'", "''")

        'execute the instructions that tell an sql server to restore a database
        'this is a syncronous action that returns on completion (or error)
        ExecuteNonQuery("ALTER DATABASE " & sSafeDBName & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE")
        'a failed statement gives 0 rows, where a restore gives -1
        Dim bRestored As Boolean = (ExecuteNonQuery("RESTORE DATABASE " & sSafeDBName & " FROM DISK='" & sSafeFile & "' WITH REPLACE") <> 0)
        ExecuteNonQuery("ALTER DATABASE " & sSafeDBName & " SET MULTI_USER")

        'cleanup temp backup file
        If sNewFile <> "" Then
            IO.File.Delete(sNewFile)
        End If

        'reconnect to the database, restored or not
        OwnerPPInstance.OpenConnection()

        If Not bRestored Then
            sMessage = "Failed to restore the database"
            GoTo RestoreFailed
        End If

        If bShowMessages Then RaiseEvent Database_Message("Database restored successfully", False)
        Return True

RestoreFailed:

        If bShowMessages Then RaiseEvent Database_Message(sMessage, True)
        Return False

ErrPtr:
        ShowError(Err)

    End Function

End Class

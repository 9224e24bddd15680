' Runs one query against every node of a cluster in parallel, copies each node's rows into a
' single table on a secondary database, then runs a second query over that table to combine them.
' Execute prepares the table and starts one ParitionedQueryClass worker per node on its own
' thread. It waits for all workers, then checks each worker's StatusMessage before querying the
' gathered table. Workers share no objects, only the table name and connection strings, so the
' table must exist before any thread starts. Failures come back as StatusMessage text and a
' Nothing result, not as exceptions.
Option Explicit On

Imports System.Data
Imports System.ComponentModel

Public NotInheritable Class Query

    ''' <summary>
    ''' Selects what Execute returns; any value other than DataReader takes the DataSet branch.
    ''' </summary>
    Public Enum ResultSetType
        DataReader = 1
        DataSet = 2
    End Enum

    ''' <summary>
    ''' Picks which provider assembly Execute and every worker load by reflection; each worker
    ''' receives a copy of this choice.
    ''' </summary>
    Public Enum ProviderType
        ODBCNET = 1
        dbProvider = 2
        MySQLDirect = 3
    End Enum

    Public ProviderKind As ProviderType
    Public ResultSetKind As ResultSetType
    ''' <summary>
    ''' Each entry becomes one worker thread. Its connection string is where that node's rows are
    ''' read; server and database appear only in error messages.
    ''' </summary>
    Public ClusterNodes() As tClusterNodeListType
    ' The database where the node rows are gathered. It must hold the tables that the query
    ' reads, since TableName is created from them.
    Public SecondaryConnectionString As String
    ''' <summary>
    ''' Dropped and recreated on every Execute, so an existing table of this name on the secondary
    ''' database is lost; it also names the DataSet table.
    ''' </summary>
    Public TableName As String
    ''' <summary>
    ''' Applied to every command here and in each worker, in seconds as IDbCommand.CommandTimeout
    ''' uses.
    ''' </summary>
    Public CommandTimeout As Int32
    ''' <summary>
    ''' Set to "Error &lt;number&gt;, &lt;description&gt;" on failure, with server and database
    ''' appended when a worker failed.
    ''' </summary>
    Public StatusMessage As String

    ''' <summary>
    ''' Runs sQuery on every node of ClusterNodes, gathers their rows in TableName on the secondary
    ''' database and returns them re-aggregated, as an open DataReader (closing it closes its
    ''' connection) or as a DataSet. Returns Nothing on failure; StatusMessage is empty on success.
    ''' </summary>
    Public Function Execute(ByVal sQuery As String) As Object
        Dim clsConn As IDbConnection
        Dim clsCmd As IDbCommand
        Dim sEmptyQuery As String
        Dim sResultQuery As String
        Dim clsParts() As ParitionedQueryClass
        Dim clsThreads() As System.Threading.Thread
        Dim clsDataSet As DataSet
        Dim nNode As Integer
        Try
            ' An unsupported keyword ends the run here, before any connection is opened.
            sResultQuery = BuildEmptyResultQuery(sQuery, sEmptyQuery, TableName)
            ' Left takes the first 11 characters, so a result beginning "Error 9990," is passed
            ' through unchanged as the status.
            If Left(sResultQuery, 11) = "Error 9990," Then
                StatusMessage = sResultQuery
                Return Nothing
            End If
            Select Case ProviderKind
                Case ProviderType.ODBCNET
                    clsConn = Reflection.Assembly.Load("Microsoft.Data.Odbc").CreateInstance("Microsoft.Data.Odbc.OdbcConnection")
                Case ProviderType.dbProvider
                    clsConn = Reflection.Assembly.Load("dbProvider").CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlConnection")
                Case ProviderType.MySQLDirect
                    clsConn = Reflection.Assembly.Load("CoreLab.MySql").CreateInstance("CoreLab.MySql.MySqlConnection")
            End Select
            ' Execute itself works only on the secondary database, for setup and the final query;
            ' the nodes are read only by the workers.
            clsConn.ConnectionString = SecondaryConnectionString
            clsConn.Open()
            ' Commands made by CreateCommand are bound to clsConn, so the drop, create and final
            ' query all share this one connection.
            clsCmd = clsConn.CreateCommand()
            clsCmd.CommandTimeout = CommandTimeout
            ' Dropping first means each run starts from an empty table, so rows from an earlier
            ' Execute never mix into the result.
            clsCmd.CommandText = "DROP TABLE IF EXISTS " & TableName
            clsCmd.ExecuteNonQuery()
            ' sEmptyQuery follows the table name in CREATE TABLE, so it fixes the columns that
            ' every worker's schema load and inserts rely on.
            clsCmd.CommandText = "CREATE TABLE " & TableName & " " & sEmptyQuery
            clsCmd.ExecuteNonQuery()
            'copy every node on its own thread
            ReDim clsParts(UBound(ClusterNodes))
            ReDim clsThreads(UBound(ClusterNodes))
            For nNode = 0 To UBound(ClusterNodes)
                ' Each worker gets its own copy of the settings, so the threads meet only in the
                ' gathered table on the secondary database.
                clsParts(nNode) = New ParitionedQueryClass
                clsParts(nNode).ProviderKind = ProviderKind
                clsParts(nNode).SourceQuery = sQuery
                clsParts(nNode).PrimaryConnectionString = ClusterNodes(nNode)._sConnectionString
                clsParts(nNode).SecondaryConnectionString = SecondaryConnectionString
                clsParts(nNode).TableName = TableName
                clsParts(nNode).CommandTimeout = CommandTimeout
                ' AddressOf binds to this particular instance, so each thread fills from its own
                ' node.
                clsThreads(nNode) = New System.Threading.Thread(AddressOf clsParts(nNode).FillResults)
                clsThreads(nNode).Start()
            Next
            ' Join waits for every thread, even after one has failed, so the final query never
            ' runs while rows are still arriving.
            For nNode = 0 To UBound(ClusterNodes)
                clsThreads(nNode).Join()
            Next
            ' The first failing node in array order is reported and later failures are not. No
            ' rows are returned even if other nodes succeeded, and the table keeps whatever was
            ' already inserted.
            For nNode = 0 To UBound(ClusterNodes)
                If clsParts(nNode).StatusMessage <> "" Then
                    clsConn.Close()
                    StatusMessage = clsParts(nNode).StatusMessage & " (server " & ClusterNodes(nNode)._sServer & ", database " & ClusterNodes(nNode)._sDatabase & ")"
                    Return Nothing
                End If
            Next
            're-aggregate the gathered rows
            clsCmd.CommandText = sResultQuery
            If ResultSetKind = ResultSetType.DataReader Then
                ' CloseConnection ties the connection's life to the reader, so this path must not
                ' close clsConn itself.
                Execute = clsCmd.ExecuteReader(CommandBehavior.CloseConnection)
            Else
                clsDataSet = New DataSet
                ' Load reads the reader to its end into a table named TableName, which is why
                ' closing the connection right after is possible.
                clsDataSet.Load(clsCmd.ExecuteReader(), LoadOption.OverwriteChanges, TableName)
                clsConn.Close()
                Execute = clsDataSet
            End If
            StatusMessage = ""
        Catch
            ' Err still describes the caught exception inside Catch; Execute was not assigned on
            ' any path that can throw here, so the caller gets Nothing.
            StatusMessage = "Error " & CStr(Err.Number) & ", " & Err.Description
            ' The check covers failures raised before a connection object exists.
            If Not clsConn Is Nothing Then clsConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies the rows of SourceQuery on one node into TableName on the secondary database. Execute
    ''' sets every field before starting FillResults on a thread and reads StatusMessage after Join.
    ''' </summary>
    Protected Class ParitionedQueryClass
        Public ProviderKind As ProviderType
        Public SourceQuery As String
        Public PrimaryConnectionString As String
        Public SecondaryConnectionString As String
        Public TableName As String
        Public CommandTimeout As Int32
        ''' <summary>
        ''' Cleared at the end of a successful copy; Execute treats any non-empty value as that
        ''' node's failure.
        ''' </summary>
        Public StatusMessage As String
        ''' <summary>
        ''' Opens a reader on the node and a separate connection on the secondary database, builds
        ''' an adapter for TableName suited to the provider, then moves the reader's records into
        ''' the table one row at a time.
        ''' </summary>
        Public Sub FillResults()
            Dim clsProviderNETAssembly As Reflection.Assembly
            Dim clsLocalConn As IDbConnection
            Dim clsRemoteConn As IDbConnection
            Dim clsLocalCmd As IDbCommand
            Dim clsRemoteCmd As IDbCommand
            Dim clsReader As IDataReader
            Dim clsDataAdapter As Object
            Dim clsCmdBuilder As Object
            Dim sFields() As String
            Dim sArgs() As String
            Dim clsLocalDataSet As New DataSet
            Dim clsLocalDataRow As DataRow
            Dim nField As Integer
            ' One element, because the builder's constructor is reached through CreateInstance,
            ' which takes its arguments as an object array.
            Dim clsAdapters(0) As IDbDataAdapter
            Try
                Select Case ProviderKind
                    Case ProviderType.ODBCNET
                        clsProviderNETAssembly = Reflection.Assembly.Load("Microsoft.Data.Odbc")
                        clsLocalConn = clsProviderNETAssembly.CreateInstance("Microsoft.Data.Odbc.OdbcConnection")
                        clsLocalCmd = clsProviderNETAssembly.CreateInstance("Microsoft.Data.Odbc.OdbcCommand")
                        clsRemoteConn = clsProviderNETAssembly.CreateInstance("Microsoft.Data.Odbc.OdbcConnection")
                        clsRemoteCmd = clsProviderNETAssembly.CreateInstance("Microsoft.Data.Odbc.OdbcCommand")
                    Case ProviderType.dbProvider
                        clsProviderNETAssembly = Reflection.Assembly.Load("dbProvider")
                        clsLocalConn = clsProviderNETAssembly.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlConnection")
                        clsLocalCmd = clsProviderNETAssembly.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlCommand")
                        clsRemoteConn = clsProviderNETAssembly.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlConnection")
                        clsRemoteCmd = clsProviderNETAssembly.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlCommand")
                    Case ProviderType.MySQLDirect
                        clsProviderNETAssembly = Reflection.Assembly.Load("CoreLab.MySql")
                        clsLocalConn = clsProviderNETAssembly.CreateInstance("CoreLab.MySql.MySqlConnection")
                        clsLocalCmd = clsProviderNETAssembly.CreateInstance("CoreLab.MySql.MySqlCommand")
                        clsRemoteConn = clsProviderNETAssembly.CreateInstance("CoreLab.MySql.MySqlConnection")
                        clsRemoteCmd = clsProviderNETAssembly.CreateInstance("CoreLab.MySql.MySqlCommand")
                End Select
                'Remote source
                clsRemoteConn.ConnectionString = PrimaryConnectionString
                clsRemoteConn.Open()
                clsRemoteCmd.Connection = clsRemoteConn
                clsRemoteCmd.CommandTimeout = CommandTimeout
                'Local target
                clsLocalConn.ConnectionString = SecondaryConnectionString
                clsLocalConn.Open()
                clsLocalCmd.Connection = clsLocalConn
                clsLocalCmd.CommandTimeout = CommandTimeout
                'execute remote query
                clsRemoteCmd.CommandText = SourceQuery
                ' The reader stays open for the whole copy; inserts go over clsLocalConn, a second
                ' connection, so the reader's connection is never reused while it is busy.
                clsReader = clsRemoteCmd.ExecuteReader()
                'read one record to initialize schema
                If clsReader.Read Then
                    'create DataAdapter, CommandBuilder and DataSet shortcut
                    Select Case ProviderKind
                        Case ProviderType.ODBCNET
                            clsDataAdapter = clsProviderNETAssembly.CreateInstance("Microsoft.Data.Odbc.OdbcDataAdapter")
                            clsDataAdapter.SelectCommand = clsProviderNETAssembly.CreateInstance("Microsoft.Data.Odbc.OdbcCommand")
                            ' WHERE 0=1 returns no rows, so Fill brings only the table's columns
                            ' into clsLocalDataSet; every data row comes from the node.
                            clsDataAdapter.SelectCommand.CommandText = "SELECT * FROM " & TableName & " WHERE 0=1"
                            clsDataAdapter.SelectCommand.Connection = clsLocalConn
                            'load the data adapter from source table
                            clsDataAdapter.Fill(clsLocalDataSet, TableName)
                            'create command builder
                            clsCmdBuilder = clsProviderNETAssembly.CreateInstance("Microsoft.Data.Odbc.OdbcCommandBuilder")
                            ' Attaching the adapter lets the builder supply the insert command
                            ' that Update needs.
                            clsCmdBuilder.DataAdapter = clsDataAdapter

                        Case ProviderType.dbProvider

                            'create list of fields and variables to be able to insert hard coded data
                            ReDim sFields(clsReader.FieldCount - 1)
                            ReDim sArgs(clsReader.FieldCount - 1)
                            For nField = 0 To clsReader.FieldCount - 1
                                'use quoted names
                                sFields(nField) = "`" & clsReader.GetName(nField) & "`"
                                'create fixed length placeholder names version
                                'not necesary, but the kind of thing that keeps bugs away
                                sArgs(nField) = "@col" & Format(nField, "00000")
                            Next
                            'create dataadapter shortcut
                            clsDataAdapter = clsProviderNETAssembly.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlDataAdapter")
                            clsDataAdapter.SelectCommand = clsProviderNETAssembly.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlCommand")
                            'schema load command
                            clsDataAdapter.SelectCommand.CommandText = "SELECT * FROM " & TableName & " WHERE 0=1"
                            clsDataAdapter.SelectCommand.Connection = clsLocalConn
                            'hard coded insert command
                            clsDataAdapter.InsertCommand = clsProviderNETAssembly.CreateInstance("eInfoDesigns.dbProvider.MySqlClient.MySqlCommand")
                            ' Column names come from the node's reader, so they must exist in
                            ' TableName; three fields a, b, c give INSERT INTO t (`a`,`b`,`c`)
                            ' VALUES ( @col00000 , @col00001 , @col00002 ).
                            clsDataAdapter.InsertCommand.CommandText = "INSERT INTO " & TableName & " (" & Join(sFields, ",") & ") VALUES ( " & Join(sArgs, " , ") & " )"
                            clsDataAdapter.InsertCommand.Connection = clsLocalConn
                            'create insert parameters
                            For nField = 0 To clsReader.FieldCount - 1
                                'Add name
                                clsDataAdapter.InsertCommand.Parameters.Add(sArgs(nField), clsReader.GetFieldType(nField))
                                'Adjust some settings
                                clsDataAdapter.InsertCommand.Parameters(nField).IsNullable = True
                                ' SourceColumn maps the parameter to the DataSet column of the
                                ' same name when Update runs the insert.
                                clsDataAdapter.InsertCommand.Parameters(nField).SourceColumn = clsReader.GetName(nField)
                            Next
                            'load the data adapter from source table
                            clsDataAdapter.Fill(clsLocalDataSet, TableName)

                        Case ProviderType.MySQLDirect
                            clsDataAdapter = clsProviderNETAssembly.CreateInstance("CoreLab.MySql.MySqlDataAdapter")
                            clsDataAdapter.SelectCommand = clsProviderNETAssembly.CreateInstance("CoreLab.MySql.MySqlCommand")
                            clsDataAdapter.SelectCommand.CommandText = "SELECT * FROM " & TableName & " WHERE 0=1"
                            clsDataAdapter.SelectCommand.Connection = clsLocalConn
                            'load the data adapter from source table
                            clsDataAdapter.Fill(clsLocalDataSet, TableName)
                            'create command builder
                            clsAdapters(0) = clsDataAdapter
                            ' This CreateInstance overload passes clsAdapters to the builder's
                            ' constructor, attaching the builder to the adapter.
                            clsCmdBuilder = clsProviderNETAssembly.CreateInstance("CoreLab.MySql.MySqlCommandBuilder", True, System.Reflection.BindingFlags.Default, Nothing, clsAdapters, Nothing, Nothing)
                    End Select
                    'pushes first readed record
                    Do
                        ' NewRow follows the schema loaded from TableName and fields are assigned
                        ' by position, so the node's column order must match the table's.
                        clsLocalDataRow = clsLocalDataSet.Tables(0).NewRow
                        'Populate new row
                        For nField = 0 To clsReader.FieldCount - 1
                            If ProviderKind = ProviderType.dbProvider Then
                                ' For this provider a null field is written as DBNull explicitly;
                                ' the other providers copy the value as read.
                                If clsReader.IsDBNull(nField) = True Then
                                    clsLocalDataRow(nField) = System.DBNull.Value
                                Else
                                    clsLocalDataRow(nField) = clsReader(nField)
                                End If
                            Else
                                clsLocalDataRow(nField) = clsReader(nField)
                            End If
                        Next
                        clsLocalDataSet.Tables(0).Rows.Add(clsLocalDataRow)

                        ' Only the row just added is in the Added state, since each earlier Update
                        ' accepted its changes, so each call inserts exactly one row while the
                        ' DataSet keeps growing.
                        clsDataAdapter.Update(clsLocalDataSet, TableName)

                    Loop While clsReader.Read 'Notably, one read is already done
                    clsReader.Close()

                    ' Adapter and builder are released here; each call to FillResults builds new
                    ' ones.
                    clsDataAdapter = Nothing
                    clsCmdBuilder = Nothing
                End If

                ' Also reached when the node returned no rows; then nothing is inserted and the
                ' copy still counts as a success.
                clsLocalConn.Close()
                clsReader = Nothing
                clsLocalCmd.Dispose()
                clsLocalConn.Dispose()
                clsRemoteConn.Close()
                clsRemoteCmd.Dispose()
                clsRemoteConn.Dispose()
                StatusMessage = ""
            Catch
                ' Every failure, including an assembly that cannot be loaded, ends here with the
                ' error number and description, and what it opened is closed.
                StatusMessage = "Error " & CStr(Err.Number) & ", " & Err.Description
                If Not clsReader Is Nothing Then clsReader.Close()
                If Not clsLocalCmd Is Nothing Then clsLocalCmd.Dispose()
                If Not clsLocalConn Is Nothing Then clsLocalConn.Close()
                If Not clsRemoteCmd Is Nothing Then clsRemoteCmd.Dispose()
                If Not clsRemoteConn Is Nothing Then clsRemoteConn.Close()
            End Try
        End Sub
    End Class
End Class

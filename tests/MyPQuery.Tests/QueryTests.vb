Imports System.Data
Imports MySqlConnector
Imports MyPQuery
Imports Xunit

' The jobs of shared/JOBS.md through Query.Execute, against the private MariaDB server of
' tests/mariadb.sh: two node databases and a secondary one, each with the table sales.
Public Class QueryTests
    ''' <summary>
    ''' If with two arguments falls back to the default only when the variable is unset, so a
    ''' variable set to an empty value is used as it is.
    ''' </summary>
    Private Shared ReadOnly sHost As String = Setting("MYPQUERY_DB_HOST", "127.0.0.1")
    ''' <summary>
    ''' The string ends with "Database=" so that appending a database name completes it. The setup
    ''' and OpenConnections use it bare, because their statements qualify every table with its
    ''' database.
    ''' </summary>
    Private Shared ReadOnly sLogin As String = "Server=" & sHost & ";Port=" & Setting("MYPQUERY_DB_PORT", "3307") & ";User=" & Setting("MYPQUERY_DB_USER", "mypquery") & ";Password=" & Setting("MYPQUERY_DB_PASSWORD", "mypquery") & ";Database="
    ''' <summary>
    ''' Node1 gives north 3/16/10 and south 1/7/7, and node2 gives south 2/6/4 and north 2/26/20.
    ''' Summing the counts and totals and taking the largest maximum yields north 5/42/20 and south
    ''' 3/13/7, which is sGroupedRows.
    ''' </summary>
    Private Const sGrouped As String = "SELECT region, COUNT(*) AS n, SUM(amount) AS total, MAX(amount) FROM sales GROUP BY region ORDER BY n DESC LIMIT 2"
    ' Each node's own LIMIT 2 leaves east out.
    Private Const sGroupedRows As String = "region n total MAX(amount)|north 5 42 20|south 3 13 7"

    ''' <summary>
    ''' This runs once, before the first test. It drops and recreates every database, so each run
    ''' starts from the same nine rows. mypq_empty gets no sales table, and the failure tests rely
    ''' on that.
    ''' </summary>
    Shared Sub New()
        Dim sNodeRows As String() = {"mypq_node1 north 10", "mypq_node1 north 5", "mypq_node1 north 1", "mypq_node1 south 7", "mypq_node2 south 2", "mypq_node2 south 4", "mypq_node2 north 20", "mypq_node2 north 6", "mypq_node2 east 3"}
        Using clsConn As New MySqlConnection(sLogin)
            clsConn.Open()
            For Each sDatabase In {"mypq_node1", "mypq_node2", "mypq_local"}
                Call New MySqlCommand("DROP DATABASE IF EXISTS " & sDatabase & "; CREATE DATABASE " & sDatabase & "; CREATE TABLE " & sDatabase & ".sales (region VARCHAR(10), amount INT)", clsConn).ExecuteNonQuery()
            Next
            Call New MySqlCommand("DROP DATABASE IF EXISTS mypq_empty; CREATE DATABASE mypq_empty", clsConn).ExecuteNonQuery()
            ' Each entry is "database region amount", so the first field picks the target
            ' database's sales table.
            For Each sRow In sNodeRows
                Dim sFields() As String = sRow.Split(" "c)
                Dim clsCmd As New MySqlCommand("INSERT INTO " & sFields(0) & ".sales VALUES (@region, @amount)", clsConn)
                clsCmd.Parameters.AddWithValue("@region", sFields(1))
                clsCmd.Parameters.AddWithValue("@amount", CInt(sFields(2)))
                clsCmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    Private Shared Function Setting(ByVal sName As String, ByVal sDefault As String) As String
        Return If(Environment.GetEnvironmentVariable(sName), sDefault)
    End Function

    Private Shared Function NewQuery(ByVal eProvider As Query.ProviderType, ByVal eKind As Query.ResultSetType, ByVal sSecondary As String, ParamArray sNodes() As String) As Query
        Dim clsQuery As New Query
        ' Only the ODBC provider needs a Driver= part. It goes ahead of the same key/value pairs
        ' that MySqlConnector takes unchanged.
        Dim sPrefix As String = If(eProvider = Query.ProviderType.ODBCNET, "Driver={MariaDB Unicode};", "")
        clsQuery.ProviderKind = eProvider
        clsQuery.ResultSetKind = eKind
        clsQuery.SecondaryConnectionString = sPrefix & sLogin & sSecondary
        ' Each provider gets its own result table in the secondary database, for example
        ' result_ODBCNET.
        clsQuery.TableName = "result_" & eProvider.ToString()
        clsQuery.CommandTimeout = 30
        ReDim clsQuery.ClusterNodes(sNodes.Length - 1)
        For nNode = 0 To sNodes.Length - 1
            clsQuery.ClusterNodes(nNode)._sServer = sHost
            clsQuery.ClusterNodes(nNode)._sDatabase = sNodes(nNode)
            clsQuery.ClusterNodes(nNode)._sConnectionString = sPrefix & sLogin & sNodes(nNode)
        Next
        Return clsQuery
    End Function

    ' The column names, then each row, fields split by spaces and rows by "|".
    Private Shared Function Rows(ByVal clsReader As IDataReader) As String
        Dim sRows As New List(Of String)
        ' The header row comes first, then one line per row. The reader is closed here, which also
        ' closes an open DataReader returned by Execute.
        sRows.Add(String.Join(" ", Enumerable.Range(0, clsReader.FieldCount).Select(Function(n) clsReader.GetName(n))))
        While clsReader.Read()
            sRows.Add(String.Join(" ", Enumerable.Range(0, clsReader.FieldCount).Select(Function(n) clsReader(n).ToString())))
        End While
        clsReader.Close()
        Return String.Join("|", sRows)
    End Function

    <Theory>
    <InlineData(Query.ProviderType.ODBCNET)>
    <InlineData(Query.ProviderType.dbProvider)>
    <InlineData(Query.ProviderType.MySQLDirect)>
    Public Sub GathersEveryNodeIntoOneReaggregatedDataSet(ByVal eProvider As Query.ProviderType)
        Dim clsQuery As Query = NewQuery(eProvider, Query.ResultSetType.DataSet, "mypq_local", "mypq_node1", "mypq_node2")
        Dim clsResult As DataSet = clsQuery.Execute(sGrouped)
        ' Success leaves StatusMessage as an empty string, and the failure tests check that it
        ' starts with "Error ".
        Assert.Equal("", clsQuery.StatusMessage)
        Assert.Equal(sGroupedRows, Rows(clsResult.Tables(0).CreateDataReader()))
    End Sub

    <Fact>
    Public Sub ReturnsTheSameRowsAsAnOpenDataReader()
        Dim clsQuery As Query = NewQuery(Query.ProviderType.MySQLDirect, Query.ResultSetType.DataReader, "mypq_local", "mypq_node1", "mypq_node2")
        Dim clsResult As IDataReader = clsQuery.Execute(sGrouped)
        Assert.Equal("", clsQuery.StatusMessage)
        Assert.Equal(sGroupedRows, Rows(clsResult))
    End Sub

    <Fact>
    Public Sub RefusesAnUnsupportedKeywordBeforeAnyConnection()
        ' The setup never creates mypq_missing, so any connection attempt would fail. Getting the
        ' keyword error instead shows that the SELECT is checked first.
        Dim clsQuery As Query = NewQuery(Query.ProviderType.MySQLDirect, Query.ResultSetType.DataSet, "mypq_missing", "mypq_missing")
        Assert.Null(clsQuery.Execute("SELECT region, avg(amount) AS mean FROM sales GROUP BY region"))
        ' The keyword is reported in upper case even though the query writes avg.
        Assert.Equal("Error 9990, Unsupported SQL Keyword Used: AVG", clsQuery.StatusMessage)
    End Sub

    ' A node that cannot be reached, a node without the table sales (mypq_empty), and a secondary
    ' database without it: each failure is reported, and no connection to mypq_empty stays open.
    <Theory>
    <InlineData("mypq_local", "mypq_missing")>
    <InlineData("mypq_local", "mypq_empty")>
    <InlineData("mypq_empty", "mypq_node2")>
    Public Sub ReportsTheNodeThatFails(ByVal sSecondary As String, ByVal sNode As String)
        Dim clsQuery As Query = NewQuery(Query.ProviderType.MySQLDirect, Query.ResultSetType.DataSet, sSecondary, "mypq_node1", sNode)
        Assert.Null(clsQuery.Execute(sGrouped))
        Assert.StartsWith("Error ", clsQuery.StatusMessage)
        ' With mypq_local as secondary, the failure comes from the node, and the message ends with
        ' its server and database. With mypq_empty as secondary, the secondary lacks the sales
        ' table, and the message ends with the server's own "doesn't exist" text.
        Assert.EndsWith(If(sSecondary = "mypq_local", "(server " & sHost & ", database " & sNode & ")", "doesn't exist"), clsQuery.StatusMessage)
        Assert.Equal(0, OpenConnections("mypq_empty"))
    End Sub

    ' The server's connections to sDatabase, once the pool has closed its idle ones.
    Private Shared Function OpenConnections(ByVal sDatabase As String) As Long
        ' Clearing the pools closes idle pooled connections, so only connections still held open
        ' by the code under test stay in PROCESSLIST. This connection names no database and is not
        ' counted.
        MySqlConnection.ClearAllPools()
        Using clsConn As New MySqlConnection(sLogin)
            clsConn.Open()
            Dim clsCmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE DB = @db", clsConn)
            clsCmd.Parameters.AddWithValue("@db", sDatabase)
            ' A closed connection leaves the list a moment later.
            For nTry = 1 To 50
                ' The loop polls at most 50 times, 100 ms apart, about five seconds in all. If the
                ' count never reaches 0, the last count is returned and the test's assert fails.
                OpenConnections = clsCmd.ExecuteScalar()
                If OpenConnections = 0 Then Exit For
                Threading.Thread.Sleep(100)
            Next
        End Using
    End Function
End Class

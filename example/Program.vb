' The library's example: runs one SELECT across the nodes named on the command line and prints
' the re-aggregated rows, tab-separated with the column names first, or the StatusMessage.
Imports System.Data
Imports MyPQuery

Module Program
    Function Main(ByVal sArgs() As String) As Integer
        Dim clsQuery As New Query
        Dim clsResult As Object
        Dim clsReader As IDataReader
        Dim nNode As Integer
        ' The arguments are five fixed values (provider, result kind, secondary connection string,
        ' result table and SELECT), followed by one triple per node, so the count must be 5 + 3k
        ' with k at least 1: 8 arguments give one node and 11 give two.
        If sArgs.Length < 8 OrElse (sArgs.Length - 5) Mod 3 <> 0 Then
            Console.Error.WriteLine("usage: Example ODBCNET|dbProvider|MySQLDirect DataSet|DataReader SECONDARY_CONNECTION_STRING RESULT_TABLE ""SELECT ..."" SERVER DATABASE CONNECTION_STRING [SERVER DATABASE CONNECTION_STRING ...]")
            Return 2
        End If
        ' [Enum].Parse matches names case-sensitively and throws on an unknown name, so a mistyped
        ' provider or result kind ends the program with an exception rather than with the usage
        ' text.
        clsQuery.ProviderKind = [Enum].Parse(GetType(Query.ProviderType), sArgs(0))
        clsQuery.ResultSetKind = [Enum].Parse(GetType(Query.ResultSetType), sArgs(1))
        clsQuery.SecondaryConnectionString = sArgs(2)
        clsQuery.TableName = sArgs(3)
        ' With 11 arguments, (11 - 5) \ 3 - 1 = 1 sizes the array to two nodes, and node n reads
        ' arguments 5+3n through 7+3n.
        ReDim clsQuery.ClusterNodes((sArgs.Length - 5) \ 3 - 1)
        For nNode = 0 To UBound(clsQuery.ClusterNodes)
            clsQuery.ClusterNodes(nNode)._sServer = sArgs(5 + 3 * nNode)
            clsQuery.ClusterNodes(nNode)._sDatabase = sArgs(6 + 3 * nNode)
            clsQuery.ClusterNodes(nNode)._sConnectionString = sArgs(7 + 3 * nNode)
        Next
        clsResult = clsQuery.Execute(sArgs(4))
        If clsResult Is Nothing Then
            Console.WriteLine(clsQuery.StatusMessage)
            Return 1
        End If
        ' A DataSet is read through its first table, so both result kinds go through the same
        ' IDataReader printing loop.
        If TypeOf clsResult Is DataSet Then
            clsReader = CType(clsResult, DataSet).Tables(0).CreateDataReader()
        Else
            clsReader = clsResult
        End If
        Console.WriteLine(String.Join(vbTab, Enumerable.Range(0, clsReader.FieldCount).Select(Function(n) clsReader.GetName(n))))
        While clsReader.Read()
            Console.WriteLine(String.Join(vbTab, Enumerable.Range(0, clsReader.FieldCount).Select(Function(n) clsReader(n).ToString())))
        End While
        clsReader.Close()
        Return 0
    End Function
End Module

' Stand-in: the shared part of the provider assemblies of stubs/ (Microsoft.Data.Odbc, dbProvider,
' CoreLab.MySql), which cannot be had. Each class wraps the sealed class of a served provider,
' reached through its DbProviderFactory, and forwards the work to it.
Imports System.Data
Imports System.Data.Common

Public Class WrappedConnection
    Inherits DbConnection
    Public ReadOnly Inner As DbConnection
    Private ReadOnly clsFactory As DbProviderFactory

    Public Sub New(ByVal clsProviderFactory As DbProviderFactory)
        clsFactory = clsProviderFactory
        Inner = clsFactory.CreateConnection()
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(ByVal value As String)
            Inner.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(ByVal sDatabase As String)
        Inner.ChangeDatabase(sDatabase)
    End Sub

    Public Overrides Sub Open()
        Inner.Open()
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return Inner.BeginTransaction(isolationLevel)
    End Function

    ' A command builder creates its INSERT through SelectCommand.Connection.CreateCommand().
    Protected Overrides Function CreateDbCommand() As DbCommand
        CreateDbCommand = New WrappedCommand(clsFactory)
        CreateDbCommand.Connection = Me
    End Function
End Class

Public Class WrappedCommand
    Inherits DbCommand
    Public ReadOnly Inner As DbCommand
    Private clsConnection As WrappedConnection

    Public Sub New(ByVal clsProviderFactory As DbProviderFactory)
        Inner = clsProviderFactory.CreateCommand()
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return Inner.CommandText
        End Get
        Set(ByVal value As String)
            Inner.CommandText = value
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return Inner.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            Inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return Inner.CommandType
        End Get
        Set(ByVal value As CommandType)
            Inner.CommandType = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean
        Get
            Return Inner.DesignTimeVisible
        End Get
        Set(ByVal value As Boolean)
            Inner.DesignTimeVisible = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return Inner.UpdatedRowSource
        End Get
        Set(ByVal value As UpdateRowSource)
            Inner.UpdatedRowSource = value
        End Set
    End Property

    ' The inner command runs on the inner connection of the wrapper it is given.
    Protected Overrides Property DbConnection As DbConnection
        Get
            Return clsConnection
        End Get
        Set(ByVal value As DbConnection)
            clsConnection = value
            Inner.Connection = If(clsConnection Is Nothing, Nothing, clsConnection.Inner)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Inner.Parameters
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return Inner.Transaction
        End Get
        Set(ByVal value As DbTransaction)
            Inner.Transaction = value
        End Set
    End Property

    Public Overrides Sub Cancel()
        Inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        Inner.Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return Inner.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Return Inner.ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Inner.ExecuteScalar()
    End Function
End Class

Public Class WrappedDataAdapter
    Inherits DbDataAdapter
    Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

    Protected Overrides Sub OnRowUpdating(ByVal e As RowUpdatingEventArgs)
        RaiseEvent RowUpdating(Me, e)
    End Sub
End Class

' Builds the INSERT, UPDATE and DELETE of a WrappedDataAdapter from its SelectCommand, with
' backticked names and "?" placeholders (ODBC) or "@p1" style ones (MySQL).
Public Class WrappedCommandBuilder
    Inherits DbCommandBuilder
    Private ReadOnly bPositional As Boolean

    Public Sub New(ByVal bPositionalPlaceholders As Boolean)
        bPositional = bPositionalPlaceholders
        QuotePrefix = "`"
        QuoteSuffix = "`"
    End Sub

    ''' <summary>
    ''' Left empty, so the generated parameters get no provider column type from the schema row; the
    ''' builders of System.Data.Odbc and MySqlConnector set OdbcType or MySqlDbType here.
    ''' </summary>
    Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal row As DataRow, ByVal statementType As StatementType, ByVal whereClause As Boolean)
    End Sub

    Protected Overrides Function GetParameterName(ByVal nParameter As Integer) As String
        Return "@p" & nParameter
    End Function

    Protected Overrides Function GetParameterName(ByVal sColumnName As String) As String
        Return "@" & sColumnName
    End Function

    Protected Overrides Function GetParameterPlaceholder(ByVal nParameter As Integer) As String
        Return If(bPositional, "?", GetParameterName(nParameter))
    End Function

    Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
        Dim clsAdapter As WrappedDataAdapter = adapter
        If adapter Is DataAdapter Then
            RemoveHandler clsAdapter.RowUpdating, AddressOf OnAdapterRowUpdating
        Else
            AddHandler clsAdapter.RowUpdating, AddressOf OnAdapterRowUpdating
        End If
    End Sub

    Private Sub OnAdapterRowUpdating(ByVal sender As Object, ByVal e As RowUpdatingEventArgs)
        RowUpdatingHandler(e)
    End Sub
End Class

' Stand-in for the dbProvider assembly (eInfoDesigns), which cannot be had: the classes that
' Query.ParitionedQueryClass.FillResults loads, handing the work on to MySqlConnector, with its
' connection strings.
Imports ProviderWrappers
Imports System.Data.Common
Imports MySqlConnector

Namespace eInfoDesigns.dbProvider.MySqlClient
    Public Class MySqlConnection
        Inherits WrappedConnection
        Public Sub New()
            MyBase.New(MySqlConnectorFactory.Instance)
        End Sub
    End Class

    Public Class MySqlCommand
        Inherits WrappedCommand
        Public Sub New()
            MyBase.New(MySqlConnectorFactory.Instance)
        End Sub

        ' FillResults calls Parameters.Add(name, type), then Parameters(index) by late binding,
        ' which needs both forms here.
        Public Shadows ReadOnly Property Parameters As MySqlParameterList
            Get
                Return New MySqlParameterList(Inner)
            End Get
        End Property

        Public Shadows ReadOnly Property Parameters(ByVal nIndex As Integer) As DbParameter
            Get
                Return Inner.Parameters(nIndex)
            End Get
        End Property
    End Class

    Public Class MySqlParameterList
        Private ReadOnly clsCommand As DbCommand

        Public Sub New(ByVal clsInnerCommand As DbCommand)
            clsCommand = clsInnerCommand
        End Sub

        ' The value's own type decides how it is sent, so clsType is not needed here.
        Public Function Add(ByVal sName As String, ByVal clsType As Type) As DbParameter
            Add = clsCommand.CreateParameter()
            Add.ParameterName = sName
            clsCommand.Parameters.Add(Add)
        End Function
    End Class

    Public Class MySqlDataAdapter
        Inherits WrappedDataAdapter
    End Class
End Namespace

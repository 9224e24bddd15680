' Stand-in for the CoreLab.MySql assembly, which cannot be had: the classes that
' Query.ParitionedQueryClass.FillResults loads, handing the work on to MySqlConnector, with its
' connection strings.
Imports ProviderWrappers
Imports MySqlConnector

Namespace CoreLab.MySql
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
    End Class

    Public Class MySqlDataAdapter
        Inherits WrappedDataAdapter
    End Class

    Public Class MySqlCommandBuilder
        Inherits WrappedCommandBuilder
        Public Sub New(ByVal clsAdapter As MySqlDataAdapter)
            MyBase.New(False)
            DataAdapter = clsAdapter
        End Sub
    End Class
End Namespace

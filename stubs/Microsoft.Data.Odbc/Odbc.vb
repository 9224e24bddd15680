' Stand-in for the Microsoft.Data.Odbc assembly, which cannot be had: the classes that
' Query.ParitionedQueryClass.FillResults loads, handing the work on to System.Data.Odbc (unixODBC
' and MariaDB's ODBC driver), with ODBC connection strings.
Imports ProviderWrappers
Imports System.Data.Odbc

Namespace Microsoft.Data.Odbc
    Public Class OdbcConnection
        Inherits WrappedConnection
        Public Sub New()
            MyBase.New(OdbcFactory.Instance)
        End Sub
    End Class

    Public Class OdbcCommand
        Inherits WrappedCommand
        Public Sub New()
            MyBase.New(OdbcFactory.Instance)
        End Sub
    End Class

    Public Class OdbcDataAdapter
        Inherits WrappedDataAdapter
    End Class

    Public Class OdbcCommandBuilder
        Inherits WrappedCommandBuilder
        Public Sub New()
            MyBase.New(True)
        End Sub
    End Class
End Namespace

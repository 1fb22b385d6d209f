' Stand-in for SQL Server: the DbProviderFactory to register as "System.Data.SqlClient"; creates the stand-in objects.
Imports System.Data.Common
Imports MySqlConnector

Public NotInheritable Class StandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New StandInFactory

    Private Sub New()
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New MySqlParameter()
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter()
    End Function

    Public Overrides ReadOnly Property CanCreateDataAdapter As Boolean
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>Plain data adapter: DbDataAdapter.Fill works with any DbCommand.</summary>
Public NotInheritable Class StandInDataAdapter
    Inherits DbDataAdapter

    Public Sub New()
    End Sub

    Public Sub New(selectCommand As DbCommand)
        Me.SelectCommand = selectCommand
    End Sub
End Class

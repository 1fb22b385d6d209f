' Stand-in for SQL Server: the DbProviderFactory to register as "System.Data.SqlClient"; creates the stand-in objects.
Imports System.Data.Common

Public NotInheritable Class StandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New StandInFactory

    Private Sub New()
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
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
End Class

' Stand-in for SQL Server: a DbConnection wrapping a MySqlConnection (connection string passed through unchanged).
Imports System.Data
Imports System.Data.Common
Imports MySqlConnector

Public NotInheritable Class StandInConnection
    Inherits DbConnection

    Friend ReadOnly Inner As MySqlConnection

    Public Sub New()
        Me.New("")
    End Sub

    Public Sub New(connectionString As String)
        Inner = New MySqlConnection(connectionString)
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(value As String)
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
            ' This gives the MariaDB or MySQL server's version string, not the SQL Server version
            ' that SqlConnection reports.
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            ' This returns StandInFactory, where SqlConnection gives SqlClientFactory.
            Return StandInFactory.Instance
        End Get
    End Property

    Public Overrides Sub Open()
        Inner.Open()
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub

    ' Unspecified is SQL Server's default, READ COMMITTED (MySqlConnector would take REPEATABLE READ).
    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        If isolationLevel = IsolationLevel.Unspecified Then isolationLevel = IsolationLevel.ReadCommitted
        Return New StandInTransaction(Me, Inner.BeginTransaction(isolationLevel))
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand() With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

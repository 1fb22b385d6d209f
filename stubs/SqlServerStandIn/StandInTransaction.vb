' Stand-in for SQL Server: a DbTransaction wrapping a MySqlTransaction; its Connection is the StandInConnection.
Imports System.Data
Imports System.Data.Common
Imports MySqlConnector

Public NotInheritable Class StandInTransaction
    Inherits DbTransaction

    Private ReadOnly _connection As StandInConnection
    Friend ReadOnly Inner As MySqlTransaction

    Friend Sub New(connection As StandInConnection, inner As MySqlTransaction)
        _connection = connection
        Me.Inner = inner
    End Sub

    ''' <summary>
    ''' Still gives the connection after Commit or Rollback, unlike SqlTransaction, whose Connection
    ''' is then null.
    ''' </summary>
    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return Inner.IsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        Inner.Commit()
    End Sub

    Public Overrides Sub Rollback()
        Inner.Rollback()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

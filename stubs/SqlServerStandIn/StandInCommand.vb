' Stand-in for SQL Server: a DbCommand wrapping a MySqlCommand; rewrites CommandText with SqlRewriter when executed.
Imports System.Data
Imports System.Data.Common
Imports MySqlConnector

Public NotInheritable Class StandInCommand
    Inherits DbCommand

    Private ReadOnly _inner As New MySqlCommand()
    Private _text As String = ""
    Private _connection As StandInConnection
    Private _transaction As StandInTransaction

    Public Overrides Property CommandText As String
        Get
            Return _text
        End Get
        Set(value As String)
            _text = If(value, "")
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return _inner.CommandTimeout
        End Get
        Set(value As Integer)
            _inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return _inner.CommandType
        End Get
        Set(value As CommandType)
            _inner.CommandType = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return _inner.UpdatedRowSource
        End Get
        Set(value As UpdateRowSource)
            _inner.UpdatedRowSource = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
        Set(value As DbConnection)
            If value IsNot Nothing AndAlso TypeOf value IsNot StandInConnection Then
                Throw New ArgumentException("StandInCommand needs a StandInConnection.")
            End If
            _connection = DirectCast(value, StandInConnection)
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _transaction
        End Get
        Set(value As DbTransaction)
            If value IsNot Nothing AndAlso TypeOf value IsNot StandInTransaction Then
                Throw New ArgumentException("StandInCommand needs a StandInTransaction.")
            End If
            _transaction = DirectCast(value, StandInTransaction)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            ' Parameters live on the inner MySqlCommand and are MySqlParameter objects, unlike
            ' SqlCommand, which holds SqlParameter objects.
            Return _inner.Parameters
        End Get
    End Property

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return _inner.CreateParameter()
    End Function

    ''' <summary>Hands connection, transaction and the rewritten text on to the inner MySqlCommand.</summary>
    Private Function Ready() As MySqlCommand
        _inner.Connection = _connection?.Inner
        _inner.Transaction = _transaction?.Inner
        ' Only Text commands are rewritten by SqlRewriter into MariaDB syntax before they run,
        ' whereas SqlCommand sends the text as set; stored-procedure names go through unchanged.
        _inner.CommandText = If(_inner.CommandType = CommandType.Text, SqlRewriter.Rewrite(_text), _text)
        Return _inner
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return Ready().ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Ready().ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Ready().ExecuteScalar()
    End Function

    Public Overrides Sub Prepare()
        Ready().Prepare()
    End Sub

    Public Overrides Sub Cancel()
        _inner.Cancel()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

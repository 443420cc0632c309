' Stands in for System.Data.SqlClient.SqlTransaction: a SQLite transaction on the stand-in connection.

Public Class StandInTransaction
    Inherits DbTransaction

    Private ReadOnly _cnnConnection As StandInConnection
    Friend ReadOnly Inner As SqliteTransaction

    Friend Sub New(cnnConnection As StandInConnection, trnInner As SqliteTransaction)
        _cnnConnection = cnnConnection
        Inner = trnInner
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _cnnConnection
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

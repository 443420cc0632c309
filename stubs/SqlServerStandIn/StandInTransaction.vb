' Stands in for System.Data.SqlClient.SqlTransaction: a transaction on the stand-in's SQLite file. The first
' transaction open on the file is SQLite's BEGIN ... COMMIT; one begun (by another connection) while it is
' open is a SAVEPOINT inside it, released on commit and rolled back to on rollback.

Public Class StandInTransaction
    Inherits DbTransaction

    Private ReadOnly _cnnConnection As StandInConnection
    Private ReadOnly _dbShared As StandInDatabase
    Private ReadOnly _sSavepoint As String
    Private _bDone As Boolean
    ''' <summary>SQLite's transaction when this is the outermost; Nothing for a savepoint.</summary>
    Friend ReadOnly Inner As SqliteTransaction

    Friend Sub New(cnnConnection As StandInConnection)
        _cnnConnection = cnnConnection
        _dbShared = cnnConnection.SharedDatabase
        If _dbShared.Transactions.Count = 0 Then
            Inner = _dbShared.Sqlite.BeginTransaction()
        Else
            _sSavepoint = _dbShared.NextSavepoint()
            _dbShared.Run("SAVEPOINT " & _sSavepoint)
        End If
        _dbShared.Transactions.Add(Me)
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _cnnConnection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return IsolationLevel.Serializable
        End Get
    End Property

    Public Overrides Sub Commit()
        Finish(True)
    End Sub

    Public Overrides Sub Rollback()
        Finish(False)
    End Sub

    Private Sub Finish(bCommit As Boolean)
        If _bDone Then Throw New InvalidOperationException("The transaction has already been committed or rolled back.")
        _bDone = True
        If Inner IsNot Nothing Then
            ' The savepoints still open inside end with it.
            _dbShared.Transactions.Clear()
            If bCommit Then Inner.Commit() Else Inner.Rollback()
        ElseIf _dbShared.Transactions.Remove(Me) Then
            If bCommit Then
                _dbShared.Run("RELEASE " & _sSavepoint)
            Else
                _dbShared.Run("ROLLBACK TO " & _sSavepoint)
                _dbShared.Run("RELEASE " & _sSavepoint)
            End If
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Not _bDone AndAlso _dbShared.Sqlite.State = ConnectionState.Open Then Finish(False)
        MyBase.Dispose(disposing)
    End Sub
End Class

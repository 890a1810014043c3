Imports System
Imports System.Data
Imports System.Data.SqlClient

Namespace db
''' <summary>
''' One connection shared by several table classes (Globals.conn). The connection string follows
''' sConnectionString; a transaction, once begun on it, is joined by every command of the table
''' classes until CloseConnection ends it.
''' </summary>
Public Class clsConnectionProvider

    Private m_scoDBConnection As New SqlConnection
    Private m_stCurrentTransaction As SqlTransaction

    Public Property sConnectionString() As String
        Get
            Return m_scoDBConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            ' The string can only change while the connection is closed.
            m_scoDBConnection.Close()
            m_scoDBConnection.ConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' A connection still open from an earlier call that failed before CloseConnection is used as
    ''' it is.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        If m_scoDBConnection.State <> ConnectionState.Open Then
            m_scoDBConnection.Open()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Ends a pending transaction, committing it when bCommitPendingTransaction is True and rolling
    ''' it back otherwise, and closes the connection.
    ''' </summary>
    Public Function CloseConnection(ByVal bCommitPendingTransaction As Boolean) As Boolean
        If bIsTransactionPending Then
            If bCommitPendingTransaction Then
                m_stCurrentTransaction.Commit()
            Else
                m_stCurrentTransaction.Rollback()
            End If
            m_stCurrentTransaction = Nothing
        End If
        m_scoDBConnection.Close()
        Return True
    End Function

    Public ReadOnly Property bIsTransactionPending() As Boolean
        Get
            Return m_stCurrentTransaction IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property stCurrentTransaction() As SqlTransaction
        Get
            Return m_stCurrentTransaction
        End Get
    End Property

    Public ReadOnly Property scoDBConnection() As SqlConnection
        Get
            Return m_scoDBConnection
        End Get
    End Property

End Class
End Namespace

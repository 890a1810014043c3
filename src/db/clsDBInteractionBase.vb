Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace db
''' <summary>
''' Base of the table classes. Without a provider each instance works on a connection of its own,
''' made from the connection string in Globals, which the table class opens and closes per call;
''' with cpMainConnectionProvider set it uses the provider's connection instead.
''' </summary>
Public MustInherit Class clsDBInteractionBase
    Implements ICommonDBAccess

    Protected m_scoMainConnection As SqlConnection
    Protected m_iErrorCode As SqlInt32
    Protected m_iRowsAffected As Integer
    Protected m_bMainConnectionIsCreatedLocal As Boolean
    Protected m_cpMainConnectionProvider As clsConnectionProvider

    Public Sub New()
        m_scoMainConnection = New SqlConnection(Globals.sConnectionString)
        m_bMainConnectionIsCreatedLocal = True
        m_iErrorCode = New SqlInt32(LLBLError.AllOk)
    End Sub

    ' Each table class overrides the calls its table has; the others are not implemented.
    Public Overridable Function Insert() As Boolean Implements ICommonDBAccess.Insert
        Throw New NotImplementedException()
    End Function

    Public Overridable Function Update() As Boolean Implements ICommonDBAccess.Update
        Throw New NotImplementedException()
    End Function

    Public Overridable Function Delete() As Boolean Implements ICommonDBAccess.Delete
        Throw New NotImplementedException()
    End Function

    Public Overridable Function SelectOne() As DataTable Implements ICommonDBAccess.SelectOne
        Throw New NotImplementedException()
    End Function

    Public Overridable Function SelectAll() As DataTable Implements ICommonDBAccess.SelectAll
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Setting a provider drops the own connection; from then on the provider's connection is used
    ''' and left open or closed as the provider has it.
    ''' </summary>
    Public WriteOnly Property cpMainConnectionProvider() As clsConnectionProvider
        Set(ByVal Value As clsConnectionProvider)
            If Value Is Nothing Then
                Throw New ArgumentNullException("cpMainConnectionProvider", "Nothing passed as value to this property which is not allowed.")
            End If
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Dispose()
                m_bMainConnectionIsCreatedLocal = False
            End If
            m_cpMainConnectionProvider = Value
            m_scoMainConnection = Value.scoDBConnection
        End Set
    End Property

    Public Sub Dispose()
        If m_bMainConnectionIsCreatedLocal Then
            m_scoMainConnection.Close()
            m_scoMainConnection.Dispose()
        End If
    End Sub

End Class
End Namespace

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace db
''' <summary>
''' Reads one employee by iMitarbeiternr; SelectOne loads name, first name and Tgnummer into the
''' fields and returns the table, empty for an unknown number.
''' </summary>
Public Class clsMitarbeiter
    Inherits clsDBInteractionBase

    ''' <summary>
    ''' Key of the employee to read; it must be set before SelectOne, which overwrites it with the
    ''' value from the found row.
    ''' </summary>
    Private m_iMitarbeiternr As SqlInt32
    Private m_sName As SqlString
    Private m_sVorname As SqlString
    Private m_sTgnummer As SqlString

    Public Overrides Function SelectOne() As DataTable
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.CommandText = "dbo.[pr_Mitarbeiter_SelectOne]"
        cmdToExecute.CommandType = CommandType.StoredProcedure
        Dim toReturn As DataTable = New DataTable("Mitarbeiter")
        Dim adapter As New SqlDataAdapter(cmdToExecute)
        cmdToExecute.Connection = m_scoMainConnection

        Try
            ' The input parameter carries m_iMitarbeiternr; the output @iErrorCode starts from the
            ' current error code and receives the procedure's result.
            cmdToExecute.Parameters.Add(New SqlParameter("@iMitarbeiternr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iMitarbeiternr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            ' An own connection is opened here and closed in Finally; a provider's connection must
            ' already be open, and the command joins its pending transaction so that it sees that
            ' transaction's uncommitted rows.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending Then
                    cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            adapter.Fill(toReturn)
            ' The output value is only filled in after the adapter has read the result, so it is
            ' read after Fill.
            Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

            ' A non-AllOk code is thrown here and then wrapped again by the Catch below, so
            ' callers find it as the InnerException.
            If Not (Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk))) Then
                Throw New Exception("Stored Procedure 'pr_Mitarbeiter_SelectOne' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            ' With no row found, the name fields keep whatever an earlier call loaded; only the
            ' returned empty table shows the miss.
            If toReturn.Rows.Count > 0 Then
                m_iMitarbeiternr = CType(toReturn.Rows(0).Item("Mitarbeiternr"), Int32)
                ' A DBNull column becomes SqlString.Null, so callers test IsNull rather than
                ' compare with Nothing.
                If (toReturn.Rows(0).Item("Name") Is DBNull.Value) Then
                    m_sName = SqlString.Null
                Else
                    m_sName = CType(toReturn.Rows(0).Item("Name"), String)
                End If
                If (toReturn.Rows(0).Item("Vorname") Is DBNull.Value) Then
                    m_sVorname = SqlString.Null
                Else
                    m_sVorname = CType(toReturn.Rows(0).Item("Vorname"), String)
                End If
                If (toReturn.Rows(0).Item("Tgnummer") Is DBNull.Value) Then
                    m_sTgnummer = SqlString.Null
                Else
                    m_sTgnummer = CType(toReturn.Rows(0).Item("Tgnummer"), String)
                End If
            End If

            Return toReturn

        Catch ex As Exception
            Throw New Exception("clsMitarbeiter::SelectOne::Error occured.", ex)
        Finally
            ' Only an own connection is closed; the provider's connection stays open for the next
            ' table class in its transaction.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
            adapter.Dispose()
        End Try
    End Function

    Public Property iMitarbeiternr() As SqlInt32
        Get
            Return m_iMitarbeiternr
        End Get
        Set(ByVal Value As SqlInt32)
            ' NULL is rejected because the stored procedure's key parameter is declared as not
            ' nullable.
            If Value.IsNull Then
                Throw New ArgumentOutOfRangeException("iMitarbeiternr", "iMitarbeiternr can't be NULL")
            Else
                m_iMitarbeiternr = Value
            End If
        End Set
    End Property

    Public ReadOnly Property sName() As SqlString
        Get
            Return m_sName
        End Get
    End Property

    Public ReadOnly Property sVorname() As SqlString
        Get
            Return m_sVorname
        End Get
    End Property

    Public ReadOnly Property sTgnummer() As SqlString
        Get
            Return m_sTgnummer
        End Get
    End Property

End Class
End Namespace

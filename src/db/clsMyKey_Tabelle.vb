Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace db
''' <summary>
''' Hands out keys from the key table: each get_dbkey call counts the named key up by one and
''' returns the new number, so no number is handed out twice.
''' </summary>
Public Class clsMyKey_Tabelle
    Inherits clsDBInteractionBase

    Public Function get_dbkey(ByVal sKeyName As String) As Long
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.CommandText = "dbo.[pr_MyKey_Tabelle_get_dbkey]"
        cmdToExecute.CommandType = CommandType.StoredProcedure
        Dim toReturn As DataTable = New DataTable("MyKey_Tabelle")
        Dim adapter As New SqlDataAdapter(cmdToExecute)
        cmdToExecute.Connection = m_scoMainConnection

        Try
            ' The key name is sent as varchar(255); each distinct name keeps a counter of its own.
            cmdToExecute.Parameters.Add(New SqlParameter("@sKeyName", SqlDbType.VarChar, 255, ParameterDirection.Input, False, 0, 0, "", DataRowVersion.Proposed, sKeyName))
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            ' As in the other table classes, an own connection is opened per call, while a
            ' provider's connection is used as it is and joins its pending transaction, so a key
            ' drawn inside a rolled-back transaction is rolled back too.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending Then
                    cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            adapter.Fill(toReturn)
            ' The output code can only be read after Fill has consumed the result.
            Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

            If Not (Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk))) Then
                Throw New Exception("Stored Procedure 'pr_MyKey_Tabelle_get_dbkey' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            ' The new number comes from column Wert of the first row; an empty result makes
            ' Rows(0) throw, which the Catch wraps.
            Return CType(toReturn.Rows(0).Item("Wert"), Long)

        Catch ex As Exception
            Throw New Exception("clsMyKey_Tabelle::get_dbkey::Error occured.", ex)
        Finally
            ' Only an own connection is closed here.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
            adapter.Dispose()
        End Try
    End Function

End Class
End Namespace

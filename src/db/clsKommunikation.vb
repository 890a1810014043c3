' Maps one row of the Kommunikation table onto typed fields and moves it to and from SQL Server
' through five stored procedures: insert, update, delete, select by key and select all. Each
' method builds a SqlCommand on the inherited main connection and binds the fields as input
' parameters plus an output error code. It then either opens and closes the connection itself or
' joins the provider's pending transaction, executes, and throws if the error code is not AllOk.
' Callers set fields through the properties before calling the methods; SelectOne writes the found
' row back into the same fields. The inherited m_iErrorCode is overwritten by every call.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace db
Public Class clsKommunikation
    Inherits clsDBInteractionBase

    ''' <summary>
    ''' Each column is held as a System.Data.SqlTypes value so it can carry SQL NULL. A field that
    ''' was never assigned holds the type's default, which is Null, and is sent to the procedures as
    ''' NULL.
    ''' </summary>
    Private m_bAktiv As SqlBoolean
    Private m_daMutiert_am As SqlDateTime
    Private m_daErstellt_am As SqlDateTime
    Private m_iMutierer As SqlInt32
    Private m_iThemaNr As SqlInt32
    ''' <summary>
    ''' Primary key of the row. Every procedure except SelectAll receives it. Its property setter
    ''' rejects NULL, but the field itself starts as Null until assigned or loaded.
    ''' </summary>
    Private m_iKommunikationNr As SqlInt32
    Private m_sBezeichnung As SqlString

    ''' <summary>
    ''' Sends all seven column fields to pr_Kommunikation_Insert and returns True when the procedure
    ''' reports AllOk. On any failure it throws instead of returning False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim cmdInsertCommand As SqlCommand
        cmdInsertCommand = New SqlCommand()
        cmdInsertCommand.CommandText = "dbo.[pr_Kommunikation_Insert]"
        cmdInsertCommand.CommandType = CommandType.StoredProcedure
        cmdInsertCommand.Connection = m_scoMainConnection

        Try
            ' The long SqlParameter constructor takes name, type, size, direction, nullability,
            ' precision, scale, source column, row version and value. Source column and row
            ' version only matter to data adapters, so the last argument, the current field value,
            ' is what gets sent.
            cmdInsertCommand.Parameters.Add(New SqlParameter("@iKommunikationNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iKommunikationNr))
            cmdInsertCommand.Parameters.Add(New SqlParameter("@iThemaNr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iThemaNr))
            ' Size 255 sets the length declared for the VarChar parameter.
            cmdInsertCommand.Parameters.Add(New SqlParameter("@sBezeichnung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_sBezeichnung))
            cmdInsertCommand.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_bAktiv))
            cmdInsertCommand.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_daErstellt_am))
            cmdInsertCommand.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_daMutiert_am))
            cmdInsertCommand.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iMutierer))
            ' The value passed for an Output parameter is not sent to the server. The procedure
            ' sets it, and it is read back after execution.
            cmdInsertCommand.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iErrorCode))

            ' Connection ownership decides the branch. A locally created connection is opened here
            ' and closed in Finally. A provider-owned connection is already open, and when the
            ' provider has a transaction pending, the command must be enlisted in it, because
            ' SqlClient refuses to execute a command on a connection with an open transaction
            ' unless the command's Transaction is set.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                If (m_cpMainConnectionProvider.bIsTransactionPending = True) Then
                    cmdInsertCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            ' ExecuteNonQuery returns the number of rows the procedure reported as affected; it is
            ' kept in the inherited counter.
            m_iRowsAffected = cmdInsertCommand.ExecuteNonQuery()
            ' The output parameter is only filled after execution completes, so it must be read
            ' after ExecuteNonQuery and not before.
            m_iErrorCode = New SqlInt32(CType(cmdInsertCommand.Parameters.Item("@iErrorCode").Value, SqlInt32))

            ' Any code other than AllOk is treated as failure. For example, a reported code of 5
            ' raises an exception whose message ends with "ErrorCode: 5", which the Catch below
            ' then wraps.
            If Not m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New Exception("Stored Procedure 'pr_Kommunikation_Insert' reported the ErrorCode: " & m_iErrorCode.ToString())
            End If

            Return True
        Catch exc As Exception
            ' Every exception, including the error-code one raised just above, is wrapped so
            ' callers see which method failed, with the original kept as InnerException.
            Throw New Exception("clsKommunikation::Insert::Error occured.", exc)
        Finally
            ' Finally runs on success and failure alike, so a locally owned connection is never
            ' left open. A provider-owned one stays open for the provider's other commands.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If

            cmdInsertCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same flow as Insert against pr_Kommunikation_Update. All seven columns are sent, so any
    ''' field not loaded or set beforehand is written as NULL. Calling SelectOne first fills the
    ''' fields with the stored values.
    ''' </summary>
    Public Overrides Function Update() As Boolean
        Dim cmdUpdateCommand As SqlCommand
        cmdUpdateCommand = New SqlCommand()
        cmdUpdateCommand.CommandText = "dbo.[pr_Kommunikation_Update]"
        cmdUpdateCommand.CommandType = CommandType.StoredProcedure
        cmdUpdateCommand.Connection = m_scoMainConnection

        Try
            ' The key selects which row the procedure updates; the remaining parameters carry the
            ' new values.
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@iKommunikationNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iKommunikationNr))
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@iThemaNr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iThemaNr))
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@sBezeichnung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_sBezeichnung))
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_bAktiv))
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_daErstellt_am))
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", System.Data.DataRowVersion.Proposed, m_daMutiert_am))
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iMutierer))
            cmdUpdateCommand.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                If (m_cpMainConnectionProvider.bIsTransactionPending = True) Then
                    cmdUpdateCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            ' A row count of zero is not treated as an error here. Only the procedure's error code
            ' decides success.
            m_iRowsAffected = cmdUpdateCommand.ExecuteNonQuery()
            m_iErrorCode = New SqlInt32(CType(cmdUpdateCommand.Parameters.Item("@iErrorCode").Value, SqlInt32))

            If Not m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New Exception("Stored Procedure 'pr_Kommunikation_Update' reported the ErrorCode: " & m_iErrorCode.ToString())
            End If

            Return True
        Catch exc As Exception
            Throw New Exception("clsKommunikation::Update::Error occured.", exc)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If

            cmdUpdateCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by key only, via pr_Kommunikation_Delete. The other fields are neither sent nor
    ''' cleared.
    ''' </summary>
    Public Overrides Function Delete() As Boolean
        Dim cmdDeleteCommand As SqlCommand
        cmdDeleteCommand = New SqlCommand()
        cmdDeleteCommand.CommandText = "dbo.[pr_Kommunikation_Delete]"
        cmdDeleteCommand.CommandType = CommandType.StoredProcedure
        cmdDeleteCommand.Connection = m_scoMainConnection

        Try
            cmdDeleteCommand.Parameters.Add(New SqlParameter("@iKommunikationNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iKommunikationNr))
            cmdDeleteCommand.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                If (m_cpMainConnectionProvider.bIsTransactionPending = True) Then
                    cmdDeleteCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            m_iRowsAffected = cmdDeleteCommand.ExecuteNonQuery()
            m_iErrorCode = New SqlInt32(CType(cmdDeleteCommand.Parameters.Item("@iErrorCode").Value, SqlInt32))

            If Not m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New Exception("Stored Procedure 'pr_Kommunikation_Delete' reported the ErrorCode: " & m_iErrorCode.ToString())
            End If

            Return True
        Catch exc As Exception
            Throw New Exception("clsKommunikation::Delete::Error occured.", exc)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If

            cmdDeleteCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the row whose key is in m_iKommunikationNr through pr_Kommunikation_SelectOne. It
    ''' copies the row's columns into the fields and also returns the filled table.
    ''' </summary>
    Public Overrides Function SelectOne() As DataTable
        Dim dt As DataTable = New DataTable("Kommunikation")
        Dim cmdSelectOneCommand As SqlCommand
        Dim adSelectOneAdapter As SqlDataAdapter

        cmdSelectOneCommand = New SqlCommand()
        cmdSelectOneCommand.CommandText = "dbo.[pr_Kommunikation_SelectOne]"
        cmdSelectOneCommand.CommandType = CommandType.StoredProcedure

        ' The adapter wraps the same command object, so assigning the connection afterwards still
        ' applies to the adapter's select.
        adSelectOneAdapter = New SqlDataAdapter(cmdSelectOneCommand)
        cmdSelectOneCommand.Connection = m_scoMainConnection

        Try
            cmdSelectOneCommand.Parameters.Add(New SqlParameter("@iKommunikationNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iKommunikationNr))
            cmdSelectOneCommand.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                If (m_cpMainConnectionProvider.bIsTransactionPending = True) Then
                    cmdSelectOneCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            ' Fill leaves the connection in the state it found it. Because the connection was
            ' opened above when locally owned, the Finally block still has to close it.
            adSelectOneAdapter.Fill(dt)
            ' Output parameters become available only after the result rows have been fully read,
            ' which Fill has done by this point.
            m_iErrorCode = New SqlInt32(CType(cmdSelectOneCommand.Parameters.Item("@iErrorCode").Value, SqlInt32))

            If Not m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New Exception("Stored Procedure 'pr_Kommunikation_SelectOne' reported the ErrorCode: " & m_iErrorCode.ToString())
            End If

            ' With no matching row, the table is returned empty and every field keeps its previous
            ' value. For example, asking for key 42 when it does not exist leaves the other
            ' properties unchanged, so callers should check dt.Rows.Count.
            If (dt.Rows.Count > 0) Then
                ' The key column is cast without a DBNull check, because the procedure was queried
                ' by this key.
                m_iKommunikationNr = CType(dt.Rows(0)("KommunikationNr"), Integer)

                ' Each nullable column maps DBNull to the matching Sql*.Null. That way, a NULL
                ' read here is sent back as NULL by a later Update, instead of failing the cast.
                If dt.Rows(0)("ThemaNr") Is DBNull.Value Then
                    m_iThemaNr = SqlInt32.Null
                Else
                    m_iThemaNr = CType(dt.Rows(0)("ThemaNr"), Integer)
                End If

                If dt.Rows(0)("Bezeichnung") Is DBNull.Value Then
                    m_sBezeichnung = SqlString.Null
                Else
                    m_sBezeichnung = CType(dt.Rows(0)("Bezeichnung"), String)
                End If

                If dt.Rows(0)("aktiv") Is DBNull.Value Then
                    m_bAktiv = SqlBoolean.Null
                Else
                    m_bAktiv = CType(dt.Rows(0)("aktiv"), Boolean)
                End If

                If dt.Rows(0)("erstellt_am") Is DBNull.Value Then
                    m_daErstellt_am = SqlDateTime.Null
                Else
                    ' The Date value converts implicitly to SqlDateTime when assigned.
                    m_daErstellt_am = CType(dt.Rows(0)("erstellt_am"), Date)
                End If

                If dt.Rows(0)("mutiert_am") Is DBNull.Value Then
                    m_daMutiert_am = SqlDateTime.Null
                Else
                    m_daMutiert_am = CType(dt.Rows(0)("mutiert_am"), Date)
                End If

                If dt.Rows(0)("mutierer") Is DBNull.Value Then
                    m_iMutierer = SqlInt32.Null
                Else
                    m_iMutierer = CType(dt.Rows(0)("mutierer"), Integer)
                End If

            End If

            Return dt
        Catch exc As Exception
            Throw New Exception("clsKommunikation::SelectOne::Error occured.", exc)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If

            cmdSelectOneCommand.Dispose()
            adSelectOneAdapter.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every row from pr_Kommunikation_SelectAll as a DataTable. Unlike SelectOne, it
    ''' leaves all column fields untouched.
    ''' </summary>
    Public Overrides Function SelectAll() As DataTable
        Dim dt As DataTable = New DataTable("Kommunikation")
        Dim cmdSelectAllCommand As SqlCommand
        Dim adSelectAllAdapter As SqlDataAdapter

        cmdSelectAllCommand = New SqlCommand()
        cmdSelectAllCommand.CommandText = "dbo.[pr_Kommunikation_SelectAll]"
        cmdSelectAllCommand.CommandType = CommandType.StoredProcedure

        adSelectAllAdapter = New SqlDataAdapter(cmdSelectAllCommand)
        cmdSelectAllCommand.Connection = m_scoMainConnection

        Try
            ' Only the error-code parameter is needed, because the procedure takes no filter.
            cmdSelectAllCommand.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", System.Data.DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                If (m_cpMainConnectionProvider.bIsTransactionPending = True) Then
                    cmdSelectAllCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            ' The table's rows and columns come from whatever result set the procedure returns;
            ' nothing here checks the column names.
            adSelectAllAdapter.Fill(dt)
            m_iErrorCode = New SqlInt32(CType(cmdSelectAllCommand.Parameters.Item("@iErrorCode").Value, SqlInt32))

            If Not m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New Exception("Stored Procedure 'pr_Kommunikation_SelectAll' reported the ErrorCode: " & m_iErrorCode.ToString())
            End If

            Return dt
        Catch exc As Exception
            Throw New Exception("clsKommunikation::SelectAll::Error occured.", exc)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If

            cmdSelectAllCommand.Dispose()
            adSelectAllAdapter.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' The key property rejects NULL with ArgumentOutOfRangeException, so any non-null SqlInt32 is
    ''' accepted and stored as given.
    ''' </summary>
    Public Property iKommunikationNr() As SqlInt32
        Get
            Return m_iKommunikationNr
        End Get

        Set(ByVal Value As SqlInt32)

            If Value.IsNull Then
                Throw New ArgumentOutOfRangeException("iKommunikationNr", "iKommunikationNr can't be NULL")
            Else
                m_iKommunikationNr = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable column: assigning SqlInt32.Null stores NULL, which Insert and Update then send as
    ''' NULL.
    ''' </summary>
    Public Property iThemaNr() As SqlInt32
        Get
            Return m_iThemaNr
        End Get
        Set(ByVal Value As SqlInt32)
            m_iThemaNr = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts NULL. Values are stored unchecked, and the VarChar parameter is declared with size
    ''' 255 when sent.
    ''' </summary>
    Public Property sBezeichnung() As SqlString
        Get
            Return m_sBezeichnung
        End Get
        Set(ByVal Value As SqlString)
            m_sBezeichnung = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts SqlBoolean.Null as well as True and False; it is sent as a Bit parameter.
    ''' </summary>
    Public Property bAktiv() As SqlBoolean
        Get
            Return m_bAktiv
        End Get
        Set(ByVal abAktiv As SqlBoolean)
            m_bAktiv = abAktiv
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. Neither Insert nor Update fills it in automatically, so it stays NULL
    ''' unless set or loaded.
    ''' </summary>
    Public Property daErstellt_am() As SqlDateTime
        Get
            Return m_daErstellt_am
        End Get
        Set(ByVal adaErstellt_am As SqlDateTime)
            m_daErstellt_am = adaErstellt_am
        End Set
    End Property

    ''' <summary>
    ''' Like daErstellt_am, it is only what the caller sets or SelectOne loads. Update sends it
    ''' unchanged.
    ''' </summary>
    Public Property daMutiert_am() As SqlDateTime
        Get
            Return m_daMutiert_am
        End Get
        Set(ByVal adaMutiert_am As SqlDateTime)
            m_daMutiert_am = adaMutiert_am
        End Set
    End Property

    Public Property iMutierer() As SqlInt32
        Get
            Return m_iMutierer
        End Get
        Set(ByVal aiMutierer As SqlInt32)
            m_iMutierer = aiMutierer
        End Set
    End Property

End Class
End Namespace

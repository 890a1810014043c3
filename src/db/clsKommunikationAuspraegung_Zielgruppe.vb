' Maps one row of a link between a communication characteristic and a target group onto stored
' procedures, keeping the row's values in private SqlTypes fields that the properties expose. Each
' data method builds its own SqlCommand on the base-class connection and sends the fields as
' parameters. It then reads the output @iErrorCode and throws if it differs from LLBLError.AllOk.
' SelectOne copies the first returned row back into the fields, so the properties reflect the
' database after that call. Set the key property before calling SelectOne, Update or Delete,
' because they send only what the fields hold at that moment.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.sql
Imports System.Data.SqlTypes
Imports KommAuspraegung.db

Namespace DB
''' <summary>
''' Relies on connection, provider, error-code and row-count members that it does not declare, so
''' they come from clsDBInteractionBase. Every override either returns a value or throws; none of
''' them reports failure through False.
''' </summary>
Public Class clsKommunikationAuspraegung_Zielgruppe
    Inherits clsDBInteractionBase

#Region "Class Member Declarations"
    ''' <summary>
    ''' Being SqlTypes structures, these fields start as SQL NULL until set or loaded, and an unset
    ''' field is sent to the procedures as NULL.
    ''' </summary>
    Private m_bAktiv As SqlBoolean
    Private m_daMutiert_am As SqlDateTime
    Private m_daErstellt_am As SqlDateTime
    Private m_iMutierer As SqlInt32
    Private m_iKommunikationauspraegungnr As SqlInt32
    Private m_iZielgruppenr As SqlInt32
    ''' <summary>
    ''' Key of the row and the only field whose property setter refuses Null; every parameter built
    ''' from it is declared non-nullable.
    ''' </summary>
    Private m_iKommAuspraegungZielgruppeNr As SqlInt32

#End Region

    '************************************************************************************************** 
    'Standard Constructor
    '************************************************************************************************** 
    Public Sub New()
        MyBase.New()
    End Sub

    'Standard Insert-Function
    Public Overrides Function Insert() As Boolean
        ' Sends all seven fields. The key goes in as an input parameter, so Insert does not read
        ' any generated number back into m_iKommAuspraegungZielgruppeNr.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_KommunikationAuspraegung_Zielgruppe_Insert]"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' Use base class' connection object
        cmdToExecute.Connection = m_scoMainConnection

        Try
            ' Arguments are name, type, size, direction, nullability, precision, scale, source
            ' column, row version and value. Only the value (the current field) matters for a
            ' direct call, because no DataRow is involved.
            cmdToExecute.Parameters.Add(New SqlParameter("@iKommAuspraegungZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommAuspraegungZielgruppeNr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationauspraegungnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationauspraegungnr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iZielgruppenr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iZielgruppenr))
            cmdToExecute.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_bAktiv))
            cmdToExecute.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daErstellt_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daMutiert_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iMutierer))
            ' Output parameter the procedure fills with its status; its Value is read back after
            ' execution.
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            ' A connection the base class created locally is opened and later closed here.
            ' Otherwise the connection belongs to the provider and is left as is, and a pending
            ' transaction is attached so this command commits or rolls back together with the
            ' provider's other work.
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending = True Then cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            ' The affected-row count is stored for callers but not checked, so zero rows affected
            ' still counts as success if the error code is AllOk.
            m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
            ' The output value is only available after execution completes, which is why it is
            ' read here and not before.
            m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters.Item("@iErrorCode").Value, SqlInt32))


            ' For example, if the procedure reports a code such as 5 that differs from AllOk, the
            ' thrown exception is caught at once below and becomes the inner exception of the
            ' generic Insert error.
            If m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) = False Then
                Throw New Exception("Stored Procedure 'pr_KommunikationAuspraegung_Zielgruppe_Insert' reported the ErrorCode: " + m_iErrorCode.ToString)
            Else
                Return True
            End If

        Catch excError As Exception
            ' Wraps every failure, including connection errors, cast errors and the error-code
            ' exception above, so callers see one message per method with the cause in
            ' InnerException.
            Throw New Exception("clsKommunikationAuspraegung_Zielgruppe::Insert::Error occured.", excError)
        Finally
            ' Runs on success and on failure alike. It closes only a locally created connection,
            ' leaving a provider-owned one open for its transaction.
            If m_bMainConnectionIsCreatedLocal = True Then m_scoMainConnection.Close()
            cmdToExecute.Dispose()
        End Try

    End Function

    'Standard Update-Function
    Public Overrides Function Update() As Boolean
        ' Sends the same seven fields as Insert, so any field neither set nor loaded by SelectOne
        ' goes to the procedure as NULL.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_KommunikationAuspraegung_Zielgruppe_Update]"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' Use base class' connection object
        cmdToExecute.Connection = m_scoMainConnection

        Try
            cmdToExecute.Parameters.Add(New SqlParameter("@iKommAuspraegungZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommAuspraegungZielgruppeNr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationauspraegungnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationauspraegungnr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iZielgruppenr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iZielgruppenr))
            cmdToExecute.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_bAktiv))
            cmdToExecute.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daErstellt_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daMutiert_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iMutierer))
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending = True Then cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
            m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters.Item("@iErrorCode").Value, SqlInt32))


            If m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) = False Then
                Throw New Exception("Stored Procedure 'pr_KommunikationAuspraegung_Zielgruppe_Update' reported the ErrorCode: " + m_iErrorCode.ToString)
            Else
                Return True
            End If

        Catch excError As Exception
            Throw New Exception("clsKommunikationAuspraegung_Zielgruppe::Update::Error occured.", excError)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then m_scoMainConnection.Close()
            cmdToExecute.Dispose()
        End Try

    End Function

    'Standard Delete-Function
    Public Overrides Function Delete() As Boolean
        ' Sends only the key and the status parameter; the other fields are neither used nor
        ' cleared.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_KommunikationAuspraegung_Zielgruppe_Delete]"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' Use base class' connection object
        cmdToExecute.Connection = m_scoMainConnection

        Try
            cmdToExecute.Parameters.Add(New SqlParameter("@iKommAuspraegungZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommAuspraegungZielgruppeNr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending = True Then cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
            m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters.Item("@iErrorCode").Value, SqlInt32))


            If m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) = False Then
                Throw New Exception("Stored Procedure 'pr_KommunikationAuspraegung_Zielgruppe_Delete' reported the ErrorCode: " + m_iErrorCode.ToString)
            Else
                Return True
            End If

        Catch excError As Exception
            Throw New Exception("clsKommunikationAuspraegung_Zielgruppe::Delete::Error occured.", excError)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then m_scoMainConnection.Close()
            cmdToExecute.Dispose()
        End Try

    End Function

    'Standard SelectOne-Function
    Public Overrides Function SelectOne() As DataTable
        ' Besides returning the table, this loads the first row into the fields, so a later Update
        ' sends the loaded values plus any changes made through the properties.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_KommunikationAuspraegung_Zielgruppe_SelectOne]"
        cmdToExecute.CommandType = CommandType.StoredProcedure
        Dim dtReturn As New DataTable("KommunikationAuspraegung_Zielgruppe")
        ' The adapter keeps a reference to the command, so setting the connection and parameters
        ' afterwards still takes effect when Fill runs.
        Dim sdaFiller As New SqlDataAdapter(cmdToExecute)

        ' Use base class' connection object
        cmdToExecute.Connection = m_scoMainConnection

        Try
            cmdToExecute.Parameters.Add(New SqlParameter("@iKommAuspraegungZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommAuspraegungZielgruppeNr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending = True Then cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            ' Because a local connection is already open, Fill leaves it open and the Finally
            ' block closes it. The output parameter can be read only after Fill has consumed and
            ' closed the result set.
            sdaFiller.Fill(dtReturn)
            m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters.Item("@iErrorCode").Value, SqlInt32))


            If m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) = False Then
                Throw New Exception("Stored Procedure 'pr_KommunikationAuspraegung_Zielgruppe_SelectOne' reported the ErrorCode: " + m_iErrorCode.ToString)
            Else
                ' An empty result is not an error: the fields keep their previous values and an
                ' empty table is returned.
                If dtReturn.Rows.Count > 0 Then
                    ' The key column is cast without a DBNull check, unlike the columns below; a
                    ' NULL there would make the cast throw and be wrapped as a SelectOne error.
                    m_iKommAuspraegungZielgruppeNr = CType(dtReturn.Rows(0)("KommAuspraegungZielgruppeNr"), Integer)
                    ' Each nullable column maps DBNull to the matching SqlType Null. Any other
                    ' value is converted to Integer, Boolean or Date and widened into the field's
                    ' SqlType.
                    If dtReturn.Rows(0)("Kommunikationauspraegungnr") Is DBNull.Value Then m_iKommunikationauspraegungnr = SqlInt32.Null Else m_iKommunikationauspraegungnr = CType(dtReturn.Rows(0)("Kommunikationauspraegungnr"), Integer)
                    If dtReturn.Rows(0)("Zielgruppenr") Is DBNull.Value Then m_iZielgruppenr = SqlInt32.Null Else m_iZielgruppenr = CType(dtReturn.Rows(0)("Zielgruppenr"), Integer)
                    If dtReturn.Rows(0)("aktiv") Is DBNull.Value Then m_bAktiv = SqlBoolean.Null Else m_bAktiv = CType(dtReturn.Rows(0)("aktiv"), Boolean)
                    If dtReturn.Rows(0)("erstellt_am") Is DBNull.Value Then m_daErstellt_am = SqlDateTime.Null Else m_daErstellt_am = CType(dtReturn.Rows(0)("erstellt_am"), Date)
                    If dtReturn.Rows(0)("mutiert_am") Is DBNull.Value Then m_daMutiert_am = SqlDateTime.Null Else m_daMutiert_am = CType(dtReturn.Rows(0)("mutiert_am"), Date)
                    If dtReturn.Rows(0)("mutierer") Is DBNull.Value Then m_iMutierer = SqlInt32.Null Else m_iMutierer = CType(dtReturn.Rows(0)("mutierer"), Integer)

                End If
                ' Only the first row feeds the fields; any further rows are still in the returned
                ' table.
                Return dtReturn
            End If

        Catch excError As Exception
            Throw New Exception("clsKommunikationAuspraegung_Zielgruppe::SelectOne::Error occured.", excError)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then m_scoMainConnection.Close()
            cmdToExecute.Dispose()
            sdaFiller.Dispose()
        End Try

    End Function

    'Standard SelectAll-Function
    Public Overrides Function SelectAll() As DataTable
        ' Takes no input parameters and leaves every field untouched, so it can run before any
        ' property is set.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_KommunikationAuspraegung_Zielgruppe_SelectAll]"
        cmdToExecute.CommandType = CommandType.StoredProcedure
        Dim dtReturn As New DataTable("KommunikationAuspraegung_Zielgruppe")
        Dim sdaFiller As New SqlDataAdapter(cmdToExecute)

        ' Use base class' connection object
        cmdToExecute.Connection = m_scoMainConnection

        Try
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending = True Then cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            ' Fill returns the procedure's rows as they come; no filtering or ordering is applied
            ' here.
            sdaFiller.Fill(dtReturn)
            m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters.Item("@iErrorCode").Value, SqlInt32))


            If m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) = False Then
                Throw New Exception("Stored Procedure 'pr_KommunikationAuspraegung_Zielgruppe_SelectAll' reported the ErrorCode: " + m_iErrorCode.ToString)
            Else
                Return dtReturn
            End If

        Catch excError As Exception
            Throw New Exception("clsKommunikationAuspraegung_Zielgruppe::SelectAll::Error occured.", excError)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then m_scoMainConnection.Close()
            cmdToExecute.Dispose()
            ' Both command and adapter are disposed on every path; the returned table stays usable
            ' because it holds its data independently of them.
            sdaFiller.Dispose()
        End Try

    End Function

#Region "Class Properties Declarations"
    ''' <summary>
    ''' Key property; its setter guards the non-null invariant that Update, Delete and SelectOne
    ''' depend on.
    ''' </summary>
    Public Property iKommAuspraegungZielgruppeNr() As SqlInt32
        Get
            Return m_iKommAuspraegungZielgruppeNr
        End Get
        Set(ByVal Value As SqlInt32)
            ' Null is rejected with ArgumentOutOfRangeException rather than stored, so the field
            ' can only become Null through its default before any assignment.
            If Value.IsNull Then
                Throw New ArgumentOutOfRangeException("iKommAuspraegungZielgruppeNr", "iKommAuspraegungZielgruppeNr can't be NULL")
            Else
                m_iKommAuspraegungZielgruppeNr = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like the remaining properties, this passes values straight through and accepts Null, which
    ''' is then sent as a database NULL by Insert and Update.
    ''' </summary>
    Public Property iKommunikationauspraegungnr() As SqlInt32
        Get
            iKommunikationauspraegungnr = m_iKommunikationauspraegungnr
        End Get
        Set(ByVal Value As SqlInt32)
            m_iKommunikationauspraegungnr = Value
        End Set
    End Property

    Public Property iZielgruppenr() As SqlInt32
        Get
            iZielgruppenr = m_iZielgruppenr
        End Get
        Set(ByVal Value As SqlInt32)
            m_iZielgruppenr = Value
        End Set
    End Property

    Public Property bAktiv() As SqlBoolean
        Get
            bAktiv = m_bAktiv
        End Get
        Set(ByVal Value As SqlBoolean)
            m_bAktiv = Value
        End Set
    End Property

    Public Property daErstellt_am() As SqlDateTime
        Get
            daErstellt_am = m_daErstellt_am
        End Get
        Set(ByVal Value As SqlDateTime)
            m_daErstellt_am = Value
        End Set
    End Property

    Public Property daMutiert_am() As SqlDateTime
        Get
            daMutiert_am = m_daMutiert_am
        End Get
        Set(ByVal Value As SqlDateTime)
            m_daMutiert_am = Value
        End Set
    End Property

    Public Property iMutierer() As SqlInt32
        Get
            iMutierer = m_iMutierer
        End Get
        Set(ByVal Value As SqlInt32)
            m_iMutierer = Value
        End Set
    End Property

#End Region

End Class

End Namespace

' The class holds one row of the Zielgruppe table in SqlTypes fields and moves it to and from SQL
' Server through five stored procedures. Each method builds a SqlCommand and binds the fields as
' parameters, plus an @iErrorCode output. It opens the connection itself when the inherited
' m_bMainConnectionIsCreatedLocal flag is set, and otherwise joins the provider's pending
' transaction if there is one. After the call it reads back the error code and throws unless it
' equals LLBLError.AllOk. SelectOne also copies the first returned row into the fields, so callers
' set iZielgruppeNr, call SelectOne, then read the properties; for Insert and Update they set the
' properties first.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace DB
''' <summary>
''' The inherited base supplies the connection, the connection-provider reference, m_iErrorCode and
''' m_iRowsAffected used by every method here; the Overrides show these five methods fill slots
''' declared there.
''' </summary>
Public Class clsZielgruppe
    Inherits KommAuspraegung.db.clsDBInteractionBase
    '------------ start property declarations --------------------------------------------
    Private m_bAktiv As SqlTypes.SqlBoolean
    ''' <summary>
    ''' The fields use SqlTypes rather than CLR types so that each column can hold Null, which is
    ''' sent to the procedures as database NULL and is set again by SelectOne when a column comes
    ''' back as DBNull.
    ''' </summary>
    Private m_daMutiert_am As SqlTypes.SqlDateTime
    Private m_daErstellt_am As SqlTypes.SqlDateTime
    Private m_iMutierer As SqlTypes.SqlInt32
    ''' <summary>
    ''' The key passed to every procedure except SelectAll; its property setter is the only one that
    ''' refuses Null.
    ''' </summary>
    Private m_iZielgruppeNr As SqlTypes.SqlInt32
    Private m_sBezeichnung As SqlTypes.SqlString
    Private m_sBeschreibung As SqlTypes.SqlString
    '------------ end property declarations ----------------------------------------------

    '------------ start Insert stored procedure call -------------------------------------

    Public Overrides Function Insert() As Boolean

        ' The command is created before the Try so the Finally block can always dispose it, even
        ' when parameter setup throws.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        ' CommandType.StoredProcedure makes CommandText be taken as a procedure name, so values
        ' travel only as parameters and never as SQL text.
        cmdToExecute.CommandText = "dbo.[pr_Zielgruppe_Insert]"
        cmdToExecute.CommandType = CommandType.StoredProcedure
        cmdToExecute.Connection = Me.m_scoMainConnection

        Try
            'Setup parameters for stored procedure
            cmdToExecute.Parameters.Add(New SqlParameter("@iZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, Me.m_iZielgruppeNr))
            ' The text parameters are VarChar of size 255 and marked nullable. The size is a
            ' declared limit on what is sent, so longer values set through sBezeichnung or
            ' sBeschreibung are not checked in this class before the call.
            cmdToExecute.Parameters.Add(New SqlParameter("@sBezeichnung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_sBezeichnung))
            cmdToExecute.Parameters.Add(New SqlParameter("@sBeschreibung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_sBeschreibung))
            cmdToExecute.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_bAktiv))
            cmdToExecute.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_daErstellt_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_daMutiert_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iMutierer))
            ' Because the direction is Output, the value passed from m_iErrorCode is only a
            ' placeholder; the procedure sets it and it is read back after execution.
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

            ' When the connection was created locally, this method owns its open and close.
            ' Otherwise the connection is assumed to be opened by the provider, and the command
            ' must be enlisted in its transaction, because SqlClient rejects a command on a
            ' connection with an active transaction unless the command carries it.
            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Open()
            Else
                ' With no pending transaction the command runs on the shared connection as is, in
                ' autocommit mode.
                If Me.m_cpMainConnectionProvider.bIsTransactionPending = True Then
                    cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                Else
                    'nop.
                End If
            End If

            'Execute query.
            Me.m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
            ' The output value is read only after ExecuteNonQuery has finished; the cast relies on
            ' it coming back as SqlInt32 because the parameter was created with an SqlInt32 value.
            Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))
            ' This throw is inside the Try, so it is caught at the Catch below and wrapped once
            ' more. Callers therefore see the method-level message, and the procedure's error code
            ' appears in the InnerException's message.
            If Not Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New System.Exception("Stored Procedure 'pr_Zielgruppe_Insert' reported the ErrorCode: " + Me.m_iErrorCode.ToString())
            Else
                'ok, no errors reported.
            End If

            ' True is the only value this method returns; every failure path ends in an exception
            ' instead of False.
            Return True
        Catch ex As System.Exception
            ' Every exception, whether from SqlClient, the cast or the error-code check, is
            ' rethrown as a plain Exception with the original as InnerException, so callers that
            ' catch SqlException directly will not match it.
            Throw New System.Exception("clsZielgruppe::Insert::Error occured.", ex)
        Finally
            ' A connection passed in from outside is left open, because its lifetime and any
            ' transaction on it belong to the provider.
            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Close()
            End If
            ' Disposal happens after the close so the command is freed on both the success and the
            ' exception paths.
            cmdToExecute.Dispose()
        End Try
    End Function
    '------------ end Insert stored procedure call ---------------------------------------

    '------------ start Update stored procedure call -------------------------------------
    Public Overrides Function Update() As Boolean

        Dim cmdToExecute As SqlCommand = New SqlCommand

        ' Update follows the same steps as Insert, including parameter order and connection
        ' handling; it differs only in the procedure name.
        cmdToExecute.CommandText = "dbo.[pr_Zielgruppe_Update]"
        cmdToExecute.CommandType = CommandType.StoredProcedure
        cmdToExecute.Connection = Me.m_scoMainConnection

        Try
            'Setup parameters for stored procedure
            cmdToExecute.Parameters.Add(New SqlParameter("@iZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, Me.m_iZielgruppeNr))
            ' All seven data fields are sent, so every column the procedure writes gets whatever
            ' the fields currently hold. Loading with SelectOne before changing single properties
            ' keeps the other columns as stored.
            cmdToExecute.Parameters.Add(New SqlParameter("@sBezeichnung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_sBezeichnung))
            cmdToExecute.Parameters.Add(New SqlParameter("@sBeschreibung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_sBeschreibung))
            cmdToExecute.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_bAktiv))
            cmdToExecute.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_daErstellt_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.m_daMutiert_am))
            cmdToExecute.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iMutierer))
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Open()
            Else
                If Me.m_cpMainConnectionProvider.bIsTransactionPending = True Then
                    cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                Else
                    'nop.
                End If
            End If

            'Execute query.
            Me.m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
            Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))
            ' A non-AllOk code from the update procedure is turned into an exception here and
            ' wrapped at the Catch, as in Insert.
            If Not Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New System.Exception("Stored Procedure 'pr_Zielgruppe_Update' reported the ErrorCode: " + Me.m_iErrorCode.ToString())
            Else
                'ok, no errors reported.
            End If

            ' As in Insert, success is signalled only by returning True; failures always throw.
            Return True
        Catch ex As System.Exception
            Throw New System.Exception("clsZielgruppe::Update::Error occured.", ex)
        Finally
            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
        End Try
    End Function
    '------------ end Update stored procedure call ---------------------------------------

    '------------ start Delete stored procedure call -------------------------------------
    Public Overrides Function Delete() As Boolean

        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_Zielgruppe_Delete]"
        cmdToExecute.CommandType = CommandType.StoredProcedure
        cmdToExecute.Connection = Me.m_scoMainConnection

        Try
            'Setup parameters for stored procedure
            cmdToExecute.Parameters.Add(New SqlParameter("@iZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, Me.m_iZielgruppeNr))
            ' Delete needs only the key plus the error-code output; the other fields are neither
            ' sent nor cleared afterwards, so the object still holds the deleted row's values.
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Open()
            Else
                If Me.m_cpMainConnectionProvider.bIsTransactionPending = True Then
                    cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                Else
                    'nop.
                End If
            End If

            'Execute query.
            Me.m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
            ' m_iRowsAffected is recorded but not inspected. A key that matches no row still
            ' returns True unless the procedure itself sets a non-AllOk error code.
            Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))
            If Not Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New System.Exception("Stored Procedure 'pr_Zielgruppe_Delete' reported the ErrorCode: " + Me.m_iErrorCode.ToString())
            Else
                'ok, no errors reported.
            End If


            Return True
        Catch ex As System.Exception
            Throw New System.Exception("clsZielgruppe::Delete::Error occured.", ex)
        Finally
            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
        End Try

    End Function
    '------------ end Delete stored procedure call ---------------------------------------

    '------------ start SelectOne stored procedure call ----------------------------------
    Public Overrides Function SelectOne() As DataTable

        ' The command is handed to a SqlDataAdapter below, which runs it through Fill instead of
        ' ExecuteNonQuery.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_Zielgruppe_SelectOne]"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' The result table is named Zielgruppe; the column names read below must match the
        ' procedure's result set exactly, or the row lookup throws and is wrapped at the Catch.
        Dim _Result As DataTable = New DataTable("Zielgruppe")
        Dim _Adapter As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)
        cmdToExecute.Connection = Me.m_scoMainConnection

        Try
            'Setup parameters for stored procedure
            cmdToExecute.Parameters.Add(New SqlParameter("@iZielgruppeNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, Me.m_iZielgruppeNr))
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

            ' The connection is opened explicitly so it is already open when Fill runs. Fill
            ' leaves a connection open if it was open on entry, so the Finally block stays the
            ' single place that closes it.
            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Open()
            Else
                If Me.m_cpMainConnectionProvider.bIsTransactionPending = True Then
                    cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                Else
                    'nop
                End If
            End If

            'Execute query.
            _Adapter.Fill(_Result)
            ' Output parameters are available only after the data reader is closed; Fill closes
            ' it, so reading @iErrorCode here sees the procedure's value.
            Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

            If Not Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New System.Exception("Stored Procedure 'pr_Zielgruppe_SelectOne' reported the ErrorCode: " + Me.m_iErrorCode.ToString())
            Else
                'ok, no errors reported.
            End If

            ' Only the first row is copied into the fields. On an empty result the fields keep
            ' their previous values and an empty table is still returned, so callers should check
            ' Rows.Count rather than the properties.
            If Not _Result.Rows.Count = 0 Then
                ' ZielgruppeNr is cast without a DBNull check, so a NULL key column makes the cast
                ' fail, and that failure is rethrown from the Catch.
                Me.m_iZielgruppeNr = New SqlTypes.SqlInt32(CType(_Result.Rows(0)("ZielgruppeNr"), Integer))
                ' Each nullable column maps DBNull to the matching SqlTypes Null and any other
                ' value to a new SqlTypes wrapper, so a later Update sends NULL back unchanged.
                If _Result.Rows(0)("Bezeichnung") Is System.DBNull.Value Then
                    Me.m_sBezeichnung = SqlTypes.SqlString.Null
                Else
                    Me.m_sBezeichnung = New SqlTypes.SqlString(CType(_Result.Rows(0)("Bezeichnung"), String))
                End If

                If _Result.Rows(0)("Beschreibung") Is System.DBNull.Value Then
                    Me.m_sBeschreibung = SqlTypes.SqlString.Null
                Else
                    Me.m_sBeschreibung = New SqlTypes.SqlString(CType(_Result.Rows(0)("Beschreibung"), String))
                End If

                If _Result.Rows(0)("aktiv") Is System.DBNull.Value Then
                    Me.m_bAktiv = SqlTypes.SqlBoolean.Null
                Else
                    ' The bit column arrives as Boolean and is wrapped, so SqlBoolean.IsNull
                    ' separates a NULL from False.
                    Me.m_bAktiv = New SqlTypes.SqlBoolean(CType(_Result.Rows(0)("aktiv"), Boolean))
                End If

                If _Result.Rows(0)("erstellt_am") Is System.DBNull.Value Then
                    Me.m_daErstellt_am = SqlTypes.SqlDateTime.Null
                Else
                    ' Converting the Date to SqlDateTime throws if the value lies outside
                    ' SqlDateTime's range; the exception is wrapped by the Catch like any other
                    ' failure.
                    Me.m_daErstellt_am = New SqlTypes.SqlDateTime(CType(_Result.Rows(0)("erstellt_am"), Date))
                End If

                If _Result.Rows(0)("mutiert_am") Is System.DBNull.Value Then
                    Me.m_daMutiert_am = SqlTypes.SqlDateTime.Null
                Else
                    Me.m_daMutiert_am = New SqlTypes.SqlDateTime(CType(_Result.Rows(0)("mutiert_am"), Date))
                End If

                If _Result.Rows(0)("mutierer") Is System.DBNull.Value Then
                    Me.m_iMutierer = SqlTypes.SqlInt32.Null
                Else
                    Me.m_iMutierer = New SqlTypes.SqlInt32(CType(_Result.Rows(0)("mutierer"), Integer))
                End If

            End If

            ' The table is returned in addition to filling the fields, so callers may use either;
            ' both come from the same first row.
            Return _Result
        Catch ex As System.Exception
            Throw New System.Exception("clsZielgruppe::SelectOne::Error occured.", ex)
        Finally

            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
            ' The adapter is disposed after the command it wraps; the returned DataTable is not
            ' tied to either and stays usable.
            _Adapter.Dispose()
        End Try

    End Function
    '------------ end SelectOne stored procedure call ------------------------------------

    '------------ start SelectAll stored procedure call ----------------------------------
    Public Overrides Function SelectAll() As DataTable


        ' SelectAll takes no key and changes no entity fields; it only sets m_iErrorCode and
        ' returns the table.
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_Zielgruppe_SelectAll]"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' The table has the same name as in SelectOne, so callers can treat both results the same
        ' way.
        Dim _Result As DataTable = New DataTable("Zielgruppe")
        Dim _Adapter As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)
        cmdToExecute.Connection = Me.m_scoMainConnection

        Try
            'Setup parameters for stored procedure
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, Me.m_iErrorCode))

            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Open()
            Else
                If Me.m_cpMainConnectionProvider.bIsTransactionPending = True Then
                    cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                Else
                    'nop.
                End If
            End If

            'Execute query.
            _Adapter.Fill(_Result)
            ' The code is read after Fill for the same reason as in SelectOne, because the output
            ' value is set only once the reader is closed.
            Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

            If Not Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New System.Exception("Stored Procedure 'pr_Zielgruppe_SelectAll' reported the ErrorCode: " + Me.m_iErrorCode.ToString())
            Else
                'ok, no errors reported.
            End If

            ' An empty table is a valid result here and is returned without an exception.
            Return _Result
        Catch ex As System.Exception
            Throw New System.Exception("clsZielgruppe::SelectAll::Error occured.", ex)
        Finally

            If Me.m_bMainConnectionIsCreatedLocal Then
                Me.m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
            _Adapter.Dispose()

        End Try

    End Function
    '------------ end SelectAll stored procedure call ------------------------------------

    '------------ start properties setters and getters -----------------------------------

    Public Property iZielgruppeNr() As SqlTypes.SqlInt32
        Get
            Return Me.m_iZielgruppeNr
        End Get

        Set(Value As SqlTypes.SqlInt32)
            ' Null is refused here because the key parameter is the only one created as
            ' non-nullable. Assigning SqlInt32.Null throws ArgumentOutOfRangeException and leaves
            ' the stored key unchanged.
            If Value.IsNull Then
                Throw New System.ArgumentOutOfRangeException("iZielgruppeNr", "iZielgruppeNr can't be NULL")
            Else
                Me.m_iZielgruppeNr = Value
            End If
        End Set

    End Property


    Public Property sBezeichnung() As SqlTypes.SqlString
        Get
            Return Me.m_sBezeichnung
        End Get

        Set(Value As SqlTypes.SqlString)
            ' The setter has no length or Null check; Null is stored and sent as database NULL,
            ' and the 255 limit applies only when the parameter is sent.
            Me.m_sBezeichnung = Value
        End Set

    End Property


    Public Property sBeschreibung() As SqlTypes.SqlString
        Get
            Return Me.m_sBeschreibung
        End Get

        Set(Value As SqlTypes.SqlString)
            ' Same as sBezeichnung: any value, including Null, is stored as is until the next
            ' Insert or Update.
            Me.m_sBeschreibung = Value
        End Set

    End Property


    Public Property bAktiv() As SqlTypes.SqlBoolean
        Get
            Return Me.m_bAktiv
        End Get

        Set(Value As SqlTypes.SqlBoolean)
            ' SqlBoolean.Null is accepted and reaches the bit parameter as NULL rather than False.
            Me.m_bAktiv = Value
        End Set

    End Property


    Public Property daErstellt_am() As SqlTypes.SqlDateTime
        Get
            Return Me.m_daErstellt_am
        End Get

        Set(Value As SqlTypes.SqlDateTime)
            ' The creation timestamp is not set automatically anywhere in this class; Insert and
            ' Update send whatever value was assigned or loaded.
            Me.m_daErstellt_am = Value
        End Set

    End Property


    Public Property daMutiert_am() As SqlTypes.SqlDateTime
        Get
            Return Me.m_daMutiert_am
        End Get

        Set(Value As SqlTypes.SqlDateTime)
            ' Like daErstellt_am, this is never stamped here, so callers must set it before Update
            ' if the column should change.
            Me.m_daMutiert_am = Value
        End Set

    End Property


    Public Property iMutierer() As SqlTypes.SqlInt32
        Get
            Return Me.m_iMutierer
        End Get

        Set(Value As SqlTypes.SqlInt32)
            ' The mutierer value is passed through unchecked and sent as the @imutierer parameter;
            ' Null is allowed.
            Me.m_iMutierer = Value
        End Set

    End Property
    '------------ end properties setters and getters -------------------------------------

End Class
End Namespace

' Maps one row of the KommunkationAuspraegung table onto typed Sql* fields and moves it to and
' from the database through five stored procedures: insert, update, delete, select one and select
' all. Each method builds a SqlCommand on the connection inherited from the base class. It opens
' that connection only when the object created it itself; otherwise it enlists in the provider's
' pending transaction. It then runs the procedure, reads the @iErrorCode output and throws unless
' the code equals LLBLError.AllOk. Callers set the properties before Insert or Update, and set the
' key before Delete or SelectOne, which copies the first returned row back into the fields.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes


Namespace DB
''' <summary>
''' Connection, ownership flag, connection provider, error code and rows-affected count are not
''' declared here; they come from clsDBInteractionBase and are shared by every method below.
''' </summary>
Public Class clsKommunkationAuspraegung
	Inherits db.clsDBInteractionBase


#Region "Class Member Declarations"
	''' <summary>
	''' These are Sql* structures, so a field never assigned holds its type's Null value, and that
	''' Null is sent to the procedures as a database NULL.
	''' </summary>
	Private m_bAktiv As  SqlBoolean
	Private m_daErstellt_am As  SqlDateTime
	Private m_daMutiert_am As  SqlDateTime
	Private m_blobDokument As  SqlBinary
	Private m_iMutierer As  SqlInt32
	''' <summary>
	''' Primary key; it is the one value passed to Delete and SelectOne, and it is the first
	''' parameter of Insert and Update.
	''' </summary>
	Private m_iKommunikationAuspraegungNr As  SqlInt32
	Private m_iKommunikationNr As  SqlInt32
	Private m_sRTFText As  SqlString
	Private m_sBezeichnung As  SqlString
	Private m_sBeschreibung As  SqlString
#End Region


	Public Sub New()
		MyBase.New()

	End Sub


	Public Overrides Function Insert() As Boolean
		Dim cmdToExecute As SqlCommand = New SqlCommand

		cmdToExecute.CommandText = "dbo.[pr_KommunkationAuspraegung_Insert]"
		cmdToExecute.CommandType = CommandType.StoredProcedure
		cmdToExecute.Connection = m_scoMainConnection

		Try
			' The SqlParameter arguments are name, type, size, direction, isNullable, precision,
			' scale, source column, row version and value; only direction, size and value matter
			' for a stored procedure call like this.
			cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationAuspraegungNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationAuspraegungNr))
			cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationNr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationNr))
			cmdToExecute.Parameters.Add(New SqlParameter("@sBezeichnung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sBezeichnung))
			cmdToExecute.Parameters.Add(New SqlParameter("@sBeschreibung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sBeschreibung))

				' The image parameter's size follows the current blob, for example 2048 for a
				' 2048-byte document, and it is 0 when the blob is Null.
				Dim blobDokumentLength As Integer = 0
		If (m_blobDokument.IsNull = False) Then
			blobDokumentLength = m_blobDokument.Length
		End If

			cmdToExecute.Parameters.Add(New SqlParameter("@blobDokument", SqlDbType.Image, blobDokumentLength, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_blobDokument))
			' A size of -1 declares the parameter as varchar(max), so RTF text is not cut at 255
			' characters like the two text fields above.
			cmdToExecute.Parameters.Add(New SqlParameter("@sRTFText", SqlDbType.VarChar, -1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sRTFText))
			cmdToExecute.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_bAktiv))
			cmdToExecute.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daErstellt_am))
			cmdToExecute.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daMutiert_am))
			cmdToExecute.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iMutierer))
			' Output direction means the field's current value is not sent; the procedure fills
			' the parameter, and it is read back after execution.
			cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

			' A locally created connection is opened and closed here. A shared connection must
			' already be open, and when its provider has a transaction pending the command has to
			' carry it, because SqlClient refuses to run a command without the pending transaction
			' on that connection.
			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Open()
			Else
				If m_cpMainConnectionProvider.bIsTransactionPending Then
					cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
				End If
			End If

			' The affected row count is stored but not checked, so success is decided only by the
			' error code below.
			m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
			' The cast works because the parameter was created with a SqlInt32 value, so its
			' output comes back in the same Sql type.
			Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

			' Any code other than AllOk becomes an exception, which the Catch below wraps again,
			' so callers find the procedure's code in the inner exception's message.
			If Not (Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk))) Then
      		Throw New Exception("Stored Procedure 'pr_KommunkationAuspraegung_Insert' reported the ErrorCode: " & m_iErrorCode.ToString)
			End If

			Return True

		Catch ex As Exception
			' Every failure, including the error-code exception above, reaches the caller wrapped
			' with the class and method name; nothing is swallowed and False is never returned.
			Throw New Exception("clsKommunkationAuspraegung::Insert::Error occured.", ex)
		Finally
			' Only a locally owned connection is closed, so a shared connection stays open for the
			' rest of its transaction.
			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Close()
			End If
			cmdToExecute.Dispose()
		End Try
	End Function


	''' <summary>
	''' Sends the same eleven parameters as Insert; only the procedure name differs, so schema
	''' changes must be mirrored in both methods.
	''' </summary>
	Public Overrides Function Update() As Boolean
		Dim cmdToExecute As SqlCommand = New SqlCommand

		cmdToExecute.CommandText = "dbo.[pr_KommunkationAuspraegung_Update]"
		cmdToExecute.CommandType = CommandType.StoredProcedure
		cmdToExecute.Connection = m_scoMainConnection

		Try
			cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationAuspraegungNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationAuspraegungNr))
			cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationNr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationNr))
			cmdToExecute.Parameters.Add(New SqlParameter("@sBezeichnung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sBezeichnung))
			cmdToExecute.Parameters.Add(New SqlParameter("@sBeschreibung", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sBeschreibung))

				Dim blobDokumentLength As Integer = 0
		If (m_blobDokument.IsNull = False) Then
			blobDokumentLength = m_blobDokument.Length
		End If

			cmdToExecute.Parameters.Add(New SqlParameter("@blobDokument", SqlDbType.Image, blobDokumentLength, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_blobDokument))
			cmdToExecute.Parameters.Add(New SqlParameter("@sRTFText", SqlDbType.VarChar, -1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sRTFText))
			cmdToExecute.Parameters.Add(New SqlParameter("@baktiv", SqlDbType.Bit, 1, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_bAktiv))
			cmdToExecute.Parameters.Add(New SqlParameter("@daerstellt_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daErstellt_am))
			cmdToExecute.Parameters.Add(New SqlParameter("@damutiert_am", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_daMutiert_am))
			cmdToExecute.Parameters.Add(New SqlParameter("@imutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iMutierer))
			cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Open()
			Else
				If m_cpMainConnectionProvider.bIsTransactionPending Then
					cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
				End If
			End If

			m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
			Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

			If Not (Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk))) Then
      		Throw New Exception("Stored Procedure 'pr_KommunkationAuspraegung_Update' reported the ErrorCode: " & m_iErrorCode.ToString)
			End If

			Return True

		Catch ex As Exception
			Throw New Exception("clsKommunkationAuspraegung::Update::Error occured.", ex)
		Finally
			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Close()
			End If
			cmdToExecute.Dispose()
		End Try
	End Function


	''' <summary>
	''' Only the key and the error-code output are sent; the other fields are ignored and keep their
	''' values after the delete.
	''' </summary>
	Public Overrides Function Delete() As Boolean
		Dim cmdToExecute As SqlCommand = New SqlCommand

		cmdToExecute.CommandText = "dbo.[pr_KommunkationAuspraegung_Delete]"
		cmdToExecute.CommandType = CommandType.StoredProcedure
		cmdToExecute.Connection = m_scoMainConnection

		Try
			cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationAuspraegungNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationAuspraegungNr))
			cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Open()
			Else
				If m_cpMainConnectionProvider.bIsTransactionPending Then
					cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
				End If
			End If

			m_iRowsAffected = cmdToExecute.ExecuteNonQuery()
			Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

			If Not (Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk))) Then
      		Throw New Exception("Stored Procedure 'pr_KommunkationAuspraegung_Delete' reported the ErrorCode: " & m_iErrorCode.ToString)
			End If

			Return True

		Catch ex As Exception
			Throw New Exception("clsKommunkationAuspraegung::Delete::Error occured.", ex)
		Finally
			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Close()
			End If
			cmdToExecute.Dispose()
		End Try
	End Function


	''' <summary>
	''' Runs the single-row procedure for the current key. It returns the result table and also
	''' loads the first row into the fields, so a following Update writes back what was read.
	''' </summary>
	Public Overrides Function SelectOne() As System.Data.DataTable
		Dim cmdToExecute As SqlCommand = New SqlCommand
		cmdToExecute.CommandText = "dbo.[pr_KommunkationAuspraegung_SelectOne]"
		cmdToExecute.CommandType = CommandType.StoredProcedure
		Dim toReturn As DataTable = New DataTable("KommunkationAuspraegung")
		' The adapter keeps a reference to the command, so setting the connection and parameters
		' afterwards still applies to Fill.
		Dim adapter As New SqlDataAdapter(cmdToExecute)
		cmdToExecute.Connection = m_scoMainConnection

		Try
			cmdToExecute.Parameters.Add(New SqlParameter("@iKommunikationAuspraegungNr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iKommunikationAuspraegungNr))
			cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Open()
			Else
				If m_cpMainConnectionProvider.bIsTransactionPending Then
					cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
				End If
			End If

			' Fill reads the whole result set before the output parameter is read, because output
			' values are only available once the result reader has been closed.
			adapter.Fill(toReturn)
			Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

			If Not (Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk))) Then
      		Throw New Exception("Stored Procedure 'pr_KommunkationAuspraegung_SelectOne' reported the ErrorCode: " & m_iErrorCode.ToString)
			End If


			' With no matching row the table is empty and the fields keep whatever values they
			' held before the call.
			If toReturn.Rows.Count > 0 Then
				' The key column is cast without a DBNull check; every other column maps DBNull to
				' the Null of its Sql type.
				m_iKommunikationAuspraegungNr = CType(toReturn.Rows(0).Item("KommunikationAuspraegungNr"),Int32)
				If (toReturn.Rows(0).Item("KommunikationNr") Is DBNull.Value) Then
					m_iKommunikationNr = SqlInt32.Null
				Else
					m_iKommunikationNr = CType(toReturn.Rows(0).Item("KommunikationNr"),Int32)
				End If
				If (toReturn.Rows(0).Item("Bezeichnung") Is DBNull.Value) Then
					m_sBezeichnung = SqlString.Null
				Else
					m_sBezeichnung = CType(toReturn.Rows(0).Item("Bezeichnung"),String)
				End If
				If (toReturn.Rows(0).Item("Beschreibung") Is DBNull.Value) Then
					m_sBeschreibung = SqlString.Null
				Else
					m_sBeschreibung = CType(toReturn.Rows(0).Item("Beschreibung"),String)
				End If
				If (toReturn.Rows(0).Item("Dokument") Is DBNull.Value) Then
					m_blobDokument = SqlBinary.Null
				Else
					' The byte array converts implicitly to SqlBinary; the field then shares that
					' array with the returned table's row.
					m_blobDokument = CType(toReturn.Rows(0).Item("Dokument"),Byte())
				End If
				If (toReturn.Rows(0).Item("RTFText") Is DBNull.Value) Then
					m_sRTFText = SqlString.Null
				Else
					m_sRTFText = CType(toReturn.Rows(0).Item("RTFText"),String)
				End If
				If (toReturn.Rows(0).Item("aktiv") Is DBNull.Value) Then
					m_bAktiv = SqlBoolean.Null
				Else
					' A bit column arrives as Boolean and converts implicitly to SqlBoolean.
					m_bAktiv = CType(toReturn.Rows(0).Item("aktiv"),Boolean)
				End If
				If (toReturn.Rows(0).Item("erstellt_am") Is DBNull.Value) Then
					m_daErstellt_am = SqlDateTime.Null
				Else
					' A datetime column arrives as Date and converts implicitly to SqlDateTime.
					m_daErstellt_am = CType(toReturn.Rows(0).Item("erstellt_am"),Date)
				End If
				If (toReturn.Rows(0).Item("mutiert_am") Is DBNull.Value) Then
					m_daMutiert_am = SqlDateTime.Null
				Else
					m_daMutiert_am = CType(toReturn.Rows(0).Item("mutiert_am"),Date)
				End If
				If (toReturn.Rows(0).Item("mutierer") Is DBNull.Value) Then
					m_iMutierer = SqlInt32.Null
				Else
					m_iMutierer = CType(toReturn.Rows(0).Item("mutierer"),Int32)
				End If
			End If

			' The table is returned even when empty, so callers can check Rows.Count to tell a
			' missing key from a found row.
			Return toReturn

		Catch ex As Exception
			Throw New Exception("clsKommunkationAuspraegung::SelectOne::Error occured.", ex)
		Finally
			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Close()
			End If
			cmdToExecute.Dispose()
			adapter.Dispose()
		End Try

	End Function


	''' <summary>
	''' Returns every row the procedure yields and never touches the object's fields, so it needs no
	''' prior property setup.
	''' </summary>
	Public Overrides Function SelectAll() As DataTable
		Dim cmdToExecute As SqlCommand = New SqlCommand
		cmdToExecute.CommandText = "dbo.[pr_KommunkationAuspraegung_SelectAll]"
		cmdToExecute.CommandType = CommandType.StoredProcedure
		Dim toReturn As DataTable = New DataTable("KommunkationAuspraegung")
		Dim adapter As New SqlDataAdapter(cmdToExecute)
		cmdToExecute.Connection = m_scoMainConnection

		Try
			' The error-code output is the only parameter, so the procedure is called without any
			' filter.
			cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Open()
			Else
				If m_cpMainConnectionProvider.bIsTransactionPending Then
					cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
				End If
			End If

			' As in SelectOne, the output error code is read only after Fill has consumed the
			' result set.
			adapter.Fill(toReturn)
			Me.m_iErrorCode = New SqlInt32(CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32))

			If Not (Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk))) Then
      		Throw New Exception("Stored Procedure 'pr_KommunkationAuspraegung_SelectAll' reported the ErrorCode: " & m_iErrorCode.ToString)
			End If


			Return toReturn

		Catch ex As Exception
			Throw New Exception("clsKommunkationAuspraegung::SelectAll::Error occured.", ex)
		Finally
			If m_bMainConnectionIsCreatedLocal Then
				m_scoMainConnection.Close()
			End If
			cmdToExecute.Dispose()
			adapter.Dispose()
		End Try
	End Function


#Region "Class Property Declarations"
	''' <summary>
	''' The one property whose setter rejects Null; the rest pass Null through so that NULL columns
	''' can be written.
	''' </summary>
	Public Property iKommunikationAuspraegungNr() As SqlInt32
		Get
			Return m_iKommunikationAuspraegungNr
		End Get
	  Set(Value As SqlInt32)
	  	' A Null key raises ArgumentOutOfRangeException here and leaves the stored key unchanged.
	  	If Value.IsNull Then
		   	Throw New ArgumentOutOfRangeException("iKommunikationAuspraegungNr", "iKommunikationAuspraegungNr can't be NULL")
		  Else
				m_iKommunikationAuspraegungNr = Value
			End If
		End Set
	End Property

	Public Property iKommunikationNr() As SqlInt32
		Get
			Return m_iKommunikationNr
		End Get
	  Set(Value As SqlInt32)
				m_iKommunikationNr = Value
		End Set
	End Property

	Public Property sBezeichnung() As SqlString
		Get
			Return m_sBezeichnung
		End Get
	  Set(Value As SqlString)
				m_sBezeichnung = Value
		End Set
	End Property

	Public Property sBeschreibung() As SqlString
		Get
			Return m_sBeschreibung
		End Get
	  Set(Value As SqlString)
				m_sBeschreibung = Value
		End Set
	End Property

	''' <summary>
	''' Assigning Null makes Insert and Update send a zero-size NULL image instead of a document.
	''' </summary>
	Public Property blobDokument() As SqlBinary
		Get
			Return m_blobDokument
		End Get
	  Set(Value As SqlBinary)
				m_blobDokument = Value
		End Set
	End Property

	''' <summary>
	''' Holds text of any length, matching the varchar(max) parameter used by Insert and Update.
	''' </summary>
	Public Property sRTFText() As SqlString
		Get
			Return m_sRTFText
		End Get
	  Set(Value As SqlString)
				m_sRTFText = Value
		End Set
	End Property

	Public Property bAktiv() As SqlBoolean
		Get
			Return m_bAktiv
		End Get
	  Set(Value As SqlBoolean)
				m_bAktiv = Value
		End Set
	End Property

	''' <summary>
	''' Neither date field is set automatically here; whatever the caller assigns, including Null,
	''' is sent unchanged to Insert and Update.
	''' </summary>
	Public Property daErstellt_am() As SqlDateTime
		Get
			Return m_daErstellt_am
		End Get
	  Set(Value As SqlDateTime)
				m_daErstellt_am = Value
		End Set
	End Property

	Public Property daMutiert_am() As SqlDateTime
		Get
			Return m_daMutiert_am
		End Get
	  Set(Value As SqlDateTime)
				m_daMutiert_am = Value
		End Set
	End Property

	''' <summary>
	''' Stored and sent as an integer like the other audit fields; no check is made on its value
	''' before writing.
	''' </summary>
	Public Property iMutierer() As SqlInt32
		Get
			Return m_iMutierer
		End Get
	  Set(Value As SqlInt32)
				m_iMutierer = Value
		End Set
	End Property


#End Region

End Class
End Namespace

' Reads and writes one KommunikationAuspraegung record through the inherited data-access members,
' along with its target groups, a stored document blob and free-text entries. Get_Auspraegung is
' the reading entry point. It sets the key, loads the row into daten, resolves the editor's name
' and refills the target-group table. Create_Copy, Delete_Kommunikationsauspraegung and Delete
' call it first when they are given a non-zero number. Save_Data, Create_Copy, Add_New and the
' deactivation stamp the editor number and change time, open the shared conn around one base
' Insert or Update, then set Neuer_Datensatz. The document and target-group methods act on
' whatever key is already set on the instance.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Drawing.Color
Imports System.Data.SqlTypes



Namespace DB
Public Class KommunikationAuspraegung
    Inherits clsKommunkationAuspraegung
    ''' <summary>
    ''' Holds the table returned by the last SelectOne in Get_Auspraegung.
    ''' </summary>
    Public daten As New DataTable
    ''' <summary>
    ''' Set to True by Create_Copy and Add_New and to False by Save_Data and both delete methods, so
    ''' it tells whether the last write was an insert.
    ''' </summary>
    Public Neuer_Datensatz As Boolean = False
    ''' <summary>
    ''' Reused across loads: Get_Zielgruppen clears its rows before each fill, so it only shows the
    ''' groups of the current key.
    ''' </summary>
    Public KommunikationAuspraegung_Zielgruppen As New DataTable

    ''' <summary>
    ''' Filled by Get_Auspraegung with the display text Get_Mutierer builds.
    ''' </summary>
    Public Property MutiererText As String
        Set(value As String)
            mMutierer = value
        End Set
        Get
            Return mMutierer
        End Get
    End Property
    Private mMutierer As String
    Sub Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Looks up an employee by number. When no row is found it returns the number in braces, so 42
    ''' gives "{42}". Otherwise it returns "Name Vorname, Tgnummer".
    ''' </summary>
    Function Get_Mutierer(ByVal nr As Integer) As String


        Dim mit As New clsMitarbeiter
        Dim dat As New DataTable
        mit.cpMainConnectionProvider = conn
        mit.iMitarbeiternr = nr
        dat = mit.SelectOne
        If dat.Rows.Count = 0 Then
            Get_Mutierer = "{" & nr.ToString & "}"
        Else
            Get_Mutierer = mit.sName.ToString & " " & mit.sVorname.ToString & ", " & mit.sTgnummer.ToString
        End If
        mit.Dispose()
        dat.Dispose()

    End Function
    ''' <summary>
    ''' Order matters: the key must be set before SelectOne. Get_Zielgruppen then reads the same key
    ''' to fetch its groups.
    ''' </summary>
    Function Get_Auspraegung(ByVal Nr As Integer)
        Me.cpMainConnectionProvider = conn

        Me.iKommunikationAuspraegungNr = Nr
        conn.OpenConnection()
        daten = Me.SelectOne
        conn.CloseConnection(True)
        ' Runs after CloseConnection. Get_Mutierer only hands conn to the employee object and does
        ' not open it here.
        MutiererText = Get_Mutierer(Me.iMutierer.Value)
        Get_Zielgruppen()
    End Function
    ''' <summary>
    ''' Any exception from opening or filling is caught and dropped. Because the table was cleared
    ''' first, a failed open leaves it empty.
    ''' </summary>
    Function Get_Zielgruppen()
        Dim lConnection As New SqlClient.SqlConnection
        Dim lDA As New SqlDataAdapter("", lConnection)
        KommunikationAuspraegung_Zielgruppen.Rows.Clear()
        Dim MyCommand As New SqlClient.SqlCommand
        MyCommand.CommandText = "sp_get_Zielgruppen"
        MyCommand.Parameters.Add("@KommunikationAuspraegungnr", SqlDbType.Int, 4)
        MyCommand.Parameters(0).Value = Me.iKommunikationAuspraegungNr.Value

        MyCommand.CommandType = CommandType.StoredProcedure
        MyCommand.Connection = lConnection
        Try
            lConnection.ConnectionString = sConnectionString
            lConnection.Open()
            lDA.SelectCommand = MyCommand
            lDA.Fill(KommunikationAuspraegung_Zielgruppen)
        Catch ex As Exception

        Finally
            lConnection.Close()
            lDA.Dispose()
            MyCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes the current field values back with Update after stamping editor and time. It does not
    ''' reload daten or the target groups.
    ''' </summary>
    Public Function Save_Data() As Integer
        cpMainConnectionProvider = conn
        Me.iMutierer = Mitarbeiternr
        Me.daMutiert_am = Now
        conn.OpenConnection()

        Me.Update()
        conn.CloseConnection(True)
        Neuer_Datensatz = False
    End Function

    ''' <summary>
    ''' Given a Basenr, it first loads that record, so the Insert duplicates its fields under a
    ''' fresh key. With 0 it inserts whatever the instance currently holds. Creation and change
    ''' times both become now, and the new key is returned.
    ''' </summary>
    Public Function Create_Copy(Optional ByVal Basenr As Integer = 0) As Integer
        If Basenr <> 0 Then
            Get_Auspraegung(Basenr)
        End If

        Dim lID As Long
        '1. dbkey ermitteln...

        Dim myKey As New clsMyKey_Tabelle
        myKey.cpMainConnectionProvider = conn
        ' The key comes from the key table, not from the database insert. The key string must be
        ' the same one Add_New uses so both draw from one sequence.
        lID = myKey.get_dbkey("KommunikationAuspraeggung")
        myKey.Dispose()

        cpMainConnectionProvider = conn
        Me.iKommunikationAuspraegungNr = lID
        Me.daErstellt_am = Now
        Me.daMutiert_am = Now
        Me.iMutierer = Mitarbeiternr

        conn.OpenConnection()

        Me.Insert()
        conn.CloseConnection(True)
        Neuer_Datensatz = True
        Create_Copy = lID
    End Function
    ''' <summary>
    ''' Only marks the row inactive and stamps it, so it stays readable by number. Delete below
    ''' removes the row through the base Delete instead.
    ''' </summary>
    Public Function Delete_Kommunikationsauspraegung(Optional ByVal Basenr As Integer = 0) As Integer
        If Basenr <> 0 Then
            Get_Auspraegung(Basenr)
        End If

        cpMainConnectionProvider = conn
        Me.bAktiv = False 'löschen muss ja nicht wirklich gelöscht werden
        Me.daMutiert_am = Now
        Me.iMutierer = Mitarbeiternr

        conn.OpenConnection()

        Me.Update()
        conn.CloseConnection(True)
        Neuer_Datensatz = False

    End Function
    ''' <summary>
    ''' Removes the row of the loaded or current key without touching the editor fields.
    ''' </summary>
    Public Function Delete(Optional ByVal Basenr As Integer = 0) As Integer
        If Basenr <> 0 Then
            Get_Auspraegung(Basenr)
        End If
        cpMainConnectionProvider = conn
        conn.OpenConnection()
        MyBase.Delete()
        conn.CloseConnection(True)
        Neuer_Datensatz = False

    End Function

    ''' <summary>
    ''' Creates a new active record for the given Kommunikationnr with only a name set, and returns
    ''' its new key.
    ''' </summary>
    Public Function Add_New(ByVal Kommunikationnr As Integer, ByVal Bezeichnung As String) As Integer
        Dim lID As Long
        '1. dbkey ermitteln...

        Dim myKey As New clsMyKey_Tabelle
        myKey.cpMainConnectionProvider = conn
        lID = myKey.get_dbkey("KommunikationAuspraeggung")
        myKey.Dispose()
        Me.iKommunikationAuspraegungNr = lID
        Me.iKommunikationNr = Kommunikationnr
        Me.sBezeichnung = Bezeichnung
        Me.bAktiv = True
        Me.daErstellt_am = Now
        Me.daMutiert_am = Now
        Me.iMutierer = Mitarbeiternr
        cpMainConnectionProvider = conn
        conn.OpenConnection()

        Me.Insert()
        conn.CloseConnection(True)
        Neuer_Datensatz = True
        Add_New = lID
    End Function
    ''' <summary>
    ''' Returns the entries of a topic, ordered by the Orderby code passed to the procedure. The
    ''' result is only assigned after Fill succeeds, so on an exception the function returns
    ''' Nothing.
    ''' </summary>
    Public Function Get_Eintraege(ByVal Themanr As Integer, Optional ByVal Orderby As Integer = 1) As DataTable
        '- liefert die Einträge eines Themas
        '-> erstellt am, gesagt von
        Dim lDaten As New DataTable
        Dim lConnection As New SqlClient.SqlConnection
        Dim lDA As New SqlDataAdapter("", lConnection)
        lDaten.Rows.Clear()
        Dim MyCommand As New SqlClient.SqlCommand
        MyCommand.CommandText = "sp_get_entwicklungseintraege"
        MyCommand.Parameters.Add("@Themanr", SqlDbType.Int, 4)
        MyCommand.Parameters.Add("@Order", SqlDbType.Int, 4)
        MyCommand.Parameters(0).Value = Themanr
        MyCommand.Parameters(1).Value = Orderby


        MyCommand.CommandType = CommandType.StoredProcedure
        MyCommand.Connection = lConnection
        Try
            lConnection.ConnectionString = sConnectionString
            lConnection.Open()
            lDA.SelectCommand = MyCommand
            lDA.Fill(lDaten)
            Get_Eintraege = lDaten
        Catch ex As Exception

        Finally
            lConnection.Close()
            lDA.Dispose()
            MyCommand.Dispose()
        End Try

    End Function
    Public Function Get_Eintraege(ByRef Tree As TreeView, ByVal Themanr As Integer)
        '- liefert die Einträge eines Themas
        '-> erstellt am, gesagt von
        Dim lDaten As New DataTable
        Dim lConnection As New SqlClient.SqlConnection
        Dim lDA As New SqlDataAdapter("", lConnection)
        lDaten.Rows.Clear()
        Dim MyCommand As New SqlClient.SqlCommand
        MyCommand.CommandText = "sp_get_entwicklungseintraege"
        MyCommand.Parameters.Add("@Themanr", SqlDbType.Int, 4)
        MyCommand.Parameters(0).Value = Themanr


        MyCommand.CommandType = CommandType.StoredProcedure
        MyCommand.Connection = lConnection
        Dim lNode As TreeNode
        Dim lID As Integer
        Dim lValue As Date
        Try
            lConnection.ConnectionString = sConnectionString
            lConnection.Open()
            lDA.SelectCommand = MyCommand
            lDA.Fill(lDaten)
        Catch ex As Exception

        Finally
            lConnection.Close()
            lDA.Dispose()
            MyCommand.Dispose()
        End Try

        Tree.Nodes.Clear()
        ' -1 forces the first row to start a top-level node. For ids 5, 5, 7, the second 5 becomes
        ' a child of node 5 and 7 starts a new node.
        lID = -1
        For Each Zeile As DataRow In lDaten.Rows
            If lID <> Zeile("ThemaEntwicklungnr") Then
                lNode = New TreeNode
                lNode.Tag = Zeile("ThemaEntwicklungnr")
                lValue = Zeile("mutiert_am")
                ' The top-level node shows name/date/editor. Later rows of the same id appear as
                ' children showing "change time - editor".
                lNode.Text = Zeile("Bezeichnung") + "/" + lValue.ToShortDateString + "/" + Zeile("mutierer")
                Tree.Nodes.Add(lNode)
                lID = Zeile("ThemaEntwicklungnr")
            Else
                Dim sNode As New TreeNode
                sNode.Tag = Zeile("ThemaEntwicklungnr")
                sNode.Text = Zeile("mutiert_am") + " - " + Zeile("Mutierer")
                lNode.Nodes.Add(sNode)
            End If

        Next

    End Function

    ''' <summary>
    ''' Column 4 of the selected row is read as the document bytes, so it relies on the table's
    ''' column order. No row, a null cell or a file error all end in the Catch, which returns ""
    ''' instead of the file name.
    ''' </summary>
    Public Function Get_Dokument(ByVal Filename As String) As Object
        Dim lConnection As New SqlClient.SqlConnection
        Dim lDa As New SqlDataAdapter("Select * From KommunkationAuspraegung where KommunikationAuspraegungNr=@KommunikationAuspraegungNr", lConnection)
        lDa.SelectCommand.Parameters.AddWithValue("@KommunikationAuspraegungNr", Me.iKommunikationAuspraegungNr.Value)
        Dim lCmdB As New SqlCommandBuilder(lDa)
        Dim lDs As New DataSet

        Try

            lConnection.ConnectionString = sConnectionString
            lConnection.Open()
            lDa.Fill(lDs, "Dokument")
            Dim lRow As DataRow
            Dim i As Long
            lRow = lDs.Tables(0).Rows(0)
            Dim Buffer() As Byte
            Buffer = lRow(4)
            ' UBound is the last index, so an 11-element buffer writes 10 bytes.
            i = UBound(Buffer, 1)

            ' FileMode.Create overwrites an existing file of that name.
            Dim lFile As New IO.FileStream(Filename, IO.FileMode.Create, IO.FileAccess.Write)

            lFile.Write(Buffer, 0, i)
            lFile.Close()
            lFile = Nothing
        Catch ex As Exception
            Return ""
        Finally
            lConnection.Close()
            lConnection = Nothing
        End Try
        lCmdB = Nothing
        lDs = Nothing
        lDa = Nothing

        Return Filename

    End Function

    ''' <summary>
    ''' Returns False when the key has no row or the update throws, and True otherwise.
    ''' </summary>
    Public Function Save_Dokument(ByVal Filename As String)
        Dim lConnection As New SqlClient.SqlConnection
        Dim lDa As New SqlDataAdapter("select * from KommunkationAuspraegung where KommunikationAuspraegungNr=@KommunikationAuspraegungNr", lConnection)
        lDa.SelectCommand.Parameters.AddWithValue("@KommunikationAuspraegungNr", Me.iKommunikationAuspraegungNr.Value)
        ' The builder is never referenced again, but it supplies the UPDATE command that
        ' lDa.Update uses on the filled table.
        Dim lCmdB As New SqlCommandBuilder(lDa)
        Dim lDs As New DataSet
        ' The file is read completely before any database work. OpenOrCreate makes an empty file
        ' if the name does not exist.
        Dim lFile As New IO.FileStream(Filename, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
        ' VB array bounds are inclusive, so a 10-byte file gives an 11-element buffer whose last
        ' byte stays zero.
        Dim lbuffer(lFile.Length) As Byte
        lFile.Read(lbuffer, 0, lFile.Length)
        lFile.Close()
        'OpenFile of selectedfile
        Try
            lConnection.ConnectionString = sConnectionString
            lConnection.Open()
            lDa.Fill(lDs, "Dokument")
            If lDs.Tables(0).Rows.Count = 0 Then
                Return False
            End If
            Dim lRow As DataRow
            lRow = lDs.Tables(0).Rows(0)
            lRow(4) = lbuffer
            lDa.Update(lDs, "Dokument")
            ' The record in memory keeps the saved document, so a later Save_Data writes it again.
            Me.blobDokument = lbuffer

        Catch ex As Exception
            'Fehler bei Save
            Return False
        Finally
            lConnection.Close()
        End Try
        lFile = Nothing
        lCmdB = Nothing
        lDs = Nothing
        lDa = Nothing

        lConnection = Nothing
        Return True
    End Function
    Function save_zuteilung(ByRef cb As CheckedListBox)
        'wenn checked einfügen falls nicht vorhaden 
        'wenn ncicht checked löschen wenn vorhanden


        Dim lCommand As New SqlClient.SqlCommand
        ' Uses the inherited m_scoMainConnection rather than a new connection.
        lCommand.CommandText = "dbo.[sp_set_kommunikationauspraegung_zielgruppe]"

        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.Connection = m_scoMainConnection


        Try
            ' An open failure is swallowed here. The first ExecuteNonQuery below then throws, and
            ' the outer Finally still closes and disposes the command.
            lCommand.Connection.Open()

        Catch ex As Exception

        Finally


        End Try
        Try
            For i As Integer = 0 To cb.Items.Count - 1

                lCommand.Parameters.Add(New SqlClient.SqlParameter("@kommunikationauspraegungnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Me.iKommunikationAuspraegungNr))
                lCommand.Parameters.Add(New SqlClient.SqlParameter("@Zielgruppe", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, cb.GetItemText(cb.Items(i))))
                ' The Boolean checked state of each item goes into an Int parameter. The procedure
                ' decides per item whether to add or remove the link.
                lCommand.Parameters.Add(New SqlClient.SqlParameter("@checked", SqlDbType.Int, 4, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, cb.GetItemChecked(i)))
                lCommand.Parameters.Add(New SqlClient.SqlParameter("@mutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, Mitarbeiternr))
                lCommand.ExecuteNonQuery()
                ' The parameters are cleared after each call so the next item can add the same
                ' four names again.
                lCommand.Parameters.Clear()
            Next
        Finally
            lCommand.Connection.Close()
            lCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes a free-text value for any key, type and topic given. It is independent of this
    ''' instance's key, and it is the only method here that shows errors in a message box.
    ''' </summary>
    Public Function Save_freitext(ByVal keyvalue As Integer, ByVal text As String, ByVal TYPE As Integer, ByVal themanr As Integer)
        ' Text of 5000 characters is cut to 4095. Text of exactly 4096 characters is passed
        ' unchanged.
        If text.Length > 4096 Then
            text = text.Substring(0, 4095)
        End If
        Dim lConnection As New SqlClient.SqlConnection
        Dim MyCommand As New SqlClient.SqlCommand
        MyCommand.CommandText = "sp_update_freitext"
        MyCommand.Parameters.Add("@Keyvalue", SqlDbType.Int, 4)
        MyCommand.Parameters(0).Value = keyvalue

        MyCommand.Parameters.Add("@text", SqlDbType.VarChar, 4096)
        MyCommand.Parameters(1).Value = text
        MyCommand.Parameters.Add("@TYPE", SqlDbType.Int, 4)
        MyCommand.Parameters(2).Value = TYPE
        MyCommand.Parameters.Add("@Themanr", SqlDbType.Int, 4)
        MyCommand.Parameters(3).Value = themanr

        MyCommand.CommandType = CommandType.StoredProcedure
        MyCommand.Connection = lConnection
        Try
            lConnection.ConnectionString = sConnectionString
            lConnection.Open()
            MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            lConnection.Close()

            MyCommand.Dispose()
        End Try

    End Function
End Class
End Namespace

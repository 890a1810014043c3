Imports System.Data.SqlTypes
Imports KommAuspraegung.DB

''' <summary>
''' Data jobs D1-D6: the public calls of src/db as a host makes them, after it has set connection
''' string and employee number on the control.
''' </summary>
<Collection("db")>
Public Class DataTests
    ''' <summary>
    ''' The control is never shown. Setting its connection string and employee number is what the
    ''' data calls in this class depend on.
    ''' </summary>
    Private ReadOnly Host As New Kommunikationsauspraegung

    Public Sub New(ByVal db As SqlStandIn)
        Host.ConnectionString = db.ConnectionString
        Host.Mitarbeiternr = 1
    End Sub

    ''' <summary>
    ''' Reads the stored variant fresh through a new data object.
    ''' </summary>
    Private Shared Function Laden(ByVal nr As Integer) As KommunikationAuspraegung
        Laden = New KommunikationAuspraegung
        Laden.Get_Auspraegung(nr)
    End Function

    <Fact>
    Public Sub D1_Add_New_inserts_an_active_stamped_variant_under_the_next_key()
        ' In the seeded data the new key is above 1000. The next Add_New returns nr + 1, so keys
        ' are handed out one after another.
        Dim nr As Integer = New KommunikationAuspraegung().Add_New(1, "Plakat")
        Dim neu As KommunikationAuspraegung = Laden(nr)
        Assert.True(nr > 1000)
        Assert.Equal(nr + 1, New KommunikationAuspraegung().Add_New(1, "Flyer"))
        Assert.Equal(1, neu.iKommunikationNr.Value)
        Assert.Equal("Plakat", neu.sBezeichnung.Value)
        Assert.True(neu.bAktiv.Value)
        ' The mutator text comes from employee 1's name and short sign, the same text Get_Mutierer
        ' gives in D5.
        Assert.Equal("Muster Anna, TG1001", neu.MutiererText)
        Assert.True(Math.Abs((Now - neu.daMutiert_am.Value).TotalMinutes) < 5)
    End Sub

    <Fact>
    Public Sub D2_Create_Copy_inserts_the_base_values_under_a_new_number()
        ' Create_Copy(20) copies by number. Create_Copy() without an argument copies the variant
        ' already loaded.
        Dim mitBasis As Integer = New KommunikationAuspraegung().Create_Copy(20)
        Dim geladen As KommunikationAuspraegung = Laden(20)
        Dim ohneBasis As Integer = geladen.Create_Copy()
        ' Both copies must match variant 20, and 20 itself must stay unchanged, each with exactly
        ' one row.
        For Each nr As Integer In {mitBasis, ohneBasis, 20}
            Dim kopie As KommunikationAuspraegung = Laden(nr)
            Assert.Equal(1, kopie.daten.Rows.Count)
            Assert.Equal(1, kopie.iKommunikationNr.Value)
            Assert.Equal("Basis", kopie.sBezeichnung.Value)
            Assert.Equal("Beschreibung der Basis", kopie.sBeschreibung.Value)
        Next
        Assert.NotEqual(mitBasis, ohneBasis)
        Assert.DoesNotContain(20, {mitBasis, ohneBasis})
    End Sub

    <Fact>
    Public Sub D3_Delete_removes_the_row()
        Dim nr As Integer = New KommunikationAuspraegung().Add_New(1, "Weg damit")
        Dim v As New KommunikationAuspraegung
        ' Unlike the control's Delete in C6, this call removes the row, so SelectOne finds none.
        v.Delete(nr)
        Dim zeile As New clsKommunkationAuspraegung
        zeile.iKommunikationAuspraegungNr = nr
        Assert.Equal(0, zeile.SelectOne().Rows.Count)
    End Sub

    <Fact>
    Public Sub D4_Get_Eintraege_as_table_and_as_tree()
        Dim v As New KommunikationAuspraegung
        ' With one argument the entries come ascending by ThemaEntwicklungnr; passing 2 reverses
        ' the order to 2, 1, 1.
        Dim aufsteigend As DataTable = v.Get_Eintraege(50)
        Assert.Equal({1, 1, 2}, aufsteigend.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ThemaEntwicklungnr"))))
        Assert.Equal({2, 1, 1}, v.Get_Eintraege(50, 2).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ThemaEntwicklungnr"))))

        Dim tree As New TreeView
        ' The three entries of theme 50 yield two top nodes. The first is labelled
        ' "Idee/date/sign" and holds one child ending in " - TG1001"; the second holds none.
        v.Get_Eintraege(tree, 50)
        Assert.Equal(2, tree.Nodes.Count)
        Assert.Equal("Idee/" & #1/1/2026#.ToShortDateString & "/TG1001", tree.Nodes(0).Text)
        Assert.Equal(1, tree.Nodes(0).Nodes.Count)
        Assert.EndsWith(" - TG1001", tree.Nodes(0).Nodes(0).Text)
        Assert.Equal(0, tree.Nodes(1).Nodes.Count)
    End Sub

    <Fact>
    Public Sub D5_Get_Mutierer_names_the_employee_or_gives_the_number_in_braces()
        Dim v As New KommunikationAuspraegung
        Assert.Equal("Muster Anna, TG1001", v.Get_Mutierer(1))
        ' An employee number with no match comes back as the number in braces, here "{42}".
        Assert.Equal("{42}", v.Get_Mutierer(42))
    End Sub

    <Fact>
    Public Sub D6_Kommunikation_round_trip_on_its_own_connection()
        Dim k As New clsKommunikation
        ' Key 600 lies outside the seeded rows, so the insert cannot collide.
        k.iKommunikationNr = 600 : k.iThemaNr = 61 : k.sBezeichnung = "Neu" : k.bAktiv = True
        k.daErstellt_am = #1/2/2026# : k.iMutierer = 1
        Assert.True(k.Insert())
        k.sBezeichnung = "Geändert"
        Assert.True(k.Update())
        Dim gelesen As New clsKommunikation
        gelesen.iKommunikationNr = 600
        Assert.Equal(1, gelesen.SelectOne().Rows.Count)
        Assert.Equal("Geändert", gelesen.sBezeichnung.Value)
        Assert.Equal(61, gelesen.iThemaNr.Value)
        Assert.Equal(#1/2/2026#, gelesen.daErstellt_am.Value)
        ' At least the seeded row and the new one are present.
        Assert.True(gelesen.SelectAll().Rows.Count >= 2)
        Assert.True(k.Delete())
        ' After Delete, SelectOne on the same key returns an empty table.
        Assert.Equal(0, gelesen.SelectOne().Rows.Count)
    End Sub

    <Fact>
    Public Sub D6_Zielgruppe_round_trip_on_a_providers_connection()
        Dim provider As New clsConnectionProvider
        provider.sConnectionString = Host.ConnectionString
        Dim z As New clsZielgruppe
        z.cpMainConnectionProvider = provider
        ' The provider's connection is opened around the write calls and closed with
        ' CloseConnection(True) afterwards.
        provider.OpenConnection()
        ' SqlString.Null must be stored as a database null and read back as IsNull.
        z.iZielgruppeNr = 600 : z.sBezeichnung = "Lernende" : z.sBeschreibung = SqlString.Null : z.bAktiv = False
        Assert.True(z.Insert())
        z.bAktiv = True
        ' Still open, as after a call that failed before CloseConnection: opening again works.
        provider.OpenConnection()
        Assert.True(z.Update())
        provider.CloseConnection(True)
        Dim gelesen As New clsZielgruppe
        gelesen.cpMainConnectionProvider = provider
        gelesen.iZielgruppeNr = 600
        ' The reads on the closed provider still return the stored values.
        gelesen.SelectOne()
        Assert.Equal("Lernende", gelesen.sBezeichnung.Value)
        Assert.True(gelesen.sBeschreibung.IsNull)
        Assert.True(gelesen.bAktiv.Value)
        Assert.Contains(gelesen.SelectAll().Rows.Cast(Of DataRow), Function(r) r("Bezeichnung").Equals("Lernende"))
        provider.OpenConnection()
        Assert.True(z.Delete())
        provider.CloseConnection(True)
        Assert.Equal(0, gelesen.SelectOne().Rows.Count)
    End Sub

    <Fact>
    Public Sub D6_Zuteilung_and_Auspraegung_round_trips()
        Dim link As New clsKommunikationAuspraegung_Zielgruppe
        ' The link row 600 ties variant 20 to group 7, then is moved to group 8.
        link.iKommAuspraegungZielgruppeNr = 600 : link.iKommunikationauspraegungnr = 20 : link.iZielgruppenr = 7
        Assert.True(link.Insert())
        link.iZielgruppenr = 8
        Assert.True(link.Update())
        Dim gelesen As New clsKommunikationAuspraegung_Zielgruppe
        gelesen.iKommAuspraegungZielgruppeNr = 600
        gelesen.SelectOne()
        Assert.Equal(8, gelesen.iZielgruppenr.Value)
        Assert.True(gelesen.SelectAll().Rows.Count >= 1)
        Assert.True(link.Delete())
        Assert.Equal(0, gelesen.SelectOne().Rows.Count)

        Dim v As New clsKommunkationAuspraegung
        v.iKommunikationAuspraegungNr = 601 : v.sBezeichnung = "Mit Dokument"
        ' The blob includes the bytes 0 and 255 and must round-trip exactly. The 9000-character
        ' text must come back in full.
        v.blobDokument = New Byte() {1, 2, 3, 0, 255} : v.sRTFText = New String("x"c, 9000)
        Assert.True(v.Insert())
        Dim w As New clsKommunkationAuspraegung
        w.iKommunikationAuspraegungNr = 601
        w.SelectOne()
        Assert.Equal(New Byte() {1, 2, 3, 0, 255}, w.blobDokument.Value)
        Assert.Equal(9000, w.sRTFText.Value.Length)
        Assert.True(w.SelectAll().Rows.Count >= 2)
        w.sBeschreibung = "beschrieben"
        Assert.True(w.Update())
        Assert.True(w.Delete())
    End Sub

    <Fact>
    Public Sub D6_a_failure_comes_back_wrapped_with_class_and_method()
        Dim doppelt As New clsKommunikation
        ' Key 1 already exists, so Insert fails on the database. The SqlException is wrapped in an
        ' exception whose message names the class and the method.
        doppelt.iKommunikationNr = 1
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() doppelt.Insert())
        Assert.Equal("clsKommunikation::Insert::Error occured.", ex.Message)
        Assert.IsType(Of SqlClient.SqlException)(ex.InnerException)
    End Sub
End Class

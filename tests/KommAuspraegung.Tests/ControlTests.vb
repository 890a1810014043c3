Imports KommAuspraegung.DB

''' <summary>
''' Control jobs C1-C7: the control placed in a form and set up as the example host does, then
''' used through its buttons and public members.
''' </summary>
<Collection("db")>
Public Class ControlTests
    Implements IDisposable

    ''' <summary>
    ''' The shared fixture of the "db" collection; every control opened here and the direct SQL
    ''' check in C3 take their connection string from it.
    ''' </summary>
    Private ReadOnly Db As SqlStandIn
    ''' <summary>
    ''' One form serves all tests of this instance. Oeffnen clears it before adding a control, so
    ''' only the newest control is hosted at any time.
    ''' </summary>
    Private ReadOnly Fenster As New Form
    ''' <summary>
    ''' The folder is handed to each control as TempFilePath. C1 and C3 also write their export
    ''' files here.
    ''' </summary>
    Private ReadOnly TempPath As String = Path.Combine(Path.GetTempPath(), "KommAuspraegung_tests")

    ''' <summary>
    ''' The folder is created and the form shown before any test runs, so every control placed later
    ''' sits in a visible form.
    ''' </summary>
    Public Sub New(ByVal db As SqlStandIn)
        Me.Db = db
        Directory.CreateDirectory(TempPath)
        Fenster.Show()
    End Sub

    ''' <summary>
    ''' Disposing the form also disposes the control it still holds.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Fenster.Dispose()
    End Sub

    ''' <summary>
    ''' The host settings go in first. The variant number is set last, and C1 checks that this step
    ''' fills description, groups and editor.
    ''' </summary>
    Private Function Oeffnen(ByVal nr As Integer) As Kommunikationsauspraegung
        Dim ctl As New Kommunikationsauspraegung
        ctl.Dock = DockStyle.Fill
        Fenster.Controls.Clear()
        Fenster.Controls.Add(ctl)
        ctl.ConnectionString = Db.ConnectionString
        ctl.Mitarbeiternr = 1
        ctl.TempFilePath = TempPath
        ctl.Doktype = 3
        ctl.Kommunkationnr = 1
        ctl.KommunikationAuspraegungnr = nr
        Return ctl
    End Function

    ''' <summary>
    ''' Find searches all nested children and takes the first match. A missing name throws on the
    ''' empty array; a wrong type fails in CType.
    ''' </summary>
    Private Shared Function Teil(Of T As Control)(ByVal ctl As Control, ByVal name As String) As T
        Return CType(ctl.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' The button is looked up by its item name in the named ToolStrip. PerformClick runs its Click
    ''' handler before Klicken returns.
    ''' </summary>
    Private Shared Sub Klicken(ByVal ctl As Control, ByVal leiste As String, ByVal knopf As String)
        Teil(Of ToolStrip)(ctl, leiste).Items(knopf).PerformClick()
    End Sub

    ''' <summary>
    ''' The stored state is read through a new data object, independent of the control that saved
    ''' it.
    ''' </summary>
    Private Shared Function Gespeichert(ByVal nr As Integer) As KommunikationAuspraegung
        Gespeichert = New KommunikationAuspraegung
        Gespeichert.Get_Auspraegung(nr)
    End Function

    ''' <summary>
    ''' The mutator must be employee 1, as set in Oeffnen. The stamp may be up to 5 minutes before
    ''' or after Now, since Abs ignores the sign.
    ''' </summary>
    Private Shared Sub Frisch(ByVal v As KommunikationAuspraegung)
        Assert.Equal(1, v.iMutierer.Value)
        Assert.True(Math.Abs((Now - v.daMutiert_am.Value).TotalMinutes) < 5)
    End Sub

    <Fact>
    Public Sub C1_setting_the_variant_shows_description_groups_document_and_panel()
        ' This first control only puts the connection and employee settings in place before the
        ' row is changed directly.
        Oeffnen(30)
        Dim zeile As New clsKommunkationAuspraegung
        zeile.iKommunikationAuspraegungNr = 30
        zeile.SelectOne()
        ' The stored RTF ends in one 0 byte. The export check below expects the file without it.
        zeile.blobDokument = Text.Encoding.ASCII.GetBytes("{\rtf1\ansi Gespeicherter Text\par}" & ChrW(0))
        zeile.Update()

        ' The second control loads the row as just updated; Controls.Clear has removed the first
        ' one.
        Dim ctl As Kommunikationsauspraegung = Oeffnen(30)
        Assert.Equal("Beschreibung 30", Teil(Of TextBox)(ctl, "txtBeschreibung").Text)
        Dim gruppen As CheckedListBox = Teil(Of CheckedListBox)(ctl, "chklistboxZielgruppe")
        Assert.Equal({"Mitarbeitende", "Geschäftskunden"}, gruppen.Items.Cast(Of Object).Select(Function(o) o.ToString()))
        ' Only index 0, "Mitarbeitende", is linked to variant 30.
        Assert.Equal({0}, gruppen.CheckedIndices.Cast(Of Integer))
        Assert.Contains("Gespeicherter Text", Teil(Of RichTextBox)(ctl, "rtbText").Text)
        ' Loading the stored document into the editor does not count as an edit.
        Assert.False(ctl.Kommunikationstext_Changed)
        Dim panel As ThemenDokumente.Dokumente = Teil(Of ThemenDokumente.Dokumente)(ctl, "Dokumente1")
        Assert.Equal(Db.ConnectionString, panel.ConnectionString)
        Assert.Equal(3, panel.Doktype)
        ' The panel's ThemaNr is the variant number 30, not the communication number 1.
        Assert.Equal(30, panel.ThemaNr)
        Assert.Equal(1, panel.Mitarbeiternr)
        Assert.Equal(TempPath, panel.TempFilePath)

        ' Written into an existing, longer file, the document stands alone in it.
        Dim datei As String = Path.Combine(TempPath, "export.rtf")
        File.WriteAllText(datei, New String("x"c, 200))
        Gespeichert(30).Get_Dokument(datei)
        Assert.Equal("{\rtf1\ansi Gespeicherter Text\par}", File.ReadAllText(datei))
    End Sub

    <Fact>
    Public Sub C2_save_button_stores_description_and_group_links()
        Dim ctl As Kommunikationsauspraegung = Oeffnen(31)
        Teil(Of TextBox)(ctl, "txtBeschreibung").Text = "Neu beschrieben"
        Dim gruppen As CheckedListBox = Teil(Of CheckedListBox)(ctl, "chklistboxZielgruppe")
        ' Unchecking index 0 and checking index 1 must leave exactly one link, to Zielgruppenr 2.
        gruppen.SetItemChecked(0, False)
        gruppen.SetItemChecked(1, True)
        ' ToolStripButton1 is the toolbar save for description and groups.
        Klicken(ctl, "ToolStrip1", "ToolStripButton1")

        Dim v As KommunikationAuspraegung = Gespeichert(31)
        Assert.Equal("Neu beschrieben", v.sBeschreibung.Value)
        Frisch(v)
        Assert.Equal({2}, v.KommunikationAuspraegung_Zielgruppen.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Zielgruppenr"))))
    End Sub

    <Fact>
    Public Sub C3_editor_save_stores_document_and_free_text_and_survives_Save_Data()
        Dim ctl As Kommunikationsauspraegung = Oeffnen(32)
        ' Setting Text on the editor is enough to raise the changed flag.
        Teil(Of RichTextBox)(ctl, "rtbText").Text = "Neuer Text für Variante 32"
        Assert.True(ctl.Kommunikationstext_Changed)
        ' The editor's own save stores the document and writes a Freitext row; afterwards the flag
        ' is cleared.
        Klicken(ctl, "tsFile", "tsbtnSave")
        Assert.False(ctl.Kommunikationstext_Changed)

        Using verbindung As New SqlClient.SqlConnection(Db.ConnectionString)
            verbindung.Open()
            Dim abfrage As New SqlClient.SqlCommand("SELECT Text, ThemaNr FROM Freitext WHERE Keyvalue = 32 AND Typ = 2", verbindung)
            Using leser As SqlClient.SqlDataReader = abfrage.ExecuteReader()
                Assert.True(leser.Read())
                ' StartsWith allows the stored text to carry more after the typed words.
                Assert.StartsWith("Neuer Text für Variante 32", leser.GetString(0))
                Assert.Equal(10, leser.GetInt32(1))
            End Using
        End Using

        ' A later Save_Data must not overwrite the saved document: a freshly opened control still
        ' shows the text.
        ctl.Save_Data()
        Assert.Contains("Neuer Text für Variante 32", Teil(Of RichTextBox)(Oeffnen(32), "rtbText").Text)

        ' A save that fails leaves the file to be saved as it is.
        Dim datei As String = Path.Combine(TempPath, "dokument.rtf")
        File.WriteAllText(datei, "{\rtf1 Nicht gespeichert}")
        Dim v As KommunikationAuspraegung = Gespeichert(32)
        ' Port 1 on the local host refuses the connection, so Save_Dokument returns False. The
        ' data object picks up the connection string set on the control. Finally restores it so
        ' later tests still reach the database.
        ctl.ConnectionString = "data source=127.0.0.1,1;initial catalog=ThemenManagement;user id=sa;password=test"
        Try
            Assert.False(v.Save_Dokument(datei))
        Finally
            ctl.ConnectionString = Db.ConnectionString
        End Try
        Assert.Equal("{\rtf1 Nicht gespeichert}", File.ReadAllText(datei))
    End Sub

    <Fact>
    Public Sub C4_changed_flag_follows_edit_discard_and_host_save()
        Dim ctl As Kommunikationsauspraegung = Oeffnen(33)
        Dim editor As RichTextBox = Teil(Of RichTextBox)(ctl, "rtbText")
        Assert.False(ctl.Kommunikationstext_Changed)
        editor.Text = "verworfen"
        Assert.True(ctl.Kommunikationstext_Changed)
        ' Discard_Changes clears the flag without any save.
        ctl.Discard_Changes()
        Assert.False(ctl.Kommunikationstext_Changed)
        editor.Text = "behalten"
        ' The toolbar save stores description and groups only: the rich text stays unsaved.
        Klicken(ctl, "ToolStrip1", "ToolStripButton1")
        Assert.True(ctl.Kommunikationstext_Changed)
        ' Save_rtfdata is the host's way to store the editor text and clear the flag.
        ctl.Save_rtfdata()
        Assert.False(ctl.Kommunikationstext_Changed)
        Assert.Contains("behalten", Teil(Of RichTextBox)(Oeffnen(33), "rtbText").Text)
    End Sub

    ''' <summary>Answers the next InputBox with the given text, or cancels it for Nothing.</summary>
    Private Shared Sub InputBoxBeantworten(ByVal antwort As String)
        ' The timer ticks every 100 ms while the modal InputBox runs its message loop. It must
        ' therefore be started before Change_Description is called.
        Dim uhr As New Timer
        uhr.Interval = 100
        AddHandler uhr.Tick, Sub()
                                 Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "Neue Bezeichnung")
                                 ' Ticks before the box titled "Neue Bezeichnung" appears do
                                 ' nothing.
                                 If box Is Nothing Then Exit Sub
                                 ' The timer stops before answering, so each call answers exactly
                                 ' one box.
                                 uhr.Stop()
                                 If antwort Is Nothing Then
                                     box.CancelButton.PerformClick()
                                 Else
                                     box.Controls.OfType(Of TextBox).First().Text = antwort
                                     box.AcceptButton.PerformClick()
                                 End If
                             End Sub
        uhr.Start()
    End Sub

    <Fact>
    Public Sub C5_Change_Description_saves_a_new_name_and_ignores_cancel_and_empty()
        Dim ctl As Kommunikationsauspraegung = Oeffnen(34)
        InputBoxBeantworten("Umbenannt")
        ' A confirmed name is returned and stored at once.
        Assert.Equal("Umbenannt", ctl.Change_Description())
        Assert.Equal("Umbenannt", Gespeichert(34).sBezeichnung.Value)
        InputBoxBeantworten(Nothing)
        ' Cancel and an empty answer both return "" and leave the stored name "Umbenannt" in
        ' place.
        Assert.Equal("", ctl.Change_Description())
        InputBoxBeantworten("")
        Assert.Equal("", ctl.Change_Description())
        Assert.Equal("Umbenannt", Gespeichert(34).sBezeichnung.Value)
    End Sub

    <Fact>
    Public Sub C6_Delete_deactivates_the_variant()
        ' The control's Delete keeps the row: one row remains, inactive and stamped by employee 1.
        Oeffnen(35).Delete()
        Dim v As KommunikationAuspraegung = Gespeichert(35)
        Assert.Equal(1, v.daten.Rows.Count)
        Assert.False(v.bAktiv.Value)
        Frisch(v)
    End Sub

    <Fact>
    Public Sub C7_toolbar_button_opens_the_overview_of_the_communication()
        ' The button opens frmAuspraegungstexte; Single fails unless exactly one such form is
        ' open. Closing it keeps later tests from finding it.
        Klicken(Oeffnen(30), "ToolStrip1", "tsbtnEintragAlles")
        Dim uebersicht As frmAuspraegungstexte = Application.OpenForms.OfType(Of frmAuspraegungstexte).Single()
        Assert.True(uebersicht.Visible)
        uebersicht.Close()
    End Sub
End Class

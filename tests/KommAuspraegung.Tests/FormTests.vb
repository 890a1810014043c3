''' <summary>
''' Form jobs F1-F4: frmAuspraegungstexte opened as the control opens it (New with the
''' communication's number, then Show), after a host has set connection, employee and temp folder
''' on a Kommunikationsauspraegung control; its toolbar buttons clicked, and the modal dialogs they
''' open answered from a timer as a user would answer them.
''' </summary>
<Collection("db")>
Public Class FormTests
    Private ReadOnly Host As New Kommunikationsauspraegung

    Public Sub New(ByVal db As SqlStandIn)
        Dim temp As String = Path.Combine(Path.GetTempPath(), "KommAuspraegung_formtests")
        Directory.CreateDirectory(temp)
        Host.ConnectionString = db.ConnectionString
        Host.Mitarbeiternr = 1
        Host.TempFilePath = temp
    End Sub

    ' A text of many short numbered lines, longer than one printed page.
    Private Shared ReadOnly LangerText As String =
        String.Join(vbLf, Enumerable.Range(1, 200).Select(Function(i) "Zeile " & i))

    Private Shared Function Oeffnen(ByVal kommunikationnr As Integer) As frmAuspraegungstexte
        Dim form As New frmAuspraegungstexte(kommunikationnr)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Private Shared Function Textfeld(ByVal form As Form) As RichTextBox
        Return CType(form.Controls.Find("rtbdoc1", True).Single(), RichTextBox)
    End Function

    Private Shared Iterator Function Alle(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each kind As Control In Alle(c)
                Yield kind
            Next
        Next
    End Function

    ''' <summary>
    ''' Clicks the toolbar button of the form. While the modal dialog it opens is shown, a timer
    ''' hands every other open form to antwort until antwort returns True; a dialog still open
    ''' after 20 s is closed, so that a test fails instead of hanging.
    ''' </summary>
    Private Shared Sub Klicken(ByVal form As Form, ByVal knopf As String, Optional ByVal antwort As Func(Of Form, Boolean) = Nothing)
        Dim item As ToolStripItem = Alle(form).OfType(Of ToolStrip)().SelectMany(Function(t) t.Items.Find(knopf, False)).Single()
        Dim ende As Date = Now.AddSeconds(20)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each offen As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot form).ToList()
                        If Now > ende Then
                            offen.Close()
                        ElseIf antwort(offen) Then
                            timer.Stop()
                            Exit For
                        End If
                    Next
                End Sub
            If antwort IsNot Nothing Then timer.Start()
            item.PerformClick()
        End Using
    End Sub

    ''' <summary>Types the file name into the save dialog and presses Save.</summary>
    Private Shared Function SpeichernUnter(ByVal dialog As Form, ByVal datei As String) As Boolean
        If dialog.Text <> "RTE - Save File" Then Return False
        Alle(dialog).OfType(Of ComboBox)().Single(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = datei
        dialog.AcceptButton.PerformClick()
        Return True
    End Function

    ''' <summary>
    ''' Stores a variant as the control does: its RTF document with one trailing 0 byte, or none.
    ''' </summary>
    Private Shared Sub Variante(ByVal nr As Integer, ByVal kommunikationnr As Integer, ByVal inhalt As String)
        Dim v As New DB.clsKommunkationAuspraegung
        v.iKommunikationAuspraegungNr = nr : v.iKommunikationNr = kommunikationnr
        v.sBezeichnung = "Variante " & nr : v.bAktiv = True
        If inhalt IsNot Nothing Then
            v.blobDokument = System.Text.Encoding.Default.GetBytes(New RichTextBox With {.Text = inhalt}.Rtf).Concat({CByte(0)}).ToArray()
        End If
        v.Insert()
    End Sub

    Private Shared Function Vorlage(ByVal name As String) As String
        Return New RichTextBox With {.Rtf = File.ReadAllText(Path.Combine(SqlStandIn.Root, "src", "vorlagen", name))}.Text
    End Function

    <Fact>
    Public Sub F1_Merge_appends_each_document_and_a_separator_to_the_template()
        Variante(701, 700, "Erster Text")
        Variante(702, 700, Nothing)
        Variante(703, 700, "Zweiter Text")
        Variante(711, 710, Nothing)
        Dim trenner As String = Vorlage("delimitter.rtf").Trim()

        Dim form As frmAuspraegungstexte = Oeffnen(700)
        Dim zeilen As String() = Textfeld(form).Text.Split(ChrW(10)).Where(Function(z) z <> "").ToArray()
        form.Close()
        Assert.Equal({"Erster Text", trenner, "Zweiter Text", trenner}, zeilen)

        form = Oeffnen(710)
        Assert.Equal(Vorlage("empty.rtf"), Textfeld(form).Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub F2_Save_as_rtf_keeps_rich_text_and_txt_plain_text()
        Dim ordner As String = Path.Combine(Path.GetTempPath(), "FormTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ordner)
        Dim form As frmAuspraegungstexte = Oeffnen(710)
        Textfeld(form).Text = "Erste Zeile" & vbLf & "Zweite Zeile"

        Klicken(form, "tsbtnSaveAs", Function(d) SpeichernUnter(d, Path.Combine(ordner, "texte.rtf")))
        Klicken(form, "tsbtnSaveAs", Function(d) SpeichernUnter(d, Path.Combine(ordner, "texte.txt")))
        ' Cancel saves nothing, not even to the file name of the last save.
        Textfeld(form).Text = "Verworfen"
        Klicken(form, "tsbtnSaveAs",
            Function(d)
                If d.Text <> "RTE - Save File" Then Return False
                d.CancelButton.PerformClick()
                Return True
            End Function)
        form.Close()

        Dim rtf As String = File.ReadAllText(Path.Combine(ordner, "texte.rtf"))
        Assert.StartsWith("{\rtf", rtf)
        Assert.Equal("Erste Zeile" & vbLf & "Zweite Zeile", New RichTextBox With {.Rtf = rtf}.Text.TrimEnd(ChrW(10)))
        Assert.Equal("Erste Zeile" & vbLf & "Zweite Zeile", File.ReadAllText(Path.Combine(ordner, "texte.txt")))
        Directory.Delete(ordner, True)
    End Sub

    <Fact>
    Public Sub F3_Page_setup_preview_and_print_go_through_all_pages()
        Dim pdfOrdner As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim vorher As String() = If(Directory.Exists(pdfOrdner), Directory.GetFiles(pdfOrdner, "*.pdf"), New String() {})
        Dim form As frmAuspraegungstexte = Oeffnen(710)
        Textfeld(form).Text = LangerText

        ' Page setup: landscape, then OK.
        Klicken(form, "tsbtnPageSetup",
            Function(d)
                If d.Text <> "Page Setup" Then Return False
                Alle(d).OfType(Of RadioButton)().Single(Function(r) r.Name = "radio_landscape").Checked = True
                d.AcceptButton.PerformClick()
                Return True
            End Function)

        ' Preview: once the pages are made, StartPage is capped at the last page.
        Dim seiten As Integer = 0
        Dim quer As Boolean = False
        Klicken(form, "tsbtnPreview",
            Function(d)
                If Not TypeOf d Is PrintPreviewDialog Then Return False
                Dim vorschau As PrintPreviewControl = CType(d, PrintPreviewDialog).PrintPreviewControl
                vorschau.StartPage = 1000
                If vorschau.StartPage = 1000 Then Return False
                seiten = vorschau.StartPage + 1
                quer = vorschau.Document.DefaultPageSettings.Landscape
                d.Close()
                Return True
            End Function)

        ' Print to the default printer, the PDF printer.
        Klicken(form, "tsbtnprint",
            Function(d)
                If d.Text <> "Print" Then Return False
                d.AcceptButton.PerformClick()
                Return True
            End Function)
        form.Close()

        Assert.True(quer)
        Assert.True(seiten > 1, "preview pages: " & seiten)
        ' cups-pdf writes the PDF a moment after the job; it is complete once it ends with %%EOF.
        Dim pdf As String = Nothing
        Dim inhalt As String = ""
        Dim ende As Date = Now.AddSeconds(20)
        Do Until inhalt.TrimEnd().EndsWith("%%EOF") OrElse Now > ende
            Threading.Thread.Sleep(500)
            If Directory.Exists(pdfOrdner) Then pdf = Directory.GetFiles(pdfOrdner, "*.pdf").Except(vorher).FirstOrDefault()
            If pdf IsNot Nothing Then inhalt = File.ReadAllText(pdf, System.Text.Encoding.GetEncoding(28591))
        Loop
        Assert.True(pdf IsNot Nothing, "no new PDF in " & pdfOrdner)
        File.Delete(pdf)
        Assert.Equal(seiten, System.Text.RegularExpressions.Regex.Matches(inhalt, "/Type\s*/Page(?![a-zA-Z])").Count)
    End Sub

    <Fact>
    Public Sub F4_Quit_closes_the_form()
        Dim form As frmAuspraegungstexte = Oeffnen(710)
        Klicken(form, "TSBtnQuit")
        Assert.True(form.IsDisposed)
        Assert.DoesNotContain(form, Application.OpenForms.Cast(Of Form)())
    End Sub
End Class

' On load, the form fetches the variant rows of one communication number from a stored procedure.
' For each row it writes the stored bytes to a randomly named temporary RTF file, reads it back,
' and appends it plus a separator document to an empty template with SautinSoft's HtmlToRtf merge,
' deleting the temporary file each time. The merged RTF is then shown in rtbdoc1. Saving writes
' rich text for .rtf names and plain text otherwise. Page setup, preview and print all share
' PrintDocument1, whose BeginPrint resets checkPrint so PrintPage can resume from the last printed
' character on each page.
Imports System.Data.SqlClient

''' <summary>
''' Gathers every variant document of one communication into a single viewer and offers save,
''' page setup, preview and print for the merged text.
''' </summary>
Public Class frmAuspraegungstexte
    Dim kommunikationnr As Integer = 0
    ''' <summary>
    ''' Holds only the current temporary file; every loop pass overwrites it after the previous file
    ''' is deleted.
    ''' </summary>
    Dim rtffilename As String = ""
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The communication number selects the variants to merge; the parameterless constructor
    ''' leaves it at 0.
    ''' </summary>
    Public Sub New(kommunikationnr As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.kommunikationnr = kommunikationnr
    End Sub
    Private Sub frmAuspraegungstexte_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Me.PnlAll.Visible = True
        Me.PnlAll.Dock = DockStyle.Fill

        Dim dt As New DataTable

        ' Get_Auspraegungen swallows query errors, so a failed query yields an empty table and
        ' only the template is shown.
        dt = Get_Auspraegungen(kommunikationnr)
        Dim htmlrtf As New SautinSoft.HtmlToRtf
        Dim text2 As String = ""
        Dim doctext As String = ReadFromFile(Application.StartupPath + "\vorlagen\empty.rtf")
        Dim delimitter As String = ReadFromFile(Application.StartupPath + "\vorlagen\delimitter.rtf")
        For Each row As DataRow In dt.Rows

            ' A random name per row keeps successive variants from overwriting each other in
            ' TmpFilepath.
            rtffilename = Globals.TmpFilepath & "\" & "RTF_" & System.IO.Path.GetRandomFileName() & ".rtf"
            ' The returned name is ignored; if the document cannot be written, ReadFromFile finds
            ' no file and returns "".
            Get_Dokument(rtffilename, row("Kommunikationauspraegungnr"))

            text2 = ReadFromFile(rtffilename)

            doctext = htmlrtf.MergeRtfString(doctext, text2)
            ' Merging the delimiter after each variant means every variant, including the last, is
            ' followed by a separator.
            doctext = htmlrtf.MergeRtfString(doctext, delimitter)
            ' File.Delete does not throw when the file is missing, so a failed Get_Dokument does
            ' not stop the loop.
            System.IO.File.Delete(rtffilename)

        Next
        rtbdoc1.Rtf = doctext

    End Sub
    ''' <summary>
    ''' Turns each byte into the character with the same code via ChrW, so byte 0xE9 becomes U+00E9;
    ''' no encoding is detected. An empty file reads 0 bytes and gives "", and any exception, such
    ''' as a missing file, also gives "".
    ''' </summary>
    Public Function ReadFromFile(ByVal fileName As String) As String
        Dim strReturnText As String = ""

        Try
            Dim fsReadFile As New System.IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' VB array bounds are upper bounds, so Length - 1 gives exactly Length elements.
            Dim Inhalt As Byte() = New Byte(fsReadFile.Length - 1) {}
            If fsReadFile.Read(Inhalt, 0, fsReadFile.Length) > 0 Then
                Dim Zeichen As Char() = New Char(fsReadFile.Length - 1) {}
                For i As Integer = 0 To fsReadFile.Length - 1
                    Zeichen(i) = ChrW(Inhalt(i))
                Next
                strReturnText = New String(Zeichen)
            End If
            fsReadFile.Close()
            Return strReturnText
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Exceptions are caught and discarded, so callers get an empty or partly filled table instead
    ''' of an error. Load reads the column Kommunikationauspraegungnr from the rows returned.
    ''' </summary>
    Function Get_Auspraegungen(Kommunikationnr As Integer) As DataTable
        Dim dtRet As New DataTable
        Dim conn As New SqlClient.SqlConnection
        Dim da As New SqlClient.SqlDataAdapter("", conn)
        dtRet.Rows.Clear()
        Dim sp As New SqlCommand()
        sp.CommandText = "sp_get_Kommunikationauspraegung_mit_dokumenten"
        sp.Parameters.Add("@Kommunikationnr", SqlDbType.Int, 4)
        sp.Parameters(0).Value = Kommunikationnr
        sp.CommandType = CommandType.StoredProcedure
        sp.Connection = conn
        Try
            conn.ConnectionString = sConnectionString
            conn.Open()
            da.SelectCommand = sp
            da.Fill(dtRet)
        Catch ex As Exception

        Finally
            conn.Close()
            da.Dispose()
            sp.Dispose()
        End Try
        Return dtRet
    End Function
    ''' <summary>
    ''' Returns Filename on success, "" when the row or its bytes cannot be read, and, having no
    ''' declared type, Nothing after the outer catch shows the error.
    ''' </summary>
    Public Function Get_Dokument(ByVal Filename As String, ByVal nr As Integer)
        Try
            Dim conn As New SqlClient.SqlConnection
            Dim dat_adp As New SqlClient.SqlDataAdapter("Select * From KommunkationAuspraegung where KommunikationAuspraegungNr=@nr", conn)
            dat_adp.SelectCommand.Parameters.AddWithValue("@nr", nr)
            Dim dat_cmbl As New SqlClient.SqlCommandBuilder(dat_adp)
            Dim datenset As New DataSet
            Try
                conn.ConnectionString = sConnectionString
                conn.Open()
                dat_adp.Fill(datenset, "Dokument")
                Dim Datensatz As DataRow
                ' Rows(0) throws when no row matches; the inner catch then returns "".
                Datensatz = datenset.Tables(0).Rows(0)
                Dim FileData() As Byte
                ' Column index 4 is taken by position, so the document bytes depend on the column
                ' order of the table; a DBNull value fails the cast and also returns "".
                FileData = CType(Datensatz(4), Byte())
                ' UBound + 1 equals the array length, so the whole document is written.
                Dim byteCount As Long = UBound(FileData) + 1
                ' Create truncates an existing file, so no old bytes stay behind the document.
                Dim savefile As System.IO.FileStream = _
                 New System.IO.FileStream(Filename, IO.FileMode.Create, IO.FileAccess.Write)

                savefile.Write(FileData, 0, byteCount)
                savefile.Close()
                savefile = Nothing
            Catch ex As Exception
                Return ""
            Finally
                conn.Close()
                conn = Nothing
            End Try

            dat_cmbl = Nothing
            datenset = Nothing
            dat_adp = Nothing

            Return Filename
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Private Sub tsbtnSaveAs_Click(sender As System.Object, e As System.EventArgs) Handles tsbtnSaveAs.Click

        Dim sExtension As String
        ' ##
        ' define app specific settings for save file dialog
        ' ##
        SaveFileDialog1.Title = "RTE - Save File"
        SaveFileDialog1.DefaultExt = "rtf"
        ' The filter index only picks the dialog's default; the extension actually typed decides
        ' the format below.
        SaveFileDialog1.Filter = "Rich Text Dateien|*.rtf|Text Dateien|*.txt|HTML Dateien|*.htm|Alle Dateien|*.*"
        SaveFileDialog1.FilterIndex = 1

        ' ##
        ' show save file dialog and save file
        ' ##
        If SaveFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        If SaveFileDialog1.FileName = "" Then Exit Sub

        sExtension = System.IO.Path.GetExtension(SaveFileDialog1.FileName)
        ' Upper-casing lets ".rtf", ".Rtf" and ".RTF" all take the rich-text branch.
        sExtension = sExtension.ToUpper()
        Select Case sExtension
            Case ".RTF"
                rtbDoc1.SaveFile(SaveFileDialog1.FileName, RichTextBoxStreamType.RichText)
            ' Every other extension, including .htm and .txt, receives only the plain text without
            ' formatting.
            Case Else
                Dim sw As New System.IO.StreamWriter(SaveFileDialog1.FileName)
                ' ##
                ' save plain text to disk
                ' ##
                sw.Write(rtbDoc1.Text)
                sw.Close()
                sw = Nothing

                ' ##
                ' set focus to beginning of text
                ' ##
                rtbDoc1.SelectionStart = 0
                rtbDoc1.SelectionLength = 0
        End Select

        ' ##
        ' clear modified flag
        ' ##
        rtbDoc1.Modified = False
    End Sub

    Private Sub tsbtnPageSetup_Click(sender As System.Object, e As System.EventArgs) Handles tsbtnPageSetup.Click
        ' Attaching the shared PrintDocument1 lets the chosen page settings apply to both preview
        ' and print.
        PageSetupDialog1.Document = PrintDocument1
        PageSetupDialog1.ShowDialog()
    End Sub

    Private Sub tsbtnPreview_Click(sender As System.Object, e As System.EventArgs) Handles tsbtnPreview.Click
        ' Preview runs BeginPrint and PrintPage as well, so it paginates exactly as printing does.
        PrintPreviewDialog1.Document = PrintDocument1
        PrintPreviewDialog1.ShowDialog()
    End Sub

    Private Sub tsbtnprint_Click(sender As System.Object, e As System.EventArgs) Handles tsbtnprint.Click
        PrintDialog1.Document = PrintDocument1
        If PrintDialog1.ShowDialog = DialogResult.OK Then
            ' Under Mono a preview leaves its own print controller on the document; printing
            ' starts from the plain one so that the pages reach the printer.
            PrintDocument1.PrintController = New System.Drawing.Printing.StandardPrintController()
            PrintDocument1.Print()
        End If
    End Sub
    ''' <summary>
    ''' Character index where the next page starts printing; BeginPrint sets it back to 0 so a print
    ''' after a preview starts again from the beginning.
    ''' </summary>
    Private checkPrint As Integer
    Private Sub PrintDocument1_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.BeginPrint
        checkPrint = 0
    End Sub

    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        '' Print the content of the RichTextBox. Store the last character printed.
        checkPrint = rtbdoc1.Print(checkPrint, rtbdoc1.TextLength, e)

        '' Check for more pages
        If checkPrint < rtbdoc1.TextLength Then
            ' For example, with 5000 characters, a first page ending at 2100 asks for another
            ' page, and the next call starts at 2100.
            e.HasMorePages = True
        Else
            e.HasMorePages = False
        End If
    End Sub

    Private Sub TSBtnQuit_Click(sender As System.Object, e As System.EventArgs) Handles TSBtnQuit.Click
        ' Closing discards the merged text; nothing is saved automatically.
        Me.Close()
    End Sub


End Class

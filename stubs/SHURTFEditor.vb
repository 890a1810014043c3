' Stand-in for the outside component RTFEditor.SHURTFEditor (a rich text editor user control),
' written for this project: a RichTextBox below a small ToolStrip with a save button, and only
' the members that KommAuspraegung uses.
Namespace RTFEditor

    Public Class SHURTFEditor
        Inherits UserControl

        ''' <summary>Raised when the user edits the text; not while set_Dokument loads a file.</summary>
        Public Event RTFText_Changed()

        ''' <summary>
        ''' Raised by Save_Extended after the document was written: filename is the written file
        ''' (Document), rtftext the plain text of the editor (the caller stores it as free text).
        ''' </summary>
        Public Event SaveExtended_Clicked(ByVal filename As String, ByVal rtftext As String)

        Private ReadOnly rtbText As New RichTextBox()
        Private ReadOnly tsFile As New ToolStrip()
        Private ReadOnly tsbtnSave As New ToolStripButton()
        Private m_Document As String
        Private m_ShowFilefunctions As Boolean = True
        Private loading As Boolean = False

        Public Sub New()
            tsbtnSave.Name = "tsbtnSave"
            tsbtnSave.DisplayStyle = ToolStripItemDisplayStyle.Text
            tsbtnSave.Text = "Speichern"
            tsbtnSave.ToolTipText = "Dokument speichern"
            tsFile.Name = "tsFile"
            tsFile.GripStyle = ToolStripGripStyle.Hidden
            tsFile.Dock = DockStyle.Top
            tsFile.Items.Add(tsbtnSave)

            rtbText.Name = "rtbText"
            rtbText.Dock = DockStyle.Fill
            rtbText.HideSelection = False

            ' The fill control goes in first so that the ToolStrip takes the top edge.
            Controls.Add(rtbText)
            Controls.Add(tsFile)

            AddHandler tsbtnSave.Click, AddressOf tsbtnSave_Click
            AddHandler rtbText.TextChanged, AddressOf rtbText_TextChanged
        End Sub

        ''' <summary>Path of the RTF file that set_Dokument loads and Save_Extended writes.</summary>
        Public Property Document As String
            Get
                Return m_Document
            End Get
            Set(ByVal value As String)
                m_Document = value
            End Set
        End Property

        ''' <summary>
        ''' Stored only: this stand-in has no open/save-as file functions to show or hide; its
        ''' save button is always shown.
        ''' </summary>
        Public Property Show_Filefunctions As Boolean
            Get
                Return m_ShowFilefunctions
            End Get
            Set(ByVal value As Boolean)
                m_ShowFilefunctions = value
            End Set
        End Property

        ''' <summary>
        ''' Loads the file named by Document into the editor. A missing, empty or unreadable file
        ''' leaves the editor empty. Loading does not raise RTFText_Changed and leaves the editor
        ''' unmodified.
        ''' </summary>
        Public Sub set_Dokument()
            loading = True
            Try
                Dim content As String = ""
                Try
                    If Not String.IsNullOrEmpty(m_Document) AndAlso File.Exists(m_Document) Then
                        content = BytesToString(File.ReadAllBytes(m_Document))
                    End If
                Catch
                    content = ""
                End Try
                ' Stored documents may end with a 0 byte.
                content = content.TrimEnd(ChrW(0), " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab)

                rtbText.Clear()
                If content.TrimStart().StartsWith("{\rtf", StringComparison.Ordinal) Then
                    Try
                        rtbText.Rtf = content
                    Catch
                        rtbText.Clear()
                    End Try
                ElseIf content.Length > 0 Then
                    rtbText.Text = content
                End If
                rtbText.SelectionStart = 0
                rtbText.SelectionLength = 0
                rtbText.Modified = False
            Finally
                loading = False
            End Try
        End Sub

        ''' <summary>
        ''' Writes the editor's RTF to Document, clears the modified state and raises
        ''' SaveExtended_Clicked with the file name and the plain text. Does nothing without a
        ''' Document path; a write error is passed to the caller.
        ''' </summary>
        Public Sub Save_Extended()
            If String.IsNullOrEmpty(m_Document) Then Exit Sub
            File.WriteAllBytes(m_Document, StringToBytes(rtbText.Rtf))
            rtbText.Modified = False
            RaiseEvent SaveExtended_Clicked(m_Document, rtbText.Text)
        End Sub

        ''' <summary>Marks the current text as unmodified; the text itself is kept.</summary>
        Public Sub set_modified_false()
            rtbText.Modified = False
        End Sub

        Private Sub tsbtnSave_Click(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Save_Extended()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Speichern", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Private Sub rtbText_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            If Not loading Then RaiseEvent RTFText_Changed()
        End Sub

        ' RTF is 8-bit text: each byte maps to the character with the same code and back.
        Private Shared Function BytesToString(ByVal data As Byte()) As String
            Dim chars(data.Length - 1) As Char
            For i As Integer = 0 To data.Length - 1
                chars(i) = ChrW(data(i))
            Next
            Return New String(chars)
        End Function

        Private Shared Function StringToBytes(ByVal text As String) As Byte()
            If text Is Nothing Then Return New Byte() {}
            Dim data(text.Length - 1) As Byte
            For i As Integer = 0 To text.Length - 1
                Dim code As Integer = AscW(text(i))
                data(i) = If(code < 256, CByte(code), CByte(AscW("?"c)))
            Next
            Return data
        End Function

    End Class

End Namespace

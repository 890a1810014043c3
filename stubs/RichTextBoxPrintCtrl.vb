' Stand-in for the outside component ExtendedRichTextBox.RichTextBoxPrintCtrl (a RichTextBox that
' can print itself page by page), written for this project. Without Win32 EM_FORMATRANGE (Mono)
' it draws the plain text with the control's font through System.Drawing, word-wrapped.
Namespace ExtendedRichTextBox

    Public Class RichTextBoxPrintCtrl
        Inherits RichTextBox

        ' Upper bound of characters measured for one page, so that long texts are not measured
        ' again as a whole for every page.
        Private Const MaxCharsPerPage As Integer = 16000

        ''' <summary>
        ''' Draws the text from charFrom (up to charTo) that fits into e.MarginBounds and returns
        ''' the index after the last character drawn; charTo when everything up to it fitted.
        ''' </summary>
        Public Function Print(ByVal charFrom As Integer, ByVal charTo As Integer, ByVal e As PrintPageEventArgs) As Integer
            Dim content As String = Me.Text
            If content Is Nothing Then content = ""
            Dim last As Integer = Math.Min(charTo, content.Length)
            If charFrom < 0 Then charFrom = 0
            If charFrom >= last Then Return charTo

            Dim bounds As New RectangleF(e.MarginBounds.Left, e.MarginBounds.Top, e.MarginBounds.Width, e.MarginBounds.Height)
            Dim pageText As String = content.Substring(charFrom, Math.Min(last - charFrom, MaxCharsPerPage))

            Using fmt As New StringFormat(StringFormat.GenericTypographic)
                ' Only whole lines count as fitted; tabs and trailing spaces are laid out as usual.
                fmt.FormatFlags = StringFormatFlags.LineLimit Or StringFormatFlags.MeasureTrailingSpaces
                fmt.Trimming = StringTrimming.Word
                Dim fitted As Integer = 0
                Dim lines As Integer = 0
                e.Graphics.MeasureString(pageText, Me.Font, bounds.Size, fmt, fitted, lines)
                ' At least one character per page, so a page that is too small cannot stall.
                If fitted <= 0 Then fitted = 1
                If fitted > pageText.Length Then fitted = pageText.Length

                Using brush As New SolidBrush(Me.ForeColor)
                    e.Graphics.DrawString(pageText.Substring(0, fitted), Me.Font, brush, bounds, fmt)
                End Using

                Dim nextChar As Integer = charFrom + fitted
                If nextChar >= last Then Return charTo
                Return nextChar
            End Using
        End Function

    End Class

End Namespace

' Stand-in for the outside component SautinSoft.HtmlToRtf (an HTML/RTF conversion library),
' written for this project. It offers only MergeRtfString: the body of the second RTF document
' is appended to the first. Font and colour tables are not merged: the appended text keeps its
' \f and \cf numbers, and a reader shows text whose font or colour is missing from the first
' document's tables in the default font and colour.
Namespace SautinSoft

    Public Class HtmlToRtf

        ' Groups of the document header (tables, document information), not part of the text.
        Private Shared ReadOnly HeaderGroups As String() = {
            "fonttbl", "colortbl", "stylesheet", "info", "generator", "filetbl", "listtable",
            "listoverridetable", "revtbl", "rsidtbl", "latentstyles", "themedata",
            "colorschememapping", "datastore", "xmlnstbl", "mmathPr", "defchp", "defpap"}

        ''' <summary>
        ''' Returns rtf1 with the body of rtf2 put before its last closing brace, after a paragraph
        ''' break unless rtf1's body is empty or ends with one. Trailing NULs and white space are
        ''' ignored; an empty input yields the other.
        ''' </summary>
        Public Function MergeRtfString(ByVal rtf1 As String, ByVal rtf2 As String) As String
            Dim doc1 As String = Clean(rtf1)
            Dim doc2 As String = Clean(rtf2)
            If doc2.Length = 0 Then Return doc1
            If doc1.Length = 0 Then Return doc2

            Dim end1 As Integer = doc1.LastIndexOf("}"c)
            Dim body1 As String = Body(doc1).TrimEnd()
            Dim endsWithPar As Boolean = body1.EndsWith("\par") AndAlso Not body1.EndsWith("\\par")
            Dim separator As String = If(body1.Length = 0 OrElse endsWithPar, "", "\par")
            ' The appended text starts from plain paragraph and character settings.
            Return doc1.Substring(0, end1) & separator & "\pard\plain " & Body(doc2).Trim() & vbCrLf & doc1.Substring(end1)
        End Function

        ' Drops NULs and white space around the document and closes a missing last brace.
        Private Shared Function Clean(ByVal text As String) As String
            If text Is Nothing Then Return ""
            Dim s As String = text.Trim(ChrW(0), " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab)
            Return If(s.Length = 0 OrElse s.EndsWith("}"), s, s & "}")
        End Function

        ' The text between the header and the last closing brace. The header is "{\rtf1", its
        ' document settings and the header groups after them; control words after the last header
        ' group stay with the body.
        Private Shared Function Body(ByVal doc As String) As String
            Dim i As Integer = 1
            Dim start As Integer = WordEnd(doc, 2)
            While i < doc.Length
                ' "{\*\generator x}" counts as "{\generator x}".
                Dim head As String = doc.Substring(i, Math.Min(24, doc.Length - i)).Replace("{\*\", "{\")
                If Char.IsWhiteSpace(doc(i)) Then
                    i += 1
                ElseIf doc(i) = "\"c AndAlso head.Length > 1 AndAlso Char.IsLetter(head(1)) Then
                    i = WordEnd(doc, i + 1)
                ElseIf Array.Exists(HeaderGroups, Function(g) head.StartsWith("{\" & g)) Then
                    ' Skip the group by counting braces; "\x" escapes one character.
                    Dim depth As Integer = 0
                    Do
                        If doc(i) = "\"c Then i += 1 Else depth += If(doc(i) = "{"c, 1, If(doc(i) = "}"c, -1, 0))
                        i += 1
                    Loop While depth > 0 AndAlso i < doc.Length
                    start = i
                Else
                    Exit While
                End If
            End While
            Return doc.Substring(start, Math.Max(0, doc.LastIndexOf("}"c) - start))
        End Function

        ' Index after the control word whose name starts at i, with its number and one space.
        Private Shared Function WordEnd(ByVal s As String, ByVal i As Integer) As Integer
            While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "-"c)
                i += 1
            End While
            Return If(i < s.Length AndAlso s(i) = " "c, i + 1, i)
        End Function

    End Class

End Namespace

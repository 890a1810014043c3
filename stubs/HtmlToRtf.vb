' Stand-in for the outside component SautinSoft.HtmlToRtf (an HTML/RTF conversion library),
' written for this project. It offers only MergeRtfString: the body of the second RTF document
' is appended to the first, with its fonts and colours added to the first one's tables.
Namespace SautinSoft

    Public Class HtmlToRtf

        Private Const EmptyRtf As String = "{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}}"

        ' Groups that belong to the document header and are not part of the body text.
        Private Shared ReadOnly HeaderGroups As String() = {
            "fonttbl", "filetbl", "colortbl", "stylesheet", "listtable", "listoverridetable",
            "revtbl", "rsidtbl", "generator", "info", "latentstyles", "themedata",
            "colorschememapping", "datastore", "xmlnstbl", "mmathPr", "pgptbl", "defchp",
            "defpap", "userprops", "wgrffmtfilter", "fchars", "lchars", "background"}

        ' Document settings at the start of the header; they are not copied into the merged body.
        Private Shared ReadOnly DocWords As String() = {
            "rtf", "ansi", "mac", "pc", "pca", "ansicpg", "deff", "adeff", "deflang", "deflangfe",
            "adeflang", "stshfdbch", "stshfloch", "stshfhich", "stshfbi", "nouicompat", "fromtext",
            "fromhtml"}

        ' Control words whose number is a font (F) or colour (C) table index.
        Private Shared ReadOnly FontWords As String() = {"f", "af"}
        Private Shared ReadOnly ColorWords As String() = {
            "cf", "cb", "highlight", "chcbpat", "chcfpat", "cbpat", "cfpat", "clcbpat", "clcfpat",
            "brdrcf", "ulc"}

        ''' <summary>
        ''' Returns one RTF document with the content of rtf1 followed by the content of rtf2.
        ''' Text that is not RTF is taken as plain text; an empty input yields the other one.
        ''' </summary>
        Public Function MergeRtfString(ByVal rtf1 As String, ByVal rtf2 As String) As String
            Dim doc1 As String = Normalize(rtf1)
            Dim doc2 As String = Normalize(rtf2)
            If doc1.Length = 0 AndAlso doc2.Length = 0 Then Return EmptyRtf
            If doc2.Length = 0 Then Return doc1
            If doc1.Length = 0 Then Return doc2

            Dim p1 As RtfParts = Parse(doc1)
            Dim p2 As RtfParts = Parse(doc2)

            ' Fonts: entries equal to one of doc1 reuse its number, the others get new numbers.
            Dim fontStyleBraced As Boolean = p1.FontTable Is Nothing OrElse p1.FontTable.Trim().Length = 0 OrElse p1.FontTable.TrimStart().StartsWith("{")
            Dim fonts1 As List(Of TableEntry) = ParseFonts(p1.FontTable)
            Dim fonts2 As List(Of TableEntry) = ParseFonts(p2.FontTable)
            Dim fontMap As New Dictionary(Of Integer, Integer)
            Dim nextFont As Integer = 0
            For Each f As TableEntry In fonts1
                nextFont = Math.Max(nextFont, f.Number + 1)
            Next
            Dim newFonts As New StringBuilder()
            For Each f As TableEntry In fonts2
                If fontMap.ContainsKey(f.Number) Then Continue For
                Dim same As TableEntry = fonts1.Find(Function(x) x.Key = f.Key)
                If same IsNot Nothing Then
                    fontMap(f.Number) = same.Number
                Else
                    fontMap(f.Number) = nextFont
                    Dim entry As String = "\f" & nextFont & f.Key
                    newFonts.Append(If(fontStyleBraced, "{" & entry & "}", entry))
                    nextFont += 1
                End If
            Next

            ' Colours: entries are counted by position; equal entries reuse doc1's index.
            Dim colors1 As List(Of String) = SplitColors(p1.ColorTable)
            Dim colors2 As List(Of String) = SplitColors(p2.ColorTable)
            Dim colorMap As New Dictionary(Of Integer, Integer)
            Dim newColors As New StringBuilder()
            Dim colorCount As Integer = colors1.Count
            For i As Integer = 0 To colors2.Count - 1
                Dim idx As Integer = colors1.IndexOf(colors2(i))
                If idx < 0 Then
                    idx = colorCount
                    colors1.Add(colors2(i))
                    newColors.Append(colors2(i)).Append(";")
                    colorCount += 1
                End If
                colorMap(i) = idx
            Next

            ' The second body starts from plain paragraph and character settings in its default font.
            Dim body2 As String = Renumber(p2.Body, fontMap, colorMap).Trim()
            Dim reset As String = "\pard\plain"
            If fontMap.ContainsKey(p2.DefaultFont) Then reset &= "\f" & fontMap(p2.DefaultFont)
            reset &= " "

            ' A paragraph break is put between the two unless doc1's body is empty or already ends
            ' with one.
            Dim body1 As String = doc1.Substring(p1.BodyStart, p1.BodyEnd - p1.BodyStart).TrimEnd()
            Dim separator As String = ""
            If body1.Length > 0 AndAlso Not EndsWithPar(body1) Then separator = "\par"

            ' Splice from the end backwards so that earlier positions stay valid; a missing colour
            ' table goes right after the font table.
            Dim inserts As New List(Of KeyValuePair(Of Integer, String))
            inserts.Add(New KeyValuePair(Of Integer, String)(p1.BodyEnd, separator & reset & body2))
            If newColors.Length > 0 Then
                If p1.ColorTableEnd >= 0 Then
                    inserts.Add(New KeyValuePair(Of Integer, String)(p1.ColorTableEnd, newColors.ToString()))
                Else
                    ' doc1 has no colour table: it gets doc2's entries, the automatic colour first.
                    Dim at As Integer = If(p1.FontTableEnd >= 0, p1.FontTableEnd + 1, p1.TablesInsertAt)
                    inserts.Add(New KeyValuePair(Of Integer, String)(at, "{\colortbl" & newColors.ToString() & "}"))
                End If
            End If
            If newFonts.Length > 0 Then
                If p1.FontTableEnd >= 0 Then
                    inserts.Add(New KeyValuePair(Of Integer, String)(p1.FontTableEnd, newFonts.ToString()))
                Else
                    inserts.Add(New KeyValuePair(Of Integer, String)(p1.TablesInsertAt, "{\fonttbl" & newFonts.ToString() & "}"))
                End If
            End If
            ' Descending by position; at equal positions the font table is inserted last, so it
            ' ends up in front.
            Dim result As New StringBuilder(doc1)
            For k As Integer = inserts.Count - 1 To 0 Step -1
                Dim best As Integer = 0
                For j As Integer = 1 To inserts.Count - 1
                    If inserts(j).Key > inserts(best).Key Then best = j
                Next
                result.Insert(inserts(best).Key, inserts(best).Value)
                inserts.RemoveAt(best)
            Next
            Return result.ToString()
        End Function

        Private Class RtfParts
            Public FontTable As String          ' text inside {\fonttbl ...}, Nothing if absent
            Public FontTableEnd As Integer = -1 ' index of its closing brace
            Public ColorTable As String
            Public ColorTableEnd As Integer = -1
            Public TablesInsertAt As Integer    ' where missing tables go (start of the header groups)
            Public BodyStart As Integer
            Public BodyEnd As Integer           ' index of the document's final closing brace
            Public Body As String
            Public DefaultFont As Integer = 0
        End Class

        Private Class TableEntry
            Public Number As Integer
            Public Key As String                ' the entry without its number
        End Class

        ' Drops trailing NULs and white space, and turns text that is not RTF into an RTF document.
        Private Shared Function Normalize(ByVal text As String) As String
            If text Is Nothing Then Return ""
            Dim s As String = text.Trim(ChrW(0), " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, ChrW(&HFEFF))
            If s.Length = 0 Then Return ""
            If Not s.StartsWith("{\rtf", StringComparison.Ordinal) Then
                Return "{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\pard\f0 " & PlainToRtf(s) & "}"
            End If
            ' A document whose closing brace got lost still gets one.
            If Not s.EndsWith("}") OrElse GroupEnd(s, 0) < 0 Then s &= "}"
            Return s
        End Function

        Private Shared Function PlainToRtf(ByVal text As String) As String
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            While i < text.Length
                Dim c As Char = text(i)
                Select Case c
                    Case "\"c, "{"c, "}"c
                        sb.Append("\"c).Append(c)
                    Case ControlChars.Cr
                        sb.Append("\par" & vbCrLf)
                        If i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                    Case ControlChars.Lf
                        sb.Append("\par" & vbCrLf)
                    Case ControlChars.Tab
                        sb.Append("\tab ")
                    Case Else
                        Dim code As Integer = AscW(c)
                        If code < 128 Then
                            sb.Append(c)
                        ElseIf code < 256 Then
                            sb.Append("\'").Append(code.ToString("x2"))
                        Else
                            sb.Append("\u").Append(CShort(If(code > 32767, code - 65536, code))).Append("?")
                        End If
                End Select
                i += 1
            End While
            Return sb.ToString()
        End Function

        ' Splits a normalized document into header tables and body.
        Private Shared Function Parse(ByVal doc As String) As RtfParts
            Dim parts As New RtfParts()
            Dim bodyEnd As Integer = doc.LastIndexOf("}"c)
            parts.BodyEnd = bodyEnd
            Dim pos As Integer = 1
            Dim headerEnd As Integer = 1
            Dim firstGroup As Integer = -1
            Dim sawBodyWord As Boolean = False

            While pos < bodyEnd
                Dim c As Char = doc(pos)
                If c = ControlChars.Cr OrElse c = ControlChars.Lf OrElse c = ControlChars.Tab OrElse c = " "c Then
                    If pos = headerEnd Then headerEnd += 1
                    pos += 1
                ElseIf c = "\"c AndAlso pos + 1 < bodyEnd AndAlso Char.IsLetter(doc(pos + 1)) Then
                    Dim wordStart As Integer = pos
                    Dim word As String = ""
                    Dim param As Integer? = Nothing
                    pos = ReadControlWord(doc, pos, word, param)
                    If word = "deff" AndAlso param.HasValue Then parts.DefaultFont = param.Value
                    ' Leading document settings (\rtf1\ansi\deff0 ...) belong to the header.
                    If wordStart = headerEnd AndAlso Array.IndexOf(DocWords, word) >= 0 Then headerEnd = pos
                    If word = "pard" OrElse word = "plain" OrElse word = "sectd" OrElse word = "par" Then sawBodyWord = True
                ElseIf c = "{"c Then
                    Dim name As String = GroupName(doc, pos)
                    Dim starred As Boolean = doc.Length > pos + 2 AndAlso doc(pos + 1) = "\"c AndAlso doc(pos + 2) = "*"c
                    Dim isHeader As Boolean = Array.IndexOf(HeaderGroups, name) >= 0 OrElse (starred AndAlso Not sawBodyWord)
                    If Not isHeader Then Exit While
                    Dim endPos As Integer = GroupEnd(doc, pos)
                    If endPos < 0 OrElse endPos > bodyEnd Then Exit While
                    If firstGroup < 0 Then firstGroup = pos
                    Dim inner As Integer = pos + 1 + name.Length + 1
                    If name = "fonttbl" AndAlso parts.FontTable Is Nothing Then
                        parts.FontTable = doc.Substring(inner, endPos - inner)
                        parts.FontTableEnd = endPos
                    ElseIf name = "colortbl" AndAlso parts.ColorTable Is Nothing Then
                        parts.ColorTable = doc.Substring(inner, endPos - inner)
                        parts.ColorTableEnd = endPos
                    End If
                    pos = endPos + 1
                    headerEnd = pos
                Else
                    Exit While
                End If
            End While

            ' Control words between the last header group and the text stay with the body.
            parts.BodyStart = headerEnd
            parts.TablesInsertAt = If(firstGroup >= 0, firstGroup, headerEnd)
            parts.Body = doc.Substring(headerEnd, bodyEnd - headerEnd)
            Return parts
        End Function

        ' Reads "\word[-]digits[ ]" at pos; returns the index after it.
        Private Shared Function ReadControlWord(ByVal s As String, ByVal pos As Integer, ByRef word As String, ByRef param As Integer?) As Integer
            Dim i As Integer = pos + 1
            Dim start As Integer = i
            While i < s.Length AndAlso Char.IsLetter(s(i))
                i += 1
            End While
            word = s.Substring(start, i - start)
            param = Nothing
            Dim numStart As Integer = i
            If i < s.Length AndAlso s(i) = "-"c Then i += 1
            Dim digitStart As Integer = i
            While i < s.Length AndAlso Char.IsDigit(s(i))
                i += 1
            End While
            If i > digitStart Then
                Dim value As Integer
                If Integer.TryParse(s.Substring(numStart, i - numStart), value) Then param = value
            Else
                i = numStart
            End If
            If i < s.Length AndAlso s(i) = " "c Then i += 1
            Return i
        End Function

        ' Name of the group's first control word, skipping "\*": "{\*\generator x}" gives "generator".
        Private Shared Function GroupName(ByVal s As String, ByVal pos As Integer) As String
            Dim i As Integer = pos + 1
            If i + 1 < s.Length AndAlso s(i) = "\"c AndAlso s(i + 1) = "*"c Then i += 2
            While i < s.Length AndAlso (s(i) = ControlChars.Cr OrElse s(i) = ControlChars.Lf OrElse s(i) = " "c)
                i += 1
            End While
            If i + 1 >= s.Length OrElse s(i) <> "\"c OrElse Not Char.IsLetter(s(i + 1)) Then Return ""
            Dim start As Integer = i + 1
            i = start
            While i < s.Length AndAlso Char.IsLetter(s(i))
                i += 1
            End While
            Return s.Substring(start, i - start)
        End Function

        ' Index of the brace closing the group opened at pos, or -1.
        Private Shared Function GroupEnd(ByVal s As String, ByVal pos As Integer) As Integer
            Dim depth As Integer = 0
            Dim i As Integer = pos
            While i < s.Length
                Dim c As Char = s(i)
                If c = "\"c Then
                    i += 2
                    Continue While
                End If
                If c = "{"c Then
                    depth += 1
                ElseIf c = "}"c Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
                i += 1
            End While
            Return -1
        End Function

        ' Font table entries, braced ("{\f0\fswiss Arial;}") or not ("\f0\fswiss Arial;").
        Private Shared Function ParseFonts(ByVal table As String) As List(Of TableEntry)
            Dim result As New List(Of TableEntry)
            If table Is Nothing Then Return result
            Dim i As Integer = 0
            While i < table.Length
                Dim c As Char = table(i)
                Dim entryText As String = Nothing
                If c = "{"c Then
                    Dim e As Integer = GroupEnd(table, i)
                    If e < 0 Then Exit While
                    entryText = table.Substring(i + 1, e - i - 1)
                    i = e + 1
                ElseIf c = "\"c Then
                    Dim e As Integer = i
                    Dim depth As Integer = 0
                    While e < table.Length
                        If table(e) = "\"c Then
                            e += 2
                            Continue While
                        End If
                        If table(e) = "{"c Then depth += 1
                        If table(e) = "}"c Then depth -= 1
                        If table(e) = ";"c AndAlso depth = 0 Then Exit While
                        e += 1
                    End While
                    entryText = table.Substring(i, Math.Min(e + 1, table.Length) - i)
                    i = e + 1
                Else
                    i += 1
                End If
                If entryText IsNot Nothing Then
                    Dim entry As TableEntry = FontEntry(entryText)
                    If entry IsNot Nothing Then result.Add(entry)
                End If
            End While
            Return result
        End Function

        Private Shared Function FontEntry(ByVal text As String) As TableEntry
            Dim t As String = text.Trim()
            Dim i As Integer = 0
            While i < t.Length
                If t(i) = "\"c AndAlso i + 1 < t.Length AndAlso Char.IsLetter(t(i + 1)) Then
                    Dim word As String = ""
                    Dim param As Integer? = Nothing
                    Dim after As Integer = ReadControlWord(t, i, word, param)
                    If word = "f" AndAlso param.HasValue Then
                        ' Keep a delimiting space only when the next text would join the word.
                        Dim numEnd As Integer = after
                        If numEnd > 0 AndAlso t(numEnd - 1) = " "c Then numEnd -= 1
                        Dim rest As String = t.Substring(numEnd)
                        Return New TableEntry With {.Number = param.Value, .Key = t.Substring(0, i) & rest}
                    End If
                    i = after
                Else
                    i += 1
                End If
            End While
            Return Nothing
        End Function

        ' Colour table entries, each the text before a ';' (the first is often empty: "auto").
        Private Shared Function SplitColors(ByVal table As String) As List(Of String)
            Dim result As New List(Of String)
            If table Is Nothing Then Return result
            Dim parts As String() = table.Split(";"c)
            ' The text after the last ';' is no entry.
            For i As Integer = 0 To parts.Length - 2
                result.Add(parts(i).Trim(" "c, ControlChars.Cr, ControlChars.Lf))
            Next
            Return result
        End Function

        ' Renumbers font and colour references in body text.
        Private Shared Function Renumber(ByVal body As String, ByVal fontMap As Dictionary(Of Integer, Integer), ByVal colorMap As Dictionary(Of Integer, Integer)) As String
            Dim sb As New StringBuilder(body.Length + 16)
            Dim i As Integer = 0
            While i < body.Length
                Dim c As Char = body(i)
                If c <> "\"c Then
                    sb.Append(c)
                    i += 1
                ElseIf i + 1 < body.Length AndAlso Char.IsLetter(body(i + 1)) Then
                    Dim word As String = ""
                    Dim param As Integer? = Nothing
                    Dim after As Integer = ReadControlWord(body, i, word, param)
                    Dim mapped As Integer
                    If param.HasValue AndAlso Array.IndexOf(FontWords, word) >= 0 AndAlso fontMap.TryGetValue(param.Value, mapped) Then
                        sb.Append("\").Append(word).Append(mapped)
                        If body(after - 1) = " "c Then sb.Append(" "c)
                    ElseIf param.HasValue AndAlso Array.IndexOf(ColorWords, word) >= 0 AndAlso colorMap.TryGetValue(param.Value, mapped) Then
                        sb.Append("\").Append(word).Append(mapped)
                        If body(after - 1) = " "c Then sb.Append(" "c)
                    Else
                        sb.Append(body, i, after - i)
                    End If
                    i = after
                Else
                    ' Control symbol such as \\ \{ \} \' \~ : copy both characters.
                    sb.Append(body, i, Math.Min(2, body.Length - i))
                    i += 2
                End If
            End While
            Return sb.ToString()
        End Function

        Private Shared Function EndsWithPar(ByVal body As String) As Boolean
            ' Closing braces of groups after the last \par do not matter here.
            Dim t As String = body.TrimEnd(" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, "}"c)
            If Not t.EndsWith("\par") Then Return False
            ' "\\par" would be an escaped backslash followed by the text "par".
            Dim slashes As Integer = 0
            Dim i As Integer = t.Length - 4
            While i >= 0 AndAlso t(i) = "\"c
                slashes += 1
                i -= 1
            End While
            Return slashes Mod 2 = 1
        End Function

    End Class

End Namespace

' Stand-in for Crystal Reports (test double): writes the one-page PDF that ExportToDisk produces,
' lines of text in Helvetica on an A4 page, by hand (no PDF library).
Imports System.IO
Imports System.Text

Namespace CrystalDecisions.CrystalReports.Engine

    Friend Module StandInPdf
        Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        ''' <summary>A valid one-page PDF showing the given lines, top to bottom.</summary>
        Public Function OnePage(lines As IEnumerable(Of String)) As Byte()
            Dim content As New StringBuilder("BT /F1 11 Tf 14 TL 56 780 Td" & vbLf)
            For Each line In lines
                content.Append("(").Append(Escape(line)).Append(") Tj T*").Append(vbLf)
            Next
            content.Append("ET")
            Dim stream = content.ToString()

            Dim objects = New String() {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
                "<< /Length " & Latin1.GetByteCount(stream) & " >>" & vbLf & "stream" & vbLf & stream & vbLf & "endstream",
                "<< /Title (Crystal Reports stand-in) /Producer (Crystal Reports stand-in) >>"}

            Using buffer As New MemoryStream
                Dim offsets As New List(Of Long)
                Dim write = Sub(text As String)
                                Dim bytes = Latin1.GetBytes(text)
                                buffer.Write(bytes, 0, bytes.Length)
                            End Sub
                write("%PDF-1.4" & vbLf & "%" & ChrW(226) & ChrW(227) & ChrW(207) & ChrW(211) & vbLf)
                For i = 0 To objects.Length - 1
                    offsets.Add(buffer.Position)
                    write((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
                Next
                Dim xref = buffer.Position
                Dim table As New StringBuilder("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each offset In offsets
                    table.Append(offset.ToString("0000000000")).Append(" 00000 n ").Append(vbLf)
                Next
                table.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R /Info 6 0 R >>" & vbLf)
                table.Append("startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
                write(table.ToString())
                Return buffer.ToArray()
            End Using
        End Function

        ''' <summary>A PDF string literal's content: backslash and parentheses escaped, characters
        ''' outside Latin-1 and control characters replaced.</summary>
        Private Function Escape(text As String) As String
            Dim sb As New StringBuilder
            For Each c In If(text, "")
                Select Case c
                    Case "\"c, "("c, ")"c : sb.Append("\"c).Append(c)
                    Case Else : sb.Append(If(AscW(c) < 32 OrElse AscW(c) > 255 OrElse (AscW(c) >= 127 AndAlso AscW(c) < 160), "?"c, c))
                End Select
            Next
            Return sb.ToString()
        End Function
    End Module

End Namespace

' Stand-in for iTextSharp.text.pdf.parser (PdfTextExtractor, LocationTextExtractionStrategy), which iTextSharp.LGPLv2.Core lacks: the page is copied out with iTextSharp and its text read with PdfPig.
Imports System.IO
Imports System.Text

Namespace iTextSharp.text.pdf.parser

    ''' <summary>
    ''' Orders a page's text by location. Glyphs drawn one after another along one baseline form a run; runs are
    ''' grouped by writing direction, then by their distance across that direction (a line), then along it. A gap
    ''' wider than a quarter of a glyph inside a line becomes a space; a new line or direction becomes a line break.
    ''' </summary>
    Public Class LocationTextExtractionStrategy
        Private _text As String = ""

        Private Class Chunk
            Public Text As String
            Public Orientation As Integer
            Public Perpendicular As Double
            Public ParallelStart As Double
            Public ParallelEnd As Double
        End Class

        Friend Sub Collect(page As UglyToad.PdfPig.Content.Page)
            Dim chunks As New List(Of Chunk)
            For Each l In page.Letters
                If String.IsNullOrEmpty(l.Value) Then Continue For
                Dim sx = l.StartBaseLine.X, sy = l.StartBaseLine.Y, ex = l.EndBaseLine.X, ey = l.EndBaseLine.Y
                Dim len = Math.Sqrt((ex - sx) ^ 2 + (ey - sy) ^ 2)
                Dim ox As Double = 1, oy As Double = 0
                If len > 0 Then
                    ox = (ex - sx) / len
                    oy = (ey - sy) / len
                End If
                Dim c As New Chunk With {
                    .Text = l.Value,
                    .Orientation = CInt(Math.Round(Math.Atan2(oy, ox) * 1000)),
                    .Perpendicular = sx * oy - sy * ox,
                    .ParallelStart = sx * ox + sy * oy,
                    .ParallelEnd = ex * ox + ey * oy}
                ' A glyph that continues the previous one (same direction and line, starting where it ended) joins its run.
                Dim last As Chunk = If(chunks.Count > 0, chunks(chunks.Count - 1), Nothing)
                If last IsNot Nothing AndAlso last.Orientation = c.Orientation AndAlso Math.Abs(last.Perpendicular - c.Perpendicular) < 1 AndAlso
                   c.ParallelStart >= last.ParallelEnd - 0.5 AndAlso c.ParallelStart - last.ParallelEnd <= (c.ParallelEnd - c.ParallelStart) / 4 Then
                    last.Text &= c.Text
                    last.ParallelEnd = c.ParallelEnd
                Else
                    chunks.Add(c)
                End If
            Next
            ' Lines are told apart by their perpendicular distance rounded to whole points.
            Dim ordered = chunks.OrderBy(Function(c) c.Orientation).ThenBy(Function(c) Math.Round(c.Perpendicular)).ThenBy(Function(c) c.ParallelStart).ToList()
            Dim sb As New StringBuilder()
            Dim prev As Chunk = Nothing
            For Each c In ordered
                If prev IsNot Nothing Then
                    If c.Orientation = prev.Orientation AndAlso Math.Abs(c.Perpendicular - prev.Perpendicular) < 1 Then
                        Dim advance = Math.Max(c.ParallelEnd - c.ParallelStart, prev.ParallelEnd - prev.ParallelStart)
                        If c.ParallelStart - prev.ParallelEnd > advance / 4 AndAlso Not prev.Text.EndsWith(" ") AndAlso Not c.Text.StartsWith(" ") Then sb.Append(" ")
                    Else
                        sb.Append(vbLf)
                    End If
                End If
                sb.Append(c.Text)
                prev = c
            Next
            _text = sb.ToString()
        End Sub

        Public Function GetResultantText() As String
            Return _text
        End Function
    End Class

    Public NotInheritable Class PdfTextExtractor
        Private Sub New()
        End Sub

        ''' <summary>Text of page pageNumber (1-based) of reader, ordered by location.</summary>
        Public Shared Function GetTextFromPage(reader As iTextSharp.text.pdf.PdfReader, pageNumber As Integer) As String
            Return GetTextFromPage(reader, pageNumber, New LocationTextExtractionStrategy())
        End Function

        ''' <summary>Text of page pageNumber (1-based) of reader, as ordered by strategy.</summary>
        Public Shared Function GetTextFromPage(reader As iTextSharp.text.pdf.PdfReader, pageNumber As Integer, strategy As LocationTextExtractionStrategy) As String
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                Dim doc As New iTextSharp.text.Document()
                Dim copy As New iTextSharp.text.pdf.PdfCopy(doc, ms)
                copy.CloseStream = False
                doc.Open()
                copy.AddPage(copy.GetImportedPage(reader, pageNumber))
                doc.Close()
                bytes = ms.ToArray()
            End Using
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(bytes)
                strategy.Collect(pdf.GetPage(1))
            End Using
            Return strategy.GetResultantText()
        End Function
    End Class

End Namespace

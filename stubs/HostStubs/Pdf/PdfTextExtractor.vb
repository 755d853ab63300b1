' Stand-in for iTextSharp.text.pdf.parser (PdfTextExtractor, LocationTextExtractionStrategy), which iTextSharp.LGPLv2.Core lacks: the page is copied out with iTextSharp and its text read with PdfPig.
Imports System.IO
Imports System.Text

Namespace iTextSharp.text.pdf.parser

    ''' <summary>Orders a page's words by location: lines from top to bottom, words left to right.</summary>
    Public Class LocationTextExtractionStrategy
        Private _text As String = ""

        Friend Sub Collect(page As UglyToad.PdfPig.Content.Page)
            Dim words = page.GetWords().Where(Function(w) Not String.IsNullOrEmpty(w.Text)).ToList()
            Dim lines As New List(Of List(Of UglyToad.PdfPig.Content.Word))
            ' Words whose baselines lie within half a glyph height of a line's first word belong to that line.
            For Each w In words.OrderByDescending(Function(x) x.BoundingBox.Bottom).ThenBy(Function(x) x.BoundingBox.Left)
                Dim tol As Double = Math.Max(1.0, w.BoundingBox.Height / 2)
                Dim line = lines.FirstOrDefault(Function(l) Math.Abs(l(0).BoundingBox.Bottom - w.BoundingBox.Bottom) <= tol)
                If line Is Nothing Then
                    line = New List(Of UglyToad.PdfPig.Content.Word)
                    lines.Add(line)
                End If
                line.Add(w)
            Next
            Dim sb As New StringBuilder()
            For Each line In lines.OrderByDescending(Function(l) l(0).BoundingBox.Bottom)
                If sb.Length > 0 Then sb.Append(vbLf)
                sb.Append(String.Join(" ", line.OrderBy(Function(x) x.BoundingBox.Left).Select(Function(x) x.Text)))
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

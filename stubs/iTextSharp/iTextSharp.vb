' Stands in for iTextSharp 5 (not served): PdfReader and PdfTextExtractor hand the work to PdfPig.
Public Class PdfReader
    Implements IDisposable
    Friend ReadOnly Dokument As PdfDocument

    Public Sub New(filename As String)
        Dokument = PdfDocument.Open(filename)
    End Sub

    Public ReadOnly Property NumberOfPages As Integer
        Get
            Return Dokument.NumberOfPages
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Dokument.Dispose()
    End Sub
End Class

Namespace parser
    Public NotInheritable Class PdfTextExtractor
        ' Words on one baseline (within 2 points) form a line, left to right; lines top to bottom.
        Public Shared Function GetTextFromPage(reader As PdfReader, pageNumber As Integer) As String
            Dim xZeilen As New List(Of List(Of Word))
            For Each w As Word In reader.Dokument.GetPage(pageNumber).GetWords().OrderByDescending(Function(x) x.Letters(0).StartBaseLine.Y)
                If xZeilen.Count = 0 OrElse Math.Abs(xZeilen.Last()(0).Letters(0).StartBaseLine.Y - w.Letters(0).StartBaseLine.Y) > 2 Then xZeilen.Add(New List(Of Word))
                xZeilen.Last().Add(w)
            Next
            Return String.Join(vbLf, xZeilen.Select(Function(z) String.Join(" ", z.OrderBy(Function(w) w.BoundingBox.Left).Select(Function(w) w.Text))))
        End Function
    End Class
End Namespace

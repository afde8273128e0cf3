' Stand-in for Telerik.Reporting.Processing: renders a report book as its UTF-8 text, whatever the format.
Imports System.Text

Namespace Telerik.Reporting.Processing

    Public Class RenderingResult
        Public Property DocumentBytes As Byte()
    End Class

    Public Class ReportProcessor

        ''' <summary>
        ''' The text of each report of the book, in order, a form feed between two reports.
        ''' </summary>
        Public Function RenderReport(format As String, book As ReportBook) As RenderingResult
            Dim sb As New StringBuilder()
            For Each r In book.Reports
                If sb.Length > 0 Then sb.Append(ChrW(12))
                r.WriteText(sb)
            Next
            Return New RenderingResult() With {.DocumentBytes = Encoding.UTF8.GetBytes(sb.ToString())}
        End Function

    End Class

End Namespace

Imports System.Runtime.CompilerServices
Imports InovarMais.Core.Shared

Namespace Global.InovarMais.Core.Extensions

    Public Module ReportBookExtensions

        ''' <summary>
        ''' Renders the book's reports, in order, into one file of the given format.
        ''' </summary>
        <Extension()>
        Public Function Export(book As Telerik.Reporting.ReportBook, formato As DownloadContentType) As Byte()
            Dim r = New Telerik.Reporting.Processing.ReportProcessor().RenderReport(formato.ToString(), book)
            Return r.DocumentBytes
        End Function

    End Module

End Namespace

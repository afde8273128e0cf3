Namespace Global.InovarMais.Core.Shared

    ''' <summary>
    ''' The file formats a document can be downloaded in.
    ''' </summary>
    Public Enum DownloadContentType
        PDF
        DOCX
        XLSX
    End Enum

End Namespace

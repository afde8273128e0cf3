Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.InovarMais.Core.Extensions

    ''' <summary>
    ''' Text and date extensions. Nothing is treated as "".
    ''' </summary>
    Public Module StringExt

        ''' <summary>The text without any white space ("a b c" gives "abc").</summary>
        <Extension>
        Public Function StripSpaces(s As String) As String
            If s Is Nothing Then Return ""
            Return Regex.Replace(s, "\s+", "")
        End Function

        ''' <summary>The text with its accented letters replaced by the plain ones ("ação" gives "acao").</summary>
        <Extension>
        Public Function StripAccents(s As String) As String
            If s Is Nothing Then Return ""
            Dim sb As New StringBuilder(s.Length)
            For Each c In s.Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(c)
            Next
            Return sb.ToString().Normalize(NormalizationForm.FormC)
        End Function

        ''' <summary>The text trimmed, with each run of white space reduced to one blank.</summary>
        <Extension>
        Public Function StripExtraBlanks(s As String) As String
            If s Is Nothing Then Return ""
            Return Regex.Replace(s, "\s+", " ").Trim()
        End Function

        ''' <summary>String.Format with the text as the format.</summary>
        <Extension>
        Public Function FormatWith(format As String, ParamArray args As Object()) As String
            Return String.Format(format, args)
        End Function

        ''' <summary>The date as dd/MM/yyyy, day and month with two digits.</summary>
        <Extension>
        Public Function To_ddmmyyyy_ZeroPadded(d As Date) As String
            Return d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace

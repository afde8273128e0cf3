Namespace Global.InovarServices.EnsinoBasico

    Partial Public Class UtilService

        ''' <summary>
        ''' The text stored in the audit columns (CreatedBy, ModifiedBy, the logs' User): the user
        ''' followed by the IP in parentheses, or the user alone when there is no IP; cut to max
        ''' characters when max is given.
        ''' </summary>
        Public Shared Function BuildBySubSonic(user As String, ip As String, Optional max As Integer = 0) As String
            Dim by As String = If(user, "")
            If Not String.IsNullOrEmpty(ip) Then by = If(by.Length = 0, ip, by & " (" & ip & ")")
            If max > 0 AndAlso by.Length > max Then by = by.Substring(0, max)
            Return by
        End Function

    End Class

End Namespace

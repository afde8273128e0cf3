Namespace Global.InovarServices

    ''' <summary>
    ''' The outcome of a check or an operation: valid or not, with a message for the user.
    ''' </summary>
    Public Class ValidationResult
        Public Property IsValid As Boolean
        Public Property Message As String

        Public Sub New(valid As Boolean, msg As String)
            IsValid = valid
            Message = msg
        End Sub

        Public Shared Function ValidResult() As ValidationResult
            Return New ValidationResult(True, "")
        End Function

        Public Shared Function NotValidResult(msg As String) As ValidationResult
            Return New ValidationResult(False, msg)
        End Function
    End Class

End Namespace

Namespace Global.InovarDal.DALIDENT

    ''' <summary>
    ''' A student's identity (table ident.Aluno).
    ''' </summary>
    Public Class IdentAluno
        Public Property Pk_Aluno As Integer
        Public Property Nome As String
        Public Property NumeroProcesso As Integer
    End Class

End Namespace

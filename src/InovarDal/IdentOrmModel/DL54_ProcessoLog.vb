Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' An entry of the audit log of a student's referral and processes (table dl54_processolog).
    ''' </summary>
    Public Class DL54_ProcessoLog
        Public Property Id As Integer
        Public Property AnoLetivo As Integer
        Public Property IdAluno As Integer
        Public Property IdSinalizacao As Integer
        ''' <summary>
        ''' IdSinalizacao and IdProcesso are plain Integers, so an entry can carry 0 in either one
        ''' if the caller passes 0.
        ''' </summary>
        Public Property IdProcesso As Integer
        Public Property Descricao As String
        Public Property Data As Date
        Public Property User As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Id stays at 0, and Data is set from the local clock when the object is built.
        ''' </summary>
        Public Sub New(anoLetivo As Integer, idAluno As Integer, idSinalizacao As Integer, idProcesso As Integer, descricao As String, user As String)
            Me.AnoLetivo = anoLetivo
            Me.IdAluno = idAluno
            Me.IdSinalizacao = idSinalizacao
            Me.IdProcesso = idProcesso
            Me.Descricao = descricao
            Me.Data = Now
            Me.User = user
        End Sub
    End Class

End Namespace

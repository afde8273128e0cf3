Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' The answers of one RTP, PEI or PIT questionnaire of a process. Respostas is stored as JSON
    ''' text in its column.
    ''' </summary>
    Public Class DL54_QuestionarioRespostas
        Inherits InovarDal.QuestionariosCommonObjects.QQuestionarioRespostas

        Public Property Id As Integer
        Public Property Tipo As Integer
        Public Property IdProcesso As Integer
        Public Property IdAluno As Integer
        Public Property AnoLetivo As Integer
        Public Property IdQuestionario As String
        ''' <summary>Date the document was drawn up.</summary>
        Public Property Data As Date?

        Public Sub New()
        End Sub

        Public Sub New(tipo As DL54.DL54_TipoQuestionario, idProcesso As Integer, idAluno As Integer, anoLetivo As Integer, idQuestionario As String)
            Me.Tipo = tipo
            Me.IdProcesso = idProcesso
            Me.IdAluno = idAluno
            Me.AnoLetivo = anoLetivo
            Me.IdQuestionario = idQuestionario
        End Sub

    End Class

End Namespace

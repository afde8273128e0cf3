''' <summary>
''' Questionnaire extended with an integer type code.
''' </summary>
Public Class DL54_Questionario
    Inherits InovarDal.QuestionariosCommonObjects.QQuestionario

    Public Property Tipo As Integer

End Class

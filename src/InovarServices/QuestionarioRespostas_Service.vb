Imports InovarDal
Imports InovarDal.IdentOrmModel

Namespace Global.InovarServices

    ''' <summary>
    ''' Stores and removes the answers of a process's questionnaires.
    ''' </summary>
    Public Class QuestionarioRespostas_Service

        ''' <summary>
        ''' Inserts the answers when Id is 0 (filling Id), else updates them.
        ''' </summary>
        Public Shared Sub Save(respostas As DL54_QuestionarioRespostas)
            IdentDataConnection.Save(respostas, Nothing)
        End Sub

        Public Shared Sub Eliminar(id As Integer)
            IdentDataConnection.DeleteByIdParam(Of DL54_QuestionarioRespostas)(id)
        End Sub

    End Class

End Namespace

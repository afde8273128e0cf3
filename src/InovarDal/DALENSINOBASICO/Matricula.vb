Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    ''' <summary>
    ''' Pk_Matricula, Fk_Aluno and Fk_Turma are outer fields. Schema must be declared before them
    ''' for the initializers to find it.
    ''' </summary>
    Public Class Matricula
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "Matricula", "Pk_Matricula", "Fk_Aluno", "Fk_Turma", "Fk_SituacaoDaMatricula")
        Public Shared ReadOnly Pk_MatriculaColumn As TableSchema.TableColumn = Schema("Pk_Matricula")
        Public Shared ReadOnly Fk_AlunoColumn As TableSchema.TableColumn = Schema("Fk_Aluno")
        Public Shared ReadOnly Fk_TurmaColumn As TableSchema.TableColumn = Schema("Fk_Turma")

        Public Class Columns
            ''' <summary>
            ''' The name differs from LinhaMatricula's Fk_SituacaoMatricula. Each indexer must use
            ''' the exact name given to its own table.
            ''' </summary>
            Public Shared ReadOnly Fk_SituacaoDaMatricula As TableSchema.TableColumn = Schema("Fk_SituacaoDaMatricula")
        End Class
    End Class

End Namespace

Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    Public Class Matricula
        ''' <summary>
        ''' TurmaService groups by Fk_Aluno, NumeroOrdemTurma and Pk_Matricula, so an enrolment with
        ''' lines on several offers of the class still yields one row.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "Matricula", "Pk_Matricula", "Fk_Aluno", "NumeroOrdemTurma")
        Public Shared ReadOnly Pk_MatriculaColumn As TableSchema.TableColumn = Schema("Pk_Matricula")
        Public Shared ReadOnly Fk_AlunoColumn As TableSchema.TableColumn = Schema("Fk_Aluno")
        Public Shared ReadOnly NumeroOrdemTurmaColumn As TableSchema.TableColumn = Schema("NumeroOrdemTurma")

        Public Class Columns
            ''' <summary>
            ''' Points to the same Schema entry as Pk_MatriculaColumn.
            ''' </summary>
            Public Shared ReadOnly Pk_Matricula As TableSchema.TableColumn = Schema("Pk_Matricula")
        End Class
    End Class

End Namespace

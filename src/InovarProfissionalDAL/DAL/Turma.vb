Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    Public Class Turma
        ''' <summary>
        ''' Only Pk_Turma has a class-level field. AnoLectivo and Fk_ProfessorDirectorTurma are
        ''' under Columns, and all three index this vocational Schema.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "Turma", "Pk_Turma", "AnoLectivo", "Fk_ProfessorDirectorTurma")
        Public Shared ReadOnly Pk_TurmaColumn As TableSchema.TableColumn = Schema("Pk_Turma")

        Public Class Columns
            Public Shared ReadOnly AnoLectivo As TableSchema.TableColumn = Schema("AnoLectivo")
            Public Shared ReadOnly Fk_ProfessorDirectorTurma As TableSchema.TableColumn = Schema("Fk_ProfessorDirectorTurma")
        End Class
    End Class

End Namespace

Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    Public Class LinhaMatricula
        ''' <summary>
        ''' Each line ties an enrolment (Fk_Matricula) to a shift offer (Fk_OfertaTurno), and
        ''' TurmaService joins it on both.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "LinhaMatricula", "Fk_Matricula", "Fk_OfertaTurno", "Fk_SituacaoMatricula", "DataSituacao")
        Public Shared ReadOnly Fk_MatriculaColumn As TableSchema.TableColumn = Schema("Fk_Matricula")
        Public Shared ReadOnly Fk_OfertaTurnoColumn As TableSchema.TableColumn = Schema("Fk_OfertaTurno")
        Public Shared ReadOnly DataSituacaoColumn As TableSchema.TableColumn = Schema("DataSituacao")

        Public Class Columns
            ''' <summary>
            ''' Situation 5 marks an annulled line. TurmaService.DaListaAlunosTurma keeps every line
            ''' whose value differs from 5.
            ''' </summary>
            Public Shared ReadOnly Fk_SituacaoMatricula As TableSchema.TableColumn = Schema("Fk_SituacaoMatricula")
        End Class
    End Class

End Namespace

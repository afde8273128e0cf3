Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    Public Class OfertaCurricular
        ''' <summary>
        ''' This table is the link that restricts TurmaService's student list to one class, through
        ''' its Fk_Turma.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "OfertaCurricular", "Pk_OfertaCurricular", "Fk_DistribuicaoCurricular", "Fk_Turma", "CargaHoraria", "Ordem")
        Public Shared ReadOnly Pk_OfertaCurricularColumn As TableSchema.TableColumn = Schema("Pk_OfertaCurricular")
        Public Shared ReadOnly Fk_DistribuicaoCurricularColumn As TableSchema.TableColumn = Schema("Fk_DistribuicaoCurricular")
        Public Shared ReadOnly Fk_TurmaColumn As TableSchema.TableColumn = Schema("Fk_Turma")
        ''' <summary>
        ''' Ordem appears both here and in Columns, and both point to the same Schema entry.
        ''' </summary>
        Public Shared ReadOnly OrdemColumn As TableSchema.TableColumn = Schema("Ordem")

        Public Class Columns
            ''' <summary>
            ''' TurmaService filters on Columns.Fk_Turma rather than Fk_TurmaColumn. They are the
            ''' same entry, so either works.
            ''' </summary>
            Public Shared ReadOnly Fk_Turma As TableSchema.TableColumn = Schema("Fk_Turma")
            Public Shared ReadOnly CargaHoraria As TableSchema.TableColumn = Schema("CargaHoraria")
            Public Shared ReadOnly Ordem As TableSchema.TableColumn = Schema("Ordem")
        End Class
    End Class

End Namespace

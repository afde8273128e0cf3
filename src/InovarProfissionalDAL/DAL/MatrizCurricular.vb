Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    Public Class MatrizCurricular
        ''' <summary>
        ''' Each row pairs a subject (Fk_Disciplina) with a training component and an option group.
        ''' The regular-side subject query reads a missing option group as 0 through COALESCE.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "MatrizCurricular", "Pk_MatrizCurricular", "Fk_Disciplina", "Fk_ComponenteFormacao", "Fk_GrupoOpcaoDisciplinar")
        Public Shared ReadOnly Pk_MatrizCurricularColumn As TableSchema.TableColumn = Schema("Pk_MatrizCurricular")
        Public Shared ReadOnly Fk_DisciplinaColumn As TableSchema.TableColumn = Schema("Fk_Disciplina")
        Public Shared ReadOnly Fk_ComponenteFormacaoColumn As TableSchema.TableColumn = Schema("Fk_ComponenteFormacao")
        Public Shared ReadOnly Fk_GrupoOpcaoDisciplinarColumn As TableSchema.TableColumn = Schema("Fk_GrupoOpcaoDisciplinar")

        ''' <summary>
        ''' Columns repeats three of the fields above under shorter names. Both refer to the same
        ''' Schema entries, so either can be used in a Select or Where.
        ''' </summary>
        Public Class Columns
            Public Shared ReadOnly Fk_Disciplina As TableSchema.TableColumn = Schema("Fk_Disciplina")
            Public Shared ReadOnly Fk_ComponenteFormacao As TableSchema.TableColumn = Schema("Fk_ComponenteFormacao")
            Public Shared ReadOnly Fk_GrupoOpcaoDisciplinar As TableSchema.TableColumn = Schema("Fk_GrupoOpcaoDisciplinar")
        End Class
    End Class

End Namespace

Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    Public Class MatrizCurricular
        ''' <summary>
        ''' Schema declares four columns, and each one is exposed as an outer ...Column field, read
        ''' from Schema in source order.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "MatrizCurricular", "Pk_MatrizCurricular", "Fk_Disciplina", "Fk_GrupoOpcaoDisciplinar", "Ordem")
        Public Shared ReadOnly Pk_MatrizCurricularColumn As TableSchema.TableColumn = Schema("Pk_MatrizCurricular")
        Public Shared ReadOnly Fk_DisciplinaColumn As TableSchema.TableColumn = Schema("Fk_Disciplina")
        Public Shared ReadOnly Fk_GrupoOpcaoDisciplinarColumn As TableSchema.TableColumn = Schema("Fk_GrupoOpcaoDisciplinar")
        Public Shared ReadOnly OrdemColumn As TableSchema.TableColumn = Schema("Ordem")

        ''' <summary>
        ''' Fk_Disciplina and Ordem are exposed twice. These fields index the same names as
        ''' Fk_DisciplinaColumn and OrdemColumn, so both forms refer to the same columns.
        ''' </summary>
        Public Class Columns
            Public Shared ReadOnly Fk_Disciplina As TableSchema.TableColumn = Schema("Fk_Disciplina")
            Public Shared ReadOnly Ordem As TableSchema.TableColumn = Schema("Ordem")
        End Class
    End Class

End Namespace

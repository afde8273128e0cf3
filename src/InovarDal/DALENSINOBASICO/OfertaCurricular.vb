Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    Public Class OfertaCurricular
        ''' <summary>
        ''' Of the three columns, two are outer fields and Fk_Turma is reached only through Columns.
        ''' All three are read from Schema by exact name.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "OfertaCurricular", "Pk_OfertaCurricular", "Fk_MatrizCurricular", "Fk_Turma")
        Public Shared ReadOnly Pk_OfertaCurricularColumn As TableSchema.TableColumn = Schema("Pk_OfertaCurricular")
        Public Shared ReadOnly Fk_MatrizCurricularColumn As TableSchema.TableColumn = Schema("Fk_MatrizCurricular")

        Public Class Columns
            Public Shared ReadOnly Fk_Turma As TableSchema.TableColumn = Schema("Fk_Turma")
        End Class
    End Class

End Namespace

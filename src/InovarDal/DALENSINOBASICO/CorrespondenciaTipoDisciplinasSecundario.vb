Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    ''' <summary>
    ''' Schema is declared before the column fields because shared initializers run in source order
    ''' and each column field indexes Schema by a name given to its constructor.
    ''' </summary>
    Public Class CorrespondenciaTipoDisciplinasSecundario
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "CorrespondenciaTipoDisciplinasSecundario", "Fk_MatrizCurricular", "Fk_TipoDisciplina")
        Public Shared ReadOnly Fk_MatrizCurricularColumn As TableSchema.TableColumn = Schema("Fk_MatrizCurricular")
        Public Shared ReadOnly Fk_TipoDisciplinaColumn As TableSchema.TableColumn = Schema("Fk_TipoDisciplina")
    End Class

End Namespace

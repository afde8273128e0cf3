Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    Public Class DistribuicaoCurricular
        ''' <summary>
        ''' Built with DB.Provider, so these columns belong to the vocational (Profissional)
        ''' database; each column field must be declared after Schema, which it indexes.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "DistribuicaoCurricular", "Pk_DistribuicaoCurricular", "Fk_MatrizCurricular")
        Public Shared ReadOnly Pk_DistribuicaoCurricularColumn As TableSchema.TableColumn = Schema("Pk_DistribuicaoCurricular")
        Public Shared ReadOnly Fk_MatrizCurricularColumn As TableSchema.TableColumn = Schema("Fk_MatrizCurricular")
    End Class

End Namespace

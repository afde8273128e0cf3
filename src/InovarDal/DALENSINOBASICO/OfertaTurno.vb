Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    Public Class OfertaTurno
        ''' <summary>
        ''' Both columns are outer fields. They index Schema, so Schema must stay declared first.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "OfertaTurno", "Pk_OfertaTurno", "Fk_OfertaCurricular")
        Public Shared ReadOnly Pk_OfertaTurnoColumn As TableSchema.TableColumn = Schema("Pk_OfertaTurno")
        Public Shared ReadOnly Fk_OfertaCurricularColumn As TableSchema.TableColumn = Schema("Fk_OfertaCurricular")
    End Class

End Namespace

Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    Public Class OfertaProfessor
        ''' <summary>
        ''' Fk_OfertaTurno is an outer field, while Fk_Professor and Activo are reached through
        ''' Columns. All three are looked up in Schema by name.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "OfertaProfessor", "Fk_OfertaTurno", "Fk_Professor", "Activo")
        Public Shared ReadOnly Fk_OfertaTurnoColumn As TableSchema.TableColumn = Schema("Fk_OfertaTurno")

        Public Class Columns
            Public Shared ReadOnly Fk_Professor As TableSchema.TableColumn = Schema("Fk_Professor")
            Public Shared ReadOnly Activo As TableSchema.TableColumn = Schema("Activo")
        End Class
    End Class

End Namespace

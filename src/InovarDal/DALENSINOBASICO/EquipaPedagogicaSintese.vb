Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    ''' <summary>
    ''' Table schema with four columns on the EnsinoBasico provider, reached only through the nested
    ''' Columns class.
    ''' </summary>
    Public Class EquipaPedagogicaSintese
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "EquipaPedagogicaSintese", "Fk_Matricula", "Periodo", "ApreciacaoGlobal", "MedidasApoio")

        ''' <summary>
        ''' Reading a field here first initialises Columns, whose initializers index the outer
        ''' Schema and so initialise the outer class as well.
        ''' </summary>
        Public Class Columns
            Public Shared ReadOnly Fk_Matricula As TableSchema.TableColumn = Schema("Fk_Matricula")
            Public Shared ReadOnly Periodo As TableSchema.TableColumn = Schema("Periodo")
            Public Shared ReadOnly ApreciacaoGlobal As TableSchema.TableColumn = Schema("ApreciacaoGlobal")
            Public Shared ReadOnly MedidasApoio As TableSchema.TableColumn = Schema("MedidasApoio")
        End Class
    End Class

End Namespace

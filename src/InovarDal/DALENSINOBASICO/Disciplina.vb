Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    ''' <summary>
    ''' Column handles of the Disciplina table on the EnsinoBasico provider, one field for each of
    ''' the four names the table is built with.
    ''' </summary>
    Public Class Disciplina
        ''' <summary>
        ''' Schema must stay above the column fields: shared initializers run top to bottom, and
        ''' each field below reads Schema.
        ''' </summary>
        Public Shared ReadOnly Schema As New TableSchema.Table(DB.Provider, "Disciplina", "Pk_Disciplina", "NomeExtenso", "NomeReduzido", "Sigla")
        Public Shared ReadOnly Pk_DisciplinaColumn As TableSchema.TableColumn = Schema("Pk_Disciplina")
        Public Shared ReadOnly NomeExtensoColumn As TableSchema.TableColumn = Schema("NomeExtenso")
        Public Shared ReadOnly NomeReduzidoColumn As TableSchema.TableColumn = Schema("NomeReduzido")
        Public Shared ReadOnly SiglaColumn As TableSchema.TableColumn = Schema("Sigla")
    End Class

End Namespace

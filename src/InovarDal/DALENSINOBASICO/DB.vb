Imports SubSonic

Namespace Global.InovarDal.DALENSINOBASICO

    ''' <summary>
    ''' The regular subsystem's provider: its tables read the EnsinoBasico connection string.
    ''' </summary>
    Public NotInheritable Class DB
        Public Const Provider As String = "EnsinoBasico"

        Public Shared Function [Select](ParamArray columns As TableSchema.TableColumn()) As [Select]
            Return New [Select](columns)
        End Function

        Public Shared Function [Select](ParamArray aggregates As Aggregate()) As [Select]
            Return New [Select](aggregates)
        End Function
    End Class

End Namespace

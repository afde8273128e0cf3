Imports SubSonic

Namespace Global.InovarProfissionalDAL.DAL

    ''' <summary>
    ''' The vocational subsystem's provider: its tables read the Profissional connection string.
    ''' </summary>
    Public NotInheritable Class DB
        Public Const Provider As String = "Profissional"

        Public Shared Function [Select](ParamArray columns As TableSchema.TableColumn()) As [Select]
            Return New [Select](columns)
        End Function

        Public Shared Function [Select](ParamArray aggregates As Aggregate()) As [Select]
            Return New [Select](aggregates)
        End Function
    End Class

End Namespace

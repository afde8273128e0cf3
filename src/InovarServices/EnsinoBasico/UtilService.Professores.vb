Imports Dapper

Namespace Global.InovarServices.EnsinoBasico

    Partial Public Class UtilService

        ''' <summary>
        ''' Teacher id -> name, from the regular subsystem's teachers. Ids with no row are absent; an
        ''' empty id list gives an empty dictionary without a query.
        ''' </summary>
        Public Shared Function HashNomesProfessores(idsProfessores As IEnumerable(Of Integer)) As Dictionary(Of Integer, String)
            Dim retorno As New Dictionary(Of Integer, String)
            If idsProfessores Is Nothing OrElse Not idsProfessores.Any Then Return retorno
            Using cn = EscolaDb.Abrir(EscolaDb.REGULAR)
                For Each p In cn.Query(Of NomeSigla)("SELECT Pk_Professor AS Id, Nome FROM Professor WHERE Pk_Professor = ANY(@ids)",
                                                     New With {.ids = idsProfessores.Distinct.ToArray})
                    retorno(p.Id) = If(p.Nome, "")
                Next
            End Using
            Return retorno
        End Function

    End Class

End Namespace

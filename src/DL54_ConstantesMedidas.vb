''' <summary>
''' Constants of the measures.
''' </summary>
Public Class DL54_ConstantesMedidas

    ''' <summary>
    ''' Internal codes (CodigoInterno) of the official measures that the rules name.
    ''' </summary>
    Public Class COD_INTERNO
        Public Const ADAPTACOES_SIGNIFICATIVAS_CURRICULO As Integer = DL54_MedidasService.CodInternoAdaptacoesSignificativas
        Public Const PIT As Integer = DL54_MedidasService.CodInternoPIT
        Public Const ENSINO_ESTRUTURADO As Integer = DL54_MedidasService.CodInternoEnsinoEstruturado
        Public Const AUTONOMIA_PESSOAL_SOCIAL_ORIENTACAO_PROF As Integer = DL54_MedidasService.CodInternoAutonomiaPessoalSocial
    End Class

End Class

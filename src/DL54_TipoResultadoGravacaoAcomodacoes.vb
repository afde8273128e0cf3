''' <summary>
''' Four result kinds, numbered implicitly from Nenhum as 0 to GravouEliminouProcesso as 3.
''' </summary>
Public Enum DL54_TipoResultadoGravacaoAcomodacoes

    Nenhum
    Gravou
    GravouCriouProcesso
    GravouEliminouProcesso

End Enum

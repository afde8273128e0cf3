''' <summary>
''' Processo filter choices, numbered implicitly: Nenhum 0, ComRelatorios 1, ComMedidasValidadas 2.
''' </summary>
Public Enum ProcessoTipoFiltroEnum
    Nenhum
    ComRelatorios
    ComMedidasValidadas
End Enum

''' <summary>
''' Processo states with explicit values: Aceite 0, Rejeitado 1, Submetido 2.
''' </summary>
Public Enum DL54_ProcessoEstado
    Aceite = 0
    Rejeitado = 1
    Submetido = 2
End Enum

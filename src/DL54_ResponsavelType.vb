''' <summary>
''' IdTipo of a process's responsible: those implementing the measures (RTP) or drawing up the PIT.
''' </summary>
Public Enum DL54_ResponsavelType
    ResponsaveisImplementacaoMedidasRTP = 1
    ResponsaveisImplementacaoMedidasPIT = 2
End Enum

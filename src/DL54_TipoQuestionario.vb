''' <summary>
''' The three documents of a process; the values are the Tipo stored with the questionnaire answers.
''' </summary>
Public Enum DL54_TipoQuestionario
    RTP = 1
    PEI = 2
    PIT = 3
End Enum

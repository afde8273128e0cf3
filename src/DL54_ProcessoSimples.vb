''' <summary>
''' Summary record of one student's process: ids, plan flags, guardian approval and the approval
''' date.
''' </summary>
Public Class DL54_ProcessoSimples
    Public Property Id As Integer

    Public Property IdSinalizacao As Integer

    Public Property IdAluno As Integer

    Public Property RTP As Boolean

    Public Property NSE As Boolean

    Public Property PEI As Boolean

    Public Property PIT As Boolean

    ''' <summary>
    ''' Nullable, so Nothing is a third state besides True and False.
    ''' </summary>
    Public Property RTPAprovadoPorEE As Boolean?

    Public Property Homologacao As Date?

    Public Property RTP_ReduzTurma As Boolean
End Class

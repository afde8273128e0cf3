''' <summary>
''' Flags for a full process's measures, from which the need for the three plans (RTP, PEI, PIT) is
''' derived.
''' </summary>
Public Class DL54_ProcessoCompletoEstadoMedidas

    Public Property MedidasAdicionais As Boolean = False
    Public Property MedidasSeletivas As Boolean = False
    Public Property AdaptacoesSignificativas As Boolean = False
    Public Property EnsinoEstruturado As Boolean = False
    Public Property DesenvolvimentoAutonomiaPessoalSocial As Boolean = False
    Public Property MedidaPIT As Boolean = False

    ''' <summary>
    ''' True when selective or additional measures exist.
    ''' </summary>
    Public ReadOnly Property RTP As Boolean
        Get
            If MedidasSeletivas = False AndAlso MedidasAdicionais = False Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property PEI As Boolean
        Get
            Return AdaptacoesSignificativas
        End Get
    End Property

    ''' <summary>
    ''' Requires PEI, which means significant adaptations, as well as MedidaPIT. MedidaPIT alone
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property PIT As Boolean
        Get
            If PEI = False OrElse MedidaPIT = False Then Return False
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Pairs a TipoResultado value with an IdSinalizacao number, with constructors that set neither,
''' only the type, or both.
''' </summary>
Public Class DL54_ResultadoGravacaoAcomodacoes

    Public Property IdSinalizacao As Integer

    Public Property TipoResultado As DL54_TipoResultadoGravacaoAcomodacoes

    ''' <summary>
    ''' Leaves IdSinalizacao at 0 and TipoResultado at its type default.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' IdSinalizacao stays 0 here, so callers can't tell it from an explicit 0.
    ''' </summary>
    Public Sub New(ByVal tipo As DL54_TipoResultadoGravacaoAcomodacoes)
        Me.TipoResultado = tipo
    End Sub

    Public Sub New(ByVal tipo As DL54_TipoResultadoGravacaoAcomodacoes, ByVal idSinalizacao As Integer)
        Me.TipoResultado = tipo
        Me.IdSinalizacao = idSinalizacao
    End Sub

End Class

''' <summary>
''' Tracks which of three measure categories are present as flags and turns them into category lists
''' or builds them from category ids. It can also merge with an already validated state.
''' </summary>
Public Class DL54_EstadoMedidas

    Public Property MedidasUniversais As Boolean = False
    Public Property MedidasAdicionais As Boolean = False
    Public Property MedidasSeletivas As Boolean = False

    Public ReadOnly Property TemSelectivasOuAdicionais As Boolean
        Get
            If MedidasSeletivas = False AndAlso MedidasAdicionais = False Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property TemMedidas As Boolean
        Get
            If MedidasUniversais = False AndAlso TemSelectivasOuAdicionais = False Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Merging with validated state raises categories. Any validated measure turns on universal
    ''' measures, and validated selective or additional measures turn on selective ones. Additional
    ''' measures come only from this instance. For example, this {none} with validated {adicionais}
    ''' gives {universais, seletivas}. jaValidadas must not be Nothing.
    ''' </summary>
    Public Function GetEstadoComValidadas(ByVal jaValidadas As DL54_EstadoMedidas) As DL54_EstadoMedidas
        Dim universais As Boolean = (MedidasUniversais OrElse jaValidadas.TemMedidas)
        Dim selectivas As Boolean = (MedidasSeletivas OrElse jaValidadas.TemSelectivasOuAdicionais)
        Dim adicionais As Boolean = MedidasAdicionais
        Return New DL54_EstadoMedidas() With {
                .MedidasUniversais = universais,
                .MedidasSeletivas = selectivas,
                .MedidasAdicionais = adicionais
            }
    End Function

    ''' <summary>
    ''' Adds categories in a fixed order, universal then selective then additional, and returns an
    ''' empty list when no flag is set.
    ''' </summary>
    Public Function GetAsCategorias() As List(Of DL54_Medida_Categoria)
        Dim lst As New List(Of DL54_Medida_Categoria)

        If MedidasUniversais Then lst.Add(DL54_Medida_Categoria.Universais)
        If MedidasSeletivas Then lst.Add(DL54_Medida_Categoria.Seletivas)
        If MedidasAdicionais Then lst.Add(DL54_Medida_Categoria.Adicionais)

        Return lst
    End Function

    Public Shared Function FromIdsCategorias(ByVal ids As List(Of Integer)) As DL54_EstadoMedidas
        Dim estado As New DL54_EstadoMedidas()
        ' Nothing or an empty list gives a state with all flags False. Ids that match no category
        ' are ignored.
        If ids Is Nothing OrElse ids.Any = False Then Return estado

        estado.MedidasUniversais = ids.Contains(DL54_Medida_Categoria.Universais.Id)
        estado.MedidasSeletivas = ids.Contains(DL54_Medida_Categoria.Seletivas.Id)
        estado.MedidasAdicionais = ids.Contains(DL54_Medida_Categoria.Adicionais.Id)

        Return estado
    End Function

End Class

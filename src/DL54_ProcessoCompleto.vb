Imports InovarDal.IdentOrmModel
Imports InovarServices.DALDTOs

''' <summary>
''' A process with its referral, measures, documents (RTP, PEI, PIT answers), responsibles and internships,
''' as DL54_Service.BuildProcessoCompleto reads it and SaveProcessoCompleto writes it.
''' </summary>
Public Class DL54_ProcessoCompleto
    Public Property Id As Integer
    Public Property Ativo As Boolean
    ''' <summary>
    ''' Set by BuildProcessoCompleto even when there is no process row; the other members then keep
    ''' their defaults.
    ''' </summary>
    Public Property Sinalizacao As DL54_Sinalizacao
    Public Property Fundamentacao As String
    Public Property EstrategiasDificuldades As String
    Public Property IneficienciaMedidas As String
    Public Property Homologacao As Date?
    Public Property RTPAprovadoPorEE As Boolean?
    Public Property RTPAprovadoPorEEData As Date?
    Public Property TemRTP As Boolean
    Public Property TemPEI As Boolean
    Public Property TemPIT As Boolean
    Public Property Medidas As New List(Of DL54_ProcessoMedidas)
    Public Property EstadoMedidas As New DL54_ProcessoCompletoEstadoMedidas
    ''' <summary>
    ''' The first questionnaire answer of the matching type, or Nothing when there is none; PEI and
    ''' PIT are filled the same way.
    ''' </summary>
    Public Property RTP As DL54_QuestionarioRespostas
    Public Property PEI As DL54_QuestionarioRespostas
    Public Property PIT As DL54_QuestionarioRespostas
    ''' <summary>
    ''' Responsibles are split by DL54_ResponsavelType: RTP ones here, PIT ones in ResponsaveisPIT.
    ''' </summary>
    Public Property ResponsaveisImplementacaoMedidas As New List(Of DTOElemento)
    Public Property ResponsaveisPIT As New List(Of DTOElemento)
    Public Property Estagios As New List(Of DL54_Estagio)
    ''' <summary>
    ''' True when any of the process's RTP, PEI or PIT flags is.
    ''' </summary>
    Public Property TemRelatoriosAssociados As Boolean
    Public Property TemMedidasValidadas As Boolean
    ''' <summary>
    ''' RTPAprovadoPorEE with Nothing read as False.
    ''' </summary>
    Public Property IsAprovadoEE As Boolean
End Class

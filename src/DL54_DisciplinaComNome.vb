''' <summary>
''' Wraps a subject's identity triple together with its full name, short name, abbreviation and a
''' list of shift-offering ids.
''' </summary>
Public Class DL54_DisciplinaComNome

    Public Property Disciplina As DL54_Disciplina
    Public Property NomeExtenso As String
    Public Property NomeReduzido As String
    Public Property Sigla As String
    Public Property IdsOfertaTurnos As List(Of Integer)

    ''' <summary>
    ''' Delegates to the full constructor with a new empty list, so IdsOfertaTurnos is never Nothing
    ''' on this path.
    ''' </summary>
    Public Sub New(id As Integer, idGrupo As Integer, idTipo As Integer, nomeExtenso As String, nomeReduzido As String, sigla As String)
        Me.New(id, idGrupo, idTipo, nomeExtenso, nomeReduzido, sigla, New List(Of Integer))
    End Sub

    Public Sub New(id As Integer, idGrupo As Integer, idTipo As Integer, nomeExtenso As String, nomeReduzido As String, sigla As String, idsOfertasTurnos As List(Of Integer))
        Me.NomeExtenso = nomeExtenso
        Me.NomeReduzido = nomeReduzido
        Me.IdsOfertaTurnos = idsOfertasTurnos
        Me.Sigla = sigla
        ' Only id, idGrupo and idTipo go into the inner DL54_Disciplina, so two instances with
        ' different names still compare equal through Disciplina.
        Me.Disciplina = New DL54_Disciplina(id, idGrupo, idTipo)
    End Sub

End Class

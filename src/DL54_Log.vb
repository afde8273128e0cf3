''' <summary>
''' Carries one log entry: group, type, description, timestamp and user. The shorter constructors
''' chain to the five-argument one and fill an omitted group and type with empty strings.
''' GrupoReduzido is not set by any constructor.
''' </summary>
Public Class DL54_Log
    Public Property Grupo As String
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Data As DateTime
    Public Property User As String
    Public Property GrupoReduzido As String
    Public Sub New(descricao As String, data As Date, user As String)
        Me.New("", descricao, data, user)
    End Sub
    Public Sub New(tipo As String, descricao As String, data As Date, user As String)
        Me.New("", tipo, descricao, data, user)
    End Sub
    Public Sub New(grupo As String, tipo As String, descricao As String, data As Date, user As String)
        Me.Grupo = grupo
        Me.Tipo = tipo
        Me.Descricao = descricao
        Me.Data = data
        Me.User = user
    End Sub
End Class

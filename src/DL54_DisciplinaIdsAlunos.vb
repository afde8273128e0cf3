''' <summary>
''' Identifies a subject by three integers and compares or keys subjects by all three together.
''' DL54_DisciplinaIdsAlunos adds the student ids for the same subject.
''' </summary>
Public Class DL54_Disciplina

    Public Property Id As Integer
    Public Property IdGrupo As Integer
    Public Property IdTipo As Integer

    Public Sub New(id As Integer, idGrupo As Integer, idTipo As Integer)
        Me.Id = id
        Me.IdGrupo = idGrupo
        Me.IdTipo = idTipo
    End Sub

    ''' <summary>
    ''' Returns False for Nothing and otherwise reuses the three-integer overload, so both overloads
    ''' apply the same rule.
    ''' </summary>
    Public Function IsEqual(d As DL54_Disciplina) As Boolean
        If d Is Nothing OrElse IsEqual(d.Id, d.IdGrupo, d.IdTipo) = False Then Return False
        Return True
    End Function

    Public Function IsEqual(id As Integer, idGrupo As Integer, idTipo As Integer) As Boolean
        If Me.Id <> id OrElse Me.IdGrupo <> idGrupo OrElse Me.IdTipo <> idTipo Then Return False
        Return True
    End Function

    Public Function GetCompareKey() As String
        Return GetCompareKey(Me.Id, Me.IdGrupo, Me.IdTipo)
    End Function

    Public Shared Function GetCompareKey(id As Integer, idGrupo As Integer, idTipo As Integer) As String
        ' Builds a string key joined with "#", e.g. (12, 3, 1) gives "12#3#1", usable as a
        ' dictionary key where object identity would not match.
        Return id & "#" & idGrupo & "#" & idTipo
    End Function


End Class

Public Class DL54_DisciplinaIdsAlunos
    Inherits DL54_Disciplina

    Public Property IdsAlunos As List(Of Integer)

    Public Sub New(id As Integer, idGrupo As Integer, idTipo As Integer, idsAlunos As List(Of Integer))
        MyBase.New(id, idGrupo, idTipo)
        Me.IdsAlunos = idsAlunos
    End Sub

End Class

' Identifies a class within an application by year, class id and names, and gives a composite key
' for grouping across applications.
Imports InovarMais.Core.Shared

Public Class DL54_Turma

    Public Property Aplicacao As AppItem = AppItem.Inovar
    Public Property IdAno As Integer = 0
    Public Property Ano As String = ""
    Public Property IdTurma As Integer = 0
    Public Property Turma As String = ""
    Public Property NomeTurmaComAno As String = ""

    ''' <summary>
    ''' Combines the numeric application value with IdTurma. For example, an application with value
    ''' 2 and class 15 gives "2#15", so equal class ids from different applications stay apart.
    ''' </summary>
    Public ReadOnly Property KeyIdAppIdTurma() As String
        Get
            Return CInt(Aplicacao) & "#" & IdTurma
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal aplicacao As AppItem, ByVal idAno As Integer, ByVal ano As String, ByVal idTurma As Integer, ByVal turma As String, ByVal nomeTurmaComAno As String)
        Me.Aplicacao = aplicacao
        Me.IdAno = idAno
        Me.Ano = ano
        Me.IdTurma = idTurma
        Me.Turma = turma
        Me.NomeTurmaComAno = nomeTurmaComAno
    End Sub

    ''' <summary>
    ''' Derives the display name as year, a space, then class. For example, "7" and "A" give "7 A".
    ''' </summary>
    Public Sub New(ByVal aplicacao As AppItem, ByVal idAno As Integer, ByVal ano As String, ByVal idTurma As Integer, ByVal turma As String)
        Me.New(aplicacao, idAno, ano, idTurma, turma, ano & " " & turma)
    End Sub

    ''' <summary>
    ''' Uses the same year-separator-class format, with the separator defaulting to a single space.
    ''' </summary>
    Private Function GetNomeTurmaComAno(Optional ByVal separator As String = " ") As String
        Return Ano & separator & Turma
    End Function

    ''' <summary>
    ''' app is compared against the integer value of Aplicacao, so callers pass the numeric code.
    ''' </summary>
    Public Function IsEqual(ByVal idTurma As Integer, ByVal app As Integer) As Boolean
        If Me.IdTurma <> idTurma OrElse CInt(Aplicacao) <> app Then Return False
        Return True
    End Function

End Class

' Holds one team member's record: the link to a user, the start and end of the role, and whether
' the member coordinates the team.
Imports InovarMais.Core
Imports InovarDal

Public Class DL54_EquipaEMAEI
    Public Property Id As Integer
    Public Property IDUtilizador As Integer
    Public Property Nome As String
    Public Property Inicio As Date
    Public Property Termo As Date
    Public Property IsCoordenador As Boolean

    ''' <summary>
    ''' Nome is not set here and stays Nothing until assigned separately.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal idUser As Integer, ByVal inicio As Date, termo As Date, isCoordenador As Boolean)
        Me.Id = id
        Me.IDUtilizador = idUser
        Me.Inicio = inicio
        Me.Termo = termo
        Me.IsCoordenador = isCoordenador
    End Sub

End Class

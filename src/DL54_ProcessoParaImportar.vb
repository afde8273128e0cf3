' A student's process in a class, extended with flags for which plans and sub-measures to import
' and the current process state.
Imports InovarMais.Core.Shared

Public Class DL54_ProcessoParaImportar
    Inherits DL54_ProcessoAlunoTurma

    Public Property ImportarRTP As Boolean

    Public Property ImportarPEI As Boolean

    Public Property ImportarPIT As Boolean

    Public Property Estado As DL54_ProcessoEstado

    Public Property TemSubMedidas As Boolean

    Public Property ImportarSubMedidas As Boolean

    ''' <summary>
    ''' Passes everything to the base class. The import flags start False and Estado starts as
    ''' Nothing until they are set.
    ''' </summary>
    Public Sub New(ByVal processo As DL54_ProcessoSimples, ByVal dadosTurma As DL54_Turma, ByVal nomeAluno As String, ByVal numProcesso As Integer)
        MyBase.New(processo, dadosTurma, nomeAluno, numProcesso)
    End Sub

End Class

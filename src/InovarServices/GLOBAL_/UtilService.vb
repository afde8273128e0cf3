Imports InovarServices.DALDTOs

Namespace Global.InovarServices.GLOBAL_

    ''' <summary>
    ''' The period an age is measured for: Anual measures it at the end of the calendar year in
    ''' which the school year starts.
    ''' </summary>
    Public Enum Periodo
        Anual = 1
    End Enum

    Public Class UtilService

        ''' <summary>
        ''' The enrolment situations that count as enrolled in a class: active, and finished with
        ''' the data kept in the application. Transferred and annulled enrolments do not count.
        ''' </summary>
        Public Function GetSituacoesMatriculado() As Integer()
            Return {DTOAlunoDaTurmaEDisciplina.Situacao.Activo, DTOAlunoDaTurmaEDisciplina.Situacao.Concluido_com_dados_na_Aplicação}
        End Function

        ''' <summary>
        ''' The text as an integer, 0 when it is not one.
        ''' </summary>
        Public Function CInteger(valor As String) As Integer
            Dim r As Integer
            If Integer.TryParse(valor, r) Then Return r
            Return 0
        End Function

        ''' <summary>
        ''' Age in whole years on dataReferencia.
        ''' </summary>
        Public Function CalculaIdade(dataNascimento As Date, dataReferencia As Date) As Integer
            Dim idade = dataReferencia.Year - dataNascimento.Year
            If dataReferencia < dataNascimento.AddYears(idade) Then idade -= 1
            Return idade
        End Function

        ''' <summary>
        ''' Age for a period of the school year anoLetivo (Anual: on 31 December of anoLetivo).
        ''' </summary>
        Public Function CalculaIdade(dataNascimento As Date, periodo As Periodo, anoLetivo As Integer, idAnoAluno As Integer) As Integer
            Return CalculaIdade(dataNascimento, New Date(anoLetivo, 12, 31))
        End Function

    End Class

End Namespace

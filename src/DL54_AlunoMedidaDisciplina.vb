''' <summary>
''' Holds one student-and-subject pairing's measure record: the teacher, the first-flag and
''' last-change timestamps and an accommodation count, all set by the constructor, while the measure
''' itself is assigned afterwards.
''' </summary>
Public Class DL54_AlunoMedidaDisciplina
    Public Property Medida As DL54_Medida
    Public Property DadosAlunoEDisciplina As DadosAlunoDisciplina
    Public Property DataPrimeiraSinalizacao As DateTime
    Public Property DataUltimaAlteracao As DateTime
    Public Property Professor As String
    ''' <summary>
    ''' The constructor stores this count as given, without any range check, so zero or negative
    ''' values are kept.
    ''' </summary>
    Public Property TotalAcomodacoes As Integer
    Public Property IsEnabled As Boolean = False

    ''' <summary>
    ''' Medida is not set here and stays Nothing until assigned. IsEnabled starts False.
    ''' </summary>
    Public Sub New(dadosAlunoEDisciplina As DadosAlunoDisciplina, professor As String, primeiraData As DateTime, ultimaData As DateTime, total As Integer)
        Me.DadosAlunoEDisciplina = dadosAlunoEDisciplina
        Me.Professor = professor
        Me.DataPrimeiraSinalizacao = primeiraData
        Me.DataUltimaAlteracao = ultimaData
        Me.TotalAcomodacoes = total
    End Sub
End Class

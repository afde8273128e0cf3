Imports Dapper
Imports InovarProfissionalDAL.DALDTOs
Imports InovarServices

Namespace Global.InovarProfissionalDAL.DALDTOs

    Public Class DTOAlunosDaDisciplinaDoProfessor
        Public Property FK_Aluno As Integer
        Public Property IDMatricula As Integer
        Public Property NomeAluno As String
        Public Property NumOrdem As Integer
        Public Property Processo As Integer
    End Class

    ''' <summary>
    ''' A subject's qualitative evaluation in an intercalar synthesis.
    ''' </summary>
    Public Class DTOAvaliacaoQualitativaIntercalar
    End Class

    ''' <summary>
    ''' A global intercalar synthesis; key 0 and empty text when none is stored.
    ''' </summary>
    Public Class DTOSinteseIntercalarGlobal
        Public _PKSinteseIntercalarGlobal As Integer
        Public _Observacoes As String = ""
    End Class

End Namespace

Namespace Global.InovarProfissionalDAL

    Public Class ProfessorWebServise

        ''' <summary>
        ''' The students of a vocational class for the class director's global synthesis: one row
        ''' per enrolment with a line in situation 1 (enrolled in teaching), in class order.
        ''' </summary>
        Public Function DaListaAlunosProfessorDirectorTurmaSintesesGlobais(idTurma As Integer) As List(Of DTOAlunosDaDisciplinaDoProfessor)
            Using cn = EscolaDb.Abrir(EscolaDb.PROFISSIONAL)
                Return cn.Query(Of DTOAlunosDaDisciplinaDoProfessor)("SELECT m.Fk_Aluno, m.Pk_Matricula AS IDMatricula FROM Matricula m " &
                    "JOIN LinhaMatricula lm ON lm.Fk_Matricula = m.Pk_Matricula JOIN OfertaTurno ot ON ot.Pk_OfertaTurno = lm.Fk_OfertaTurno " &
                    "JOIN OfertaCurricular oc ON oc.Pk_OfertaCurricular = ot.Fk_OfertaCurricular WHERE oc.Fk_Turma = @idTurma AND lm.Fk_SituacaoMatricula = 1 " &
                    "GROUP BY m.Fk_Aluno, m.Pk_Matricula ORDER BY MIN(COALESCE(m.NumeroOrdemTurma, 0)), m.Pk_Matricula", New With {idTurma}).ToList()
            End Using
        End Function

    End Class

    Public Class ProfessorService

        ''' <summary>
        ''' The key of the student's global synthesis in the class and period, 0 when none.
        ''' </summary>
        Public Function DaPKEquipaPedagogicaSinteses(idAluno As Integer, idTurma As Integer, periodo As Integer) As Integer
            Using cn = EscolaDb.Abrir(EscolaDb.PROFISSIONAL)
                Return cn.ExecuteScalar(Of Integer?)("SELECT MIN(Pk_EquipaPedagogicaSinteses) FROM EquipaPedagogicaSintese WHERE Fk_Aluno = @idAluno AND Fk_Turma = @idTurma AND Periodo = @periodo",
                                                     New With {idAluno, idTurma, periodo}).GetValueOrDefault()
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Intercalar syntheses of vocational enrolments, per evaluation moment (table SinteseIntercalar;
    ''' Tipo 1 is the global synthesis).
    ''' </summary>
    Public Class SintesesIntercalaresService

        Private Const TIPO_GLOBAL As Integer = 1

        Public Function GetDadosSinteseGlobalIntercalar(idMomentoAvaliacao As String, idMatricula As Integer, idAluno As Integer, idTurma As Integer, tipo As Integer) As DTOSinteseIntercalarGlobal
            Using cn = EscolaDb.Abrir(EscolaDb.PROFISSIONAL)
                Dim r = cn.Query(Of Tuple(Of Integer, String))("SELECT Pk_SinteseIntercalar AS Item1, Observacoes AS Item2 FROM SinteseIntercalar WHERE Fk_MomentoAvaliacao = @idMomentoAvaliacao " &
                    "AND Fk_Matricula = @idMatricula AND Fk_Aluno = @idAluno AND Fk_Turma = @idTurma AND Tipo = @tipo ORDER BY 1 LIMIT 1",
                    New With {idMomentoAvaliacao, idMatricula, idAluno, idTurma, tipo}).FirstOrDefault()
                If r Is Nothing Then Return New DTOSinteseIntercalarGlobal
                Return New DTOSinteseIntercalarGlobal With {._PKSinteseIntercalarGlobal = r.Item1, ._Observacoes = If(r.Item2, "")}
            End Using
        End Function

        ''' <summary>
        ''' Saves the global synthesis text of the moment: inserts it when pkSintese is 0, else
        ''' updates that row.
        ''' </summary>
        Public Sub SaveSinteseGlobal(pkSintese As Integer, avaliacoes As List(Of DTOAvaliacaoQualitativaIntercalar), idAluno As Integer, idTurma As Integer, idMatricula As Integer, idMomentoAvaliacao As String, observacoes As String, utilizador As String)
            Dim p = New With {pkSintese, idAluno, idTurma, idMatricula, idMomentoAvaliacao, observacoes, utilizador, .tipo = TIPO_GLOBAL}
            Using cn = EscolaDb.Abrir(EscolaDb.PROFISSIONAL)
                If pkSintese = 0 Then
                    cn.Execute("INSERT INTO SinteseIntercalar (Tipo, Fk_MomentoAvaliacao, Fk_Matricula, Fk_Aluno, Fk_Turma, Observacoes, Utilizador) " &
                               "VALUES (@tipo, @idMomentoAvaliacao, @idMatricula, @idAluno, @idTurma, @observacoes, @utilizador)", p)
                Else
                    cn.Execute("UPDATE SinteseIntercalar SET Observacoes = @observacoes, Utilizador = @utilizador WHERE Pk_SinteseIntercalar = @pkSintese", p)
                End If
            End Using
        End Sub

    End Class

End Namespace

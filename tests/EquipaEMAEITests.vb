Imports System.Threading

''' <summary>The EMAEI team, and the notices of a new referral to the class director and the EMAEI coordinator.</summary>
Public Class EquipaEMAEITests

    ''' <summary>
    ''' School year 2023 runs from 1 September to 31 August; the tests use it as both a membership
    ''' period and a query window.
    ''' </summary>
    Private Shared ReadOnly Ini2023 As New Date(2023, 9, 1)
    Private Shared ReadOnly Fim2023 As New Date(2024, 8, 31)

    Public Sub New()
        TestDb.Reset()
        ' Two users: one with no teacher id and one linked to teacher 20.
        TestDb.Exec("INSERT INTO utilizador (id, username, nome, idprofessor) VALUES (1, 'ana', 'Ana Silva', NULL), (2, 'rui', 'Rui Costa', 20)")
    End Sub

    ''' <summary>
    ''' Inserts directly, bypassing SaveEquipaEMAEI; rows added this way leave modifiedby unset,
    ''' which RecuperarDeAno_CopiaUtilizadoresExistentesUmaSoVez checks.
    ''' </summary>
    Private Shared Sub AddMembro(idUtilizador As Integer, inicio As Date, termo As Date, coordenador As Boolean)
        TestDb.Exec("INSERT INTO dl54_equipaemaei (idutilizador, inicio, termo, iscoordenador) VALUES (@u, @i, @t, @c)",
                    "u", idUtilizador, "i", inicio, "t", termo, "c", coordenador)
    End Sub

    ''' <summary>
    ''' Log descriptions for a year, in the order returned; the tests index them by position.
    ''' </summary>
    Private Shared Function Descricoes(anoLetivo As Integer) As List(Of String)
        Return DL54_ConfigLogService.GetLogs(anoLetivo).Select(Function(l) l.Descricao).ToList()
    End Function

    <Fact>
    Public Sub EquipaEMAEI_GuardaListaECoordenador()
        ' Id 0 marks a new member; the save fills in the generated id.
        Dim ana As New DL54.DL54_EquipaEMAEI(0, 1, Ini2023, Fim2023, True) With {.Nome = "Ana Silva"}
        Dim rui As New DL54.DL54_EquipaEMAEI(0, 2, New Date(2023, 10, 1), New Date(2024, 6, 30), False) With {.Nome = "Rui Costa"}
        DL54_EquipaEMAEIService.SaveEquipaEMAEI(ana, 2023, "admin", "127.0.0.1")
        DL54_EquipaEMAEIService.SaveEquipaEMAEI(rui, 2023, "admin", "127.0.0.1")

        Assert.True(ana.Id > 0 AndAlso rui.Id > ana.Id)
        ' Ordered by id so the check does not depend on the service's order.
        Dim equipa = DL54_EquipaEMAEIService.GetEquipaEMAEI(Ini2023, Fim2023).OrderBy(Function(x) x.Id).ToList()
        Assert.Equal({"Ana Silva", "Rui Costa"}, equipa.Select(Function(x) x.Nome))
        Assert.Equal({True, False}, equipa.Select(Function(x) x.IsCoordenador))
        ' 10 January 2024 lies in both periods, but only the first member is coordinator.
        Dim coord = DL54_EquipaEMAEIService.GetCoordenadorEMAEI(New Date(2024, 1, 10))
        Assert.Equal(ana.Id, coord.Id)
        Assert.Equal("Ana Silva", coord.Nome)
        Assert.Equal("Ana Silva", DL54_EquipaEMAEIService.GetNomeCoordenadorEMAEI(New Date(2024, 1, 10)))
    End Sub

    <Fact>
    Public Sub Gravacao_RegistaAdicaoDatasAlteradasERemocao()
        Dim rui As New DL54.DL54_EquipaEMAEI(0, 2, Ini2023, Fim2023, False) With {.Nome = "Rui Costa"}
        DL54_EquipaEMAEIService.SaveEquipaEMAEI(rui, 2023, "admin", "127.0.0.1")
        Assert.Equal({"Adicionado elemento permanente: Rui Costa"}, Descricoes(2023))

        ' Same id, other end date: the row is updated and the change logged.
        Dim id = rui.Id
        ' The same object, with its Id already set, so the next save updates the row instead of
        ' adding one.
        rui.Termo = New Date(2024, 3, 31)
        DL54_EquipaEMAEIService.SaveEquipaEMAEI(rui, 2023, "admin", "127.0.0.1")
        Assert.Equal(id, rui.Id)
        Assert.Equal(1L, TestDb.Scalar("SELECT count(*) FROM dl54_equipaemaei"))
        Assert.Equal(New Date(2024, 3, 31), TestDb.Scalar("SELECT termo FROM dl54_equipaemaei"))
        Assert.StartsWith("Alteradas as datas do elemento permanente 'Rui Costa'", Descricoes(2023)(1))

        ' Saved again unchanged: nothing more is logged.
        DL54_EquipaEMAEIService.SaveEquipaEMAEI(rui, 2023, "admin", "127.0.0.1")
        ' Two entries after three saves: an unchanged save logs nothing.
        Assert.Equal(2, Descricoes(2023).Count)

        ' The name is passed by the caller, not read from the row, and is what appears in the log
        ' entry.
        DL54_EquipaEMAEIService.DeleteEquipaEMAEI(id, "Rui Costa", False, 2023, "admin", "127.0.0.1")
        Assert.Equal(0L, TestDb.Scalar("SELECT count(*) FROM dl54_equipaemaei"))
        Assert.Equal("Removido elemento permanente: Rui Costa", Descricoes(2023)(2))
    End Sub

    <Fact>
    Public Sub GetEquipaEMAEI_SoPeriodosDentroDoIntervalo()
        AddMembro(1, Ini2023, Fim2023, True)
        AddMembro(2, New Date(2023, 8, 1), New Date(2023, 12, 31), False) ' starts before the year
        AddMembro(9, New Date(2024, 1, 1), New Date(2024, 2, 1), False)   ' no such user

        Dim equipa = DL54_EquipaEMAEIService.GetEquipaEMAEI(Ini2023, Fim2023).OrderBy(Function(x) x.IDUtilizador).ToList()
        ' A period that starts before the window is left out even though it overlaps it; the one
        ' for user 9 lies inside and is kept.
        Assert.Equal({1, 9}, equipa.Select(Function(x) x.IDUtilizador))
        Assert.Equal("Ana Silva", equipa(0).Nome)
        ' A member with no matching user is still listed, with a null name.
        Assert.Null(equipa(1).Nome)
        ' A window with no periods gives an empty list, not Nothing.
        Assert.Empty(DL54_EquipaEMAEIService.GetEquipaEMAEI(New Date(2020, 9, 1), New Date(2021, 8, 31)))
    End Sub

    <Fact>
    Public Sub Coordenador_SoNoSeuPeriodo()
        AddMembro(2, Ini2023, Fim2023, False)
        AddMembro(1, Ini2023, New Date(2023, 12, 31), True)

        ' The end date is inclusive: the coordinator still counts on 31 December.
        Assert.Equal(1, DL54_EquipaEMAEIService.GetCoordenadorEMAEI(New Date(2023, 12, 31)).IDUtilizador)
        Assert.Null(DL54_EquipaEMAEIService.GetCoordenadorEMAEI(New Date(2024, 1, 1)))
        ' With no coordinator the name comes back as an empty string, while GetCoordenadorEMAEI
        ' returns Nothing.
        Assert.Equal("", DL54_EquipaEMAEIService.GetNomeCoordenadorEMAEI(New Date(2024, 1, 1)))
    End Sub

    <Fact>
    Public Sub Pertenca_NaDataEHoje()
        Dim hoje = Date.Today
        ' Periods are set relative to today so the _Atual variants can be checked.
        AddMembro(1, hoje.AddDays(-10), hoje.AddDays(10), True)
        AddMembro(2, hoje.AddDays(-10), hoje, False)

        ' The time of day is ignored: the last day counts whole.
        Assert.True(DL54_EquipaEMAEIService.IsEquipaEMAEI(2, hoje.AddHours(18)))
        Assert.False(DL54_EquipaEMAEIService.IsEquipaEMAEI(2, hoje.AddDays(1)))
        Assert.False(DL54_EquipaEMAEIService.IsCoordenadorEMAEI(2, hoje))
        Assert.True(DL54_EquipaEMAEIService.IsCoordenadorEMAEI(1, hoje))
        ' With the third argument False, the coordinator is not counted even inside their period.
        Assert.False(DL54_EquipaEMAEIService.IsEquipaEMAEI(1, hoje, False))
        Assert.True(DL54_EquipaEMAEIService.IsEquipaEMAEI_Atual(2))
        Assert.True(DL54_EquipaEMAEIService.IsCoordenadorEMAEI_Atual(1))
        Assert.False(DL54_EquipaEMAEIService.IsCoordenadorEMAEI_Atual(2))
        ' The tuple is (member, coordinator); user 3 has no row, so both are false.
        Assert.Equal(Tuple.Create(True, True), DL54_EquipaEMAEIService.IsEquipaOuCoordenadorEMAEI_Atual(1))
        Assert.Equal(Tuple.Create(True, False), DL54_EquipaEMAEIService.IsEquipaOuCoordenadorEMAEI_Atual(2))
        Assert.Equal(Tuple.Create(False, False), DL54_EquipaEMAEIService.IsEquipaOuCoordenadorEMAEI_Atual(3))
    End Sub

    <Fact>
    Public Sub RecuperarDeAno_CopiaUtilizadoresExistentesUmaSoVez()
        ' Both users are candidates, though neither is a member yet.
        Assert.Equal({1, 2}, DL54_EquipaEMAEIService.GetIdsUtilizadoresParaEquipaEMAEI().OrderBy(Function(x) x))
        ' Copying from 2022, which has no members, fails with a message.
        Dim vazio = DL54_ConfigService.RecuperarDeAno(2022, 2023, False, False, True, "admin", "127.0.0.1")
        Assert.False(vazio.IsValid)
        Assert.Contains("Não existem elementos EMAEI a recuperar.", vazio.Message)

        AddMembro(1, Ini2023, Fim2023, True)
        AddMembro(2, New Date(2023, 10, 1), New Date(2024, 6, 30), False)
        AddMembro(9, Ini2023, Fim2023, False) ' user no longer exists: not copied

        Assert.True(DL54_ConfigService.RecuperarDeAno(2023, 2024, False, False, True, "admin", "127.0.0.1").IsValid)
        Dim copia = DL54_EquipaEMAEIService.GetEquipaEMAEI(New Date(2024, 9, 1), New Date(2025, 8, 31)).OrderBy(Function(x) x.IDUtilizador).ToList()
        Assert.Equal({1, 2}, copia.Select(Function(x) x.IDUtilizador))
        ' Dates move by one year: 1 October 2023 to 30 June 2024 becomes 1 October 2024 to 30 June
        ' 2025.
        Assert.Equal(New Date(2024, 10, 1), copia(1).Inicio)
        Assert.Equal(New Date(2025, 6, 30), copia(1).Termo)
        Assert.True(copia(0).IsCoordenador)
        ' The source year keeps all three of its rows; the copy does not move them.
        Assert.Equal(3, DL54_EquipaEMAEIService.GetEquipaEMAEI(Ini2023, Fim2023).Count)
        Assert.Null(TestDb.Scalar("SELECT modifiedby FROM dl54_equipaemaei WHERE idutilizador = 9"))

        ' The target year has members now: a second copy is refused and writes nothing.
        Dim outra = DL54_ConfigService.RecuperarDeAno(2023, 2024, False, False, True, "admin", "127.0.0.1")
        Assert.False(outra.IsValid)
        Assert.Contains("Já existem elementos EMAEI configurados, pelo que nada foi alterado.", outra.Message)
        ' Three source rows plus two copies give five; the refused copy added none.
        Assert.Equal(5L, TestDb.Scalar("SELECT count(*) FROM dl54_equipaemaei"))
    End Sub

    <Fact>
    Public Sub Sinalizacao_NotificaDiretorDeTurmaECoordenador()
        ' User 3 is teacher 30, the class director of class 10 inserted below.
        TestDb.Exec("INSERT INTO utilizador (id, username, nome, idprofessor) VALUES (3, 'marta', 'Marta Sousa', 30)")
        AddMembro(1, Date.Today.AddDays(-1), Date.Today.AddDays(1), True)
        TestDb.Exec("INSERT INTO aluno (pk_aluno, nome, numeroprocesso) VALUES (1, 'Bruno Dias', 101)")
        TestDb.Exec("INSERT INTO regular.ano (pk_ano, nome) VALUES (7, '7.º')")
        TestDb.Exec("INSERT INTO regular.turma (pk_turma, anolectivo, fk_professordirectorturma, nome, fk_ano) VALUES (10, 2023, 30, 'A', 7)")
        TestDb.Exec("INSERT INTO regular.matricula (pk_matricula, fk_aluno, fk_turma, fk_situacaodamatricula) VALUES (100, 1, 10, 1)")

        ' Done as user "rui", whose name opens the notice text.
        DL54_Service.AddSinalizacaoEProcesso(2023, 1, 20, 2, "rui", "127.0.0.1")

        ' The notice is sent in the background.
        For i = 1 To 100
            If CLng(TestDb.Scalar("SELECT count(*) FROM mensagem")) >= 2 Then Exit For
            Thread.Sleep(100)
        Next
        ' An extra wait, so that a late third message would be caught by the recipient check.
        Thread.Sleep(200)
        ' The recipients are user 1, the coordinator today, and user 3, the class director through
        ' teacher 30.
        Assert.Equal("1,3", TestDb.Scalar("SELECT string_agg(idutilizador::text, ',' ORDER BY idutilizador) FROM mensagem"))
        Assert.Equal(1L, TestDb.Scalar("SELECT count(DISTINCT (titulo, texto)) FROM mensagem"))
        Assert.Equal("DL54 - nova sinalização", TestDb.Scalar("SELECT titulo FROM mensagem LIMIT 1"))
        ' The text joins the signaller's name, the student's name, and the year and class names,
        ' as in "7.º A".
        Assert.Equal("Rui Costa sinalizou o aluno Bruno Dias da turma 7.º A.", TestDb.Scalar("SELECT texto FROM mensagem LIMIT 1"))
    End Sub

End Class

' Turns each student's decided DL54 measures into a titled text block grouped by category, and
' appends it to MedidasApoio in the pedagogical-team synthesis for a matrícula and period.
' Class-wide and single-student entry points build an aluno-to-matrícula map and meet in
' AplicarMedidas. AplicarMedidas fetches all texts in one batch and writes each non-empty one
' through GravaMedidasApoio. Each write reads the existing row first, passes its ApreciacaoGlobal
' back, and appends to its MedidasApoio in the intercalar or regular table, chosen by the flag.
' The text functions are Friend, and DL54_SintesesGlobaisProfissionalService reuses them with its
' own storage.
Imports InovarDal.IdentOrmModel
Imports InovarDal.DALENSINOBASICO
Imports InovarServices.DALDTOs

Public Class DL54_SintesesGlobaisService

    ''' <summary>
    ''' Header written once per student, above the category lines.
    ''' </summary>
    Private Const TITULO_TEXTO_SINTESES = "Beneficia das seguintes medidas de suporte à aprendizagem e à inclusão:"

#Region "Public Methods"

    ''' <summary>
    ''' Returns the current MedidasApoio for a matrícula and period from the intercalar or regular
    ''' table. It is an empty string when no row exists, because the fallback helper keeps its
    ''' default.
    ''' </summary>
    Public Shared Function GetMedidasApoioEquipaPedagogica(intercalar As Boolean, idMatricula As Integer, periodo As Integer) As String
        If (intercalar) Then
            Return GetDadosSintesesGlobaisIntercalares(idMatricula, periodo).MedidasApoio
        End If
        Return GetDadosSintesesGlobais(idMatricula, periodo).MedidasApoio
    End Function


    ''' <summary>
    ''' Passes intercalar as False, and period 0 has no effect because a non-null momento decides
    ''' which periods are written.
    ''' </summary>
    Public Shared Sub AplicarMedidasTurmaSemestres(anoLetivo As Integer, idTurma As Integer, momento As OrganizacaoPeriodo, idMatriculaIgnorar As Integer, user As String, ip As String)
        AplicarMedidasTurma(False, anoLetivo, idTurma, 0, momento, idMatriculaIgnorar, user, ip)
    End Sub

    Public Shared Sub AplicarMedidasTurmaPeriodos(intercalar As Boolean, anoLetivo As Integer, idTurma As Integer, periodo As Integer, idMatriculaIgnorar As Integer, user As String, ip As String)
        AplicarMedidasTurma(intercalar, anoLetivo, idTurma, periodo, Nothing, idMatriculaIgnorar, user, ip)
    End Sub

    Private Shared Sub AplicarMedidasTurma(intercalar As Boolean, anoLetivo As Integer, idTurma As Integer, periodo As Integer, momento As OrganizacaoPeriodo, idMatriculaIgnorar As Integer, user As String, ip As String)
        Dim todosAlunosTurma As List(Of DTOAlunoDaTurmaEDisciplina) = New InovarServices.EnsinoBasico.TurmaServiceNovoLayout().DaListaAlunosTurma(idTurma)
        ' Only students whose situação is Activo, Transferido or Concluido_com_dados_na_Aplicação
        ' get measures; other students in the class list are dropped before the map is built.
        Dim alunosTurma = todosAlunosTurma.FindAll(Function(x) (New Integer() {DTOAlunoDaTurmaEDisciplina.Situacao.Activo, DTOAlunoDaTurmaEDisciplina.Situacao.Transferido, DTOAlunoDaTurmaEDisciplina.Situacao.Concluido_com_dados_na_Aplicação}).Contains(x.FK_Situacao))

        ' Grouping by PK_Aluno keeps one entry per student with its first FK_Matricula, so
        ' ToDictionary never meets a duplicate key.
        Dim idsAlunoMatricula As Dictionary(Of Integer, Integer) = alunosTurma.GroupBy(Function(x) x.PK_Aluno).ToDictionary(Function(x) x.Key, Function(z) z.First().FK_Matricula)

        AplicarMedidas(intercalar, anoLetivo, idsAlunoMatricula, periodo, momento, idMatriculaIgnorar, user, ip)
    End Sub

    Public Shared Sub AplicarMedidasAlunoSemestres(anoLetivo As Integer, idAluno As Integer, idMatricula As Integer, momento As OrganizacaoPeriodo, user As String, ip As String)
        AplicarMedidasAluno(False, anoLetivo, idAluno, idMatricula, 0, momento, user, ip)
    End Sub

    Public Shared Sub AplicarMedidasAlunoPeriodos(intercalar As Boolean, anoLetivo As Integer, idAluno As Integer, idMatricula As Integer, periodo As Integer, user As String, ip As String)
        AplicarMedidasAluno(intercalar, anoLetivo, idAluno, idMatricula, periodo, Nothing, user, ip)
    End Sub

    Private Shared Sub AplicarMedidasAluno(intercalar As Boolean, anoLetivo As Integer, idAluno As Integer, idMatricula As Integer, periodo As Integer, momento As OrganizacaoPeriodo, user As String, ip As String)
        Dim idsAlunoMatricula As New Dictionary(Of Integer, Integer)()
        idsAlunoMatricula(idAluno) = idMatricula

        ' With -1 as idMatriculaIgnorar, only a matrícula of -1 would be skipped.
        AplicarMedidas(intercalar, anoLetivo, idsAlunoMatricula, periodo, momento, -1, user, ip)
    End Sub

    Private Shared Sub AplicarMedidas(intercalar As Boolean, anoLetivo As Integer, idsAlunoMatricula As Dictionary(Of Integer, Integer), periodo As Integer, momento As OrganizacaoPeriodo, idMatriculaIgnorar As Integer, user As String, ip As String)
        ' Students without any decided measure have no key here and are skipped in the loop.
        Dim medidasPorAluno = GetMedidasAlunosTextoParaSinteses(anoLetivo, idsAlunoMatricula.Keys.ToList())

        For Each kv In idsAlunoMatricula
            If kv.Value = idMatriculaIgnorar Then Continue For

            If Not medidasPorAluno.ContainsKey(kv.Key) Then Continue For

            Dim medidasApoio As String = medidasPorAluno(kv.Key)
            If (String.IsNullOrWhiteSpace(medidasApoio)) Then Continue For

            ' With a momento, the regular record for momento.Id is written. Outside intercalar,
            ' the record for momento.PeriodoClassico is also written when it is non-zero (Id 4
            ' with PeriodoClassico 2 updates periods 4 and 2). These writes pass False, so they
            ' never go to the intercalar table.
            If momento IsNot Nothing Then

                GravaMedidasApoio(False, kv.Value, momento.Id, medidasApoio, user, ip)
                If (Not intercalar AndAlso momento.PeriodoClassico <> 0) Then
                    GravaMedidasApoio(False, kv.Value, momento.PeriodoClassico, medidasApoio, user, ip)
                End If

            Else

                ' Without a momento, the flag picks the table and periodo is the only period
                ' written.
                GravaMedidasApoio(intercalar, kv.Value, periodo, medidasApoio, user, ip)

            End If
        Next
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Blank text returns early on both paths (the intercalar check is in
    ''' GravaMedidasApoioIntercalares), so no row is read or saved for it.
    ''' </summary>
    Private Shared Sub GravaMedidasApoio(intercalar As Boolean, pkMatricula As Integer, periodo As Integer, medidasApoio As String, user As String, ip As String)
        If (intercalar) Then
            GravaMedidasApoioIntercalares(pkMatricula, periodo, medidasApoio, user, ip)
            Return
        End If

        If (String.IsNullOrWhiteSpace(medidasApoio)) Then Return

        Dim service As New InovarServices.EnsinoBasico.ProfessorService
        ' ApreciacaoGlobal is read only so it can be passed back to the save as it was found; only
        ' MedidasApoio grows.
        Dim dados As SintesesHelper = GetDadosSintesesGlobais(pkMatricula, periodo)

        Dim medidasApoioNovo = BuildTextoSinteses(dados.MedidasApoio, medidasApoio)

        service.GravaDadosEquipaPedagogica(pkMatricula, periodo, dados.ApreciacaoGlobal, medidasApoioNovo, user, ip)
    End Sub

    Private Shared Function GetDadosSintesesGlobais(idMatricula As Integer, periodo As Integer) As SintesesHelper
        ' The lookup uses matrícula and period; if several rows match, the first one returned is
        ' used.
        Dim sinteses As List(Of SintesesHelper) = DB.Select(EquipaPedagogicaSintese.Columns.Fk_Matricula, EquipaPedagogicaSintese.Columns.ApreciacaoGlobal, EquipaPedagogicaSintese.Columns.MedidasApoio).
                From(EquipaPedagogicaSintese.Schema).
                Where(EquipaPedagogicaSintese.Columns.Fk_Matricula).IsEqualTo(idMatricula).
                And(EquipaPedagogicaSintese.Columns.Periodo).IsEqualTo(periodo).
                ExecuteTypedList(Of SintesesHelper)()

        If sinteses.Any Then Return sinteses.First()

        ' With no row yet, only Fk_Matricula is set and both texts stay empty, so the merged
        ' MedidasApoio is just the new block.
        Return New SintesesHelper With {.Fk_Matricula = idMatricula}
    End Function

    Private Shared Sub GravaMedidasApoioIntercalares(pkMatricula As Integer, periodo As Integer, medidasApoio As String, user As String, ip As String)
        If (String.IsNullOrWhiteSpace(medidasApoio)) Then Return

        Dim service As New InovarServices.EnsinoBasico.ProfessorService
        Dim dados As SintesesHelper = GetDadosSintesesGlobaisIntercalares(pkMatricula, periodo)

        Dim medidasApoioNovo = BuildTextoSinteses(dados.MedidasApoio, medidasApoio)

        ' Unlike the regular save, the intercalar save is called without the ip.
        service.GravaDadosEquipaPedagogicaIntercalar(pkMatricula, periodo, dados.ApreciacaoGlobal, medidasApoioNovo, user)
    End Sub

    Private Shared Function GetDadosSintesesGlobaisIntercalares(idMatricula As Integer, periodo As Integer) As SintesesHelper
        Dim sinteses As List(Of SintesesHelper) = DB.Select(EquipaPedagogicaSintesesIntercalare.Columns.Fk_Matricula, EquipaPedagogicaSintesesIntercalare.Columns.ApreciacaoGlobal, EquipaPedagogicaSintesesIntercalare.Columns.MedidasApoio).
                From(EquipaPedagogicaSintesesIntercalare.Schema).
                Where(EquipaPedagogicaSintesesIntercalare.Columns.Fk_Matricula).IsEqualTo(idMatricula).
                And(EquipaPedagogicaSintesesIntercalare.Columns.Periodo).IsEqualTo(periodo).
                ExecuteTypedList(Of SintesesHelper)()

        If (sinteses.Any()) Then Return sinteses.First()

        Return New SintesesHelper With {.Fk_Matricula = idMatricula}
    End Function

#End Region

#Region "Text logic"

    ''' <summary>
    ''' Maps aluno to text only for students with at least one decided measure; others get no key. A
    ''' null or empty list, or no decided measures, returns an empty dictionary without building
    ''' text.
    ''' </summary>
    Friend Shared Function GetMedidasAlunosTextoParaSinteses(anoLetivo As Integer, idAlunos As List(Of Integer)) As Dictionary(Of Integer, String)
        Dim toReturnDictionary As New Dictionary(Of Integer, String)()
        If idAlunos Is Nothing OrElse idAlunos.Any() = False Then Return toReturnDictionary ' Early exit - no alunos - nothing to return!

        Dim medidasDecididas As List(Of DL54_MedidaAlunoSimples) = DL54_Service.GetMedidasAlunosDecididas(anoLetivo, idAlunos)
        If (medidasDecididas.Any() = False) Then Return toReturnDictionary ' Early exit - no medidas - nothing to return!

        ' One builder serves every student; Clear at the start of each pass keeps one student's
        ' lines out of the next.
        Dim tempBuilder As New Text.StringBuilder()

        Dim medidasAluno As IGrouping(Of Integer, DL54_MedidaAlunoSimples)
        Dim tipoMedidaAluno As IGrouping(Of Integer, DL54_MedidaAlunoSimples)

        For Each medidasAluno In medidasDecididas.GroupBy(Function(x) x.IdAluno)
            tempBuilder.Clear()
            tempBuilder.AppendLine(TITULO_TEXTO_SINTESES)

            ' Sorting by Ordem before grouping sets the category order (by each category's first
            ' measure) and the order inside each category. Measures A/1, B/2, A/3 give category A
            ' with 1 then 3, then B with 2.
            For Each tipoMedidaAluno In medidasAluno.OrderBy(Function(x) x.Ordem).GroupBy(Function(x) x.IdCategoria)
                ' The category heading is taken from the group's first measure.
                tempBuilder.AppendLine(tipoMedidaAluno.First().CategoriaPlural)

                For Each m As DL54_MedidaAlunoSimples In tipoMedidaAluno
                    tempBuilder.AppendLine(" - " & m.Descricao)
                Next
            Next

            ' Every line, the last included, is written with AppendLine, so the stored text ends
            ' with a newline.
            toReturnDictionary(medidasAluno.Key) = tempBuilder.ToString()
        Next

        Return toReturnDictionary
    End Function

    Public Shared Function GetAndBuildTextoParaSinteses(existente As String, anoLetivo As Integer, idAluno As Integer) As String
        Return BuildTextoSinteses(existente, GetMedidasAlunoTextoParaSinteses(anoLetivo, idAluno))
    End Function

    ''' <summary>
    ''' Non-blank existing text is kept, followed by a newline and the new block. For Nothing or
    ''' whitespace, plain concatenation is used: Nothing gives just novo, and "  " gives "  "
    ''' followed by novo.
    ''' </summary>
    Friend Shared Function BuildTextoSinteses(existente As String, novo As String) As String
        If Not String.IsNullOrWhiteSpace(existente) Then Return existente & Environment.NewLine & novo

        Return existente & novo
    End Function

    ''' <summary>
    ''' Single-student wrapper around the batched builder; returns String.Empty when the student has
    ''' no decided measure.
    ''' </summary>
    Public Shared Function GetMedidasAlunoTextoParaSinteses(anoLetivo As Integer, idAluno As Integer) As String
        Dim dic As Dictionary(Of Integer, String) = GetMedidasAlunosTextoParaSinteses(anoLetivo, New Integer() {idAluno}.ToList)

        If Not dic.ContainsKey(idAluno) Then Return String.Empty

        Return dic(idAluno)
    End Function

#End Region

#Region "Helper"

    ''' <summary>
    ''' Target type for the typed queries; both text properties default to "", so a missing row
    ''' merges as blank.
    ''' </summary>
    Private Class SintesesHelper
        Public Property Fk_Matricula As Integer
        Public Property ApreciacaoGlobal As String = ""
        Public Property MedidasApoio As String = ""

    End Class

#End Region

End Class

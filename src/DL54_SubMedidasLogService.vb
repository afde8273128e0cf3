' Records audit-log entries for sub-measures and their sections, always passing
' DL54_ConfigLogService a fixed area label plus the school year, user and IP. The diff methods
' treat Id 0 as a new record and log a creation. Otherwise they compare the incoming object with
' its stored copy, so they must run before the change is saved. Every entry names the item through
' GetDescricaoSeccao, which loads the parent measure.
Imports InovarDal.IdentOrmModel
Imports System.Linq.Expressions

Friend Class DL54_SubMedidasLogService

#Region "Medidas"

    Friend Shared Sub LogDiffs(subMedida As DL54_Medida, user As String, ip As String)
        If subMedida.Id = 0 Then
            LogCriada(subMedida, user, ip)
            Exit Sub
        End If

        ' A missing stored record means there is nothing to compare, so nothing is logged.
        Dim loadedBD = DL54_AcomodacoesService.LoadByIds(New Integer() {subMedida.Id}).FirstOrDefault

        If loadedBD Is Nothing Then
            Exit Sub
        End If

        Dim diffs = New List(Of String)

        ' Descriptions are compared trimmed, so whitespace-only edits are ignored. Only the new
        ' values are recorded, joined with ";" into a single change entry, for example "Descrição:
        ' X;Secção: Y".
        If Trim(loadedBD.Categoria.Descricao) <> Trim(subMedida.Categoria.Descricao) Then diffs.Add("Secção: " & subMedida.Categoria.Descricao)
        If Trim(loadedBD.Descricao) <> Trim(subMedida.Descricao) Then diffs.Add("Descrição: " & subMedida.Descricao)
        If loadedBD.DisponivelDocentes <> subMedida.DisponivelDocentes Then diffs.Add(subMedida.GetTextoDisponivelDocentes)

        If Not diffs.Any Then
            Exit Sub
        End If

        DL54_ConfigLogService.AlteradaDePara("Sub-medidas", GetDescricaoSubMedida(subMedida), String.Join(";", diffs), subMedida.AnoLetivo, user, ip)
    End Sub

    Friend Shared Sub LogCriada(subMedida As DL54_Medida, user As String, ip As String)
        DL54_ConfigLogService.Criada("Sub-medidas", GetDescricaoSubMedida(subMedida), subMedida.AnoLetivo, user, ip)
    End Sub

    Friend Shared Sub LogAtivadaDesativada(subMedida As DL54_Medida, user As String, ip As String)
        Dim descricao = GetDescricaoSubMedida(subMedida)

        DL54_ConfigLogService.AtivadaDesativada("Sub-medidas", subMedida.Ativa, descricao, subMedida.AnoLetivo, user, ip)
    End Sub

    Friend Shared Sub LogAtivadaDesativadaDocentes(subMedida As DL54_Medida, user As String, ip As String)
        ' Passes False because the action text already states the teacher availability, so the
        ' parenthesised suffix would repeat it.
        DL54_ConfigLogService.SaveLog(subMedida.AnoLetivo, "Sub-medidas", subMedida.GetTextoDisponivelDocentesAcao & ": " & GetDescricaoSubMedida(subMedida, False), user, ip)
    End Sub

    Friend Shared Sub LogApagada(subMedida As DL54_Medida, user As String, ip As String)
        DL54_ConfigLogService.Apagada("Sub-medidas", GetDescricaoSubMedida(subMedida), subMedida.AnoLetivo, user, ip)
    End Sub

#End Region

#Region "Categoria Sub-medidas"

    Friend Shared Sub LogCategoriaDiffs(categ As DL54_Categoria, user As String, ip As String)
        If categ.Id = 0 Then
            LogCategoriaCriada(categ, user, ip)
            Exit Sub
        End If

        ' Reads only the stored description for this id. VB's Trim turns Nothing into "", so a
        ' missing stored value matches a blank new one and nothing is logged.
        Dim descricaoBD As String = InovarDal.IdentDataConnection.GetScalar(Of InovarDal.IdentOrmModel.DL54_AcomodacaoCategoria, String)(Function(x) x.Descricao, Function(w) w.Id = categ.Id)

        If Trim(descricaoBD) <> Trim(categ.Descricao) Then
            DL54_ConfigLogService.AlteradaDePara("Sub-medidas - secções", GetDescricaoSeccao(categ), Trim(categ.Descricao), categ.AnoLetivo, user, ip)
        End If
    End Sub

    Friend Shared Sub LogCategoriaCriada(categ As DL54_Categoria, user As String, ip As String)
        DL54_ConfigLogService.Criada("Sub-medidas - secções", GetDescricaoSeccao(categ), categ.AnoLetivo, user, ip)
    End Sub

    Friend Shared Sub LogCategoriaAtivadaDesativada(categ As DL54_Categoria, user As String, ip As String)
        DL54_ConfigLogService.AtivadaDesativada("Sub-medidas - secções", categ.Ativa, GetDescricaoSeccao(categ), categ.AnoLetivo, user, ip)
    End Sub

    Friend Shared Sub LogCategoriaApagada(categ As DL54_Categoria, user As String, ip As String)
        DL54_ConfigLogService.Apagada("Sub-medidas - secções", GetDescricaoSeccao(categ), categ.AnoLetivo, user, ip)
    End Sub

#End Region

    ''' <summary>
    ''' Builds the section label from its parent measure. For example, parent category "1", parent
    ''' description "Apoio" and section "Leitura" give "Medida 1 - Apoio - Leitura". A blank section
    ''' description drops the last part.
    ''' </summary>
    Private Shared Function GetDescricaoSeccao(categ As DL54_Categoria) As String
        Dim medida = DL54_MedidasService.LoadById(categ.IdMedidaParent)
        Dim res = String.Format("Medida {0} - {1}", medida.Categoria.Descricao, medida.Descricao)
        If Not String.IsNullOrWhiteSpace(categ.Descricao) Then
            res = res & " - " & categ.Descricao
        End If
        Return res
    End Function

    ''' <summary>
    ''' Adds the teacher-availability text in parentheses by default, so entries show whether the
    ''' sub-measure is offered to teachers.
    ''' </summary>
    Private Shared Function GetDescricaoSubMedida(subMedida As DL54_Medida, Optional comTextoDisponivelDocentes As Boolean = True) As String
        Dim res = GetDescricaoSeccao(subMedida.Categoria) & " - " & subMedida.Descricao
        If comTextoDisponivelDocentes Then
            res = res & " (" & subMedida.GetTextoDisponivelDocentes & ")"
        End If
        Return res
    End Function

End Class

' Records and lists audit entries for the DL54 configuration screens, one row per school year. The
' Friend helpers each turn a change into a Portuguese description and hand it to SaveLog, which
' stamps it with the combined user and IP and inserts it. GetLogs reads those rows back for a year
' as DL54_Log objects. EMAEI_Gravacao must run before the team member is stored, because it
' compares the incoming values against the stored row to decide what to log.
Imports InovarDal
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core.Extensions

Public Class DL54_ConfigLogService

    ''' <summary>
    ''' Values written to the Tipo column; the sub-measure helpers take the type as a parameter,
    ''' while the EMAEI helpers always use EMAEI.
    ''' </summary>
    Public Class LogTipo
        Public Const SubMedidas As String = "Sub-medidas"
        Public Const SubMedidasSeccoes As String = "Sub-medidas - secções"
        Public Const Medidas As String = "Medidas"
        Public Const EMAEI As String = "EMAEI"
    End Class

    Public Shared Function GetLogs(anoLetivo As Integer) As List(Of DL54_Log)
        ' Only rows of the requested year are read, and no ordering is applied here.
        Dim res = IdentDataConnection.Select(Of DL54_ConfiguracoesLog)(Function(x) x.AnoLetivo = anoLetivo)
        Return ConvertToDTO(res)
    End Function

    Private Shared Function ConvertToDTO(source As IEnumerable(Of DL54_ConfiguracoesLog)) As List(Of DL54_Log)
        Return source.Select(Function(l) New DL54_Log(l.Tipo, l.Descricao, l.Data, l.User)).ToList()
    End Function

#Region "SubMedidas"
    Friend Shared Sub RecuperarAnoAnterior(tipo As String, anoLetivo As Integer, erro As Boolean, user As String, ip As String)
        ' The description names the previous year in short form, e.g. anoLetivo 2018 gives
        ' '2017/18', taking the last two digits from characters 2 and 3 of the year, so a
        ' four-digit year is expected.
        Dim newDescricao = $"{If(erro, "Erro a recuperar", "Recuperados")} os registos do ano letivo de {anoLetivo - 1}/{anoLetivo.ToString().Substring(2, 2)}"
        SaveLog(anoLetivo, tipo, newDescricao, user, ip)
    End Sub
    Friend Shared Sub Criada(tipo As String, descricao As String, anoLetivo As Integer, user As String, ip As String)
        SaveLog(anoLetivo, tipo, "Adicionada: " & descricao, user, ip)
    End Sub
    Friend Shared Sub Apagada(tipo As String, descricao As String, anoLetivo As Integer, user As String, ip As String)
        SaveLog(anoLetivo, tipo, "Removida: " & descricao, user, ip)
    End Sub
    Friend Shared Sub AtivadaDesativada(tipo As String, ativa As Boolean, descricao As String, anoLetivo As Integer, user As String, ip As String)
        SaveLog(anoLetivo, tipo, If(ativa, "Ativada: ", "Desativada: ") & descricao, user, ip)
    End Sub
    Friend Shared Sub AlteradaDePara(tipo As String, de As String, para As String, anoLetivo As Integer, user As String, ip As String)
        SaveLog(anoLetivo, tipo, $"Alterada de '{de}' para '{para}'", user, ip)
    End Sub
#End Region

#Region "EMAEI 04-11-2017"
    Private Shared Sub EMAEI_Adicionado(nomeUtilizador As String, coordenador As Boolean, anoLetivo As Integer, user As String, ip As String)
        SaveLog(anoLetivo, LogTipo.EMAEI, $"Adicionado {GetDescricaoElementoEMAEI(coordenador)}: {nomeUtilizador}", user, ip)
    End Sub
    Friend Shared Sub EMAEI_Removido(nomeUtilizador As String, coordenador As Boolean, anoLetivo As Integer, user As String, ip As String)
        SaveLog(anoLetivo, LogTipo.EMAEI, $"Removido {GetDescricaoElementoEMAEI(coordenador)}: {nomeUtilizador}", user, ip)
    End Sub
    Private Shared Sub EMAEI_DatasAlteradas(nomeUtilizador As String, coordenador As Boolean, inicioOld As Date, termoOld As Date, inicioNew As Date, termoNew As Date, anoLetivo As Integer, user As String, ip As String)
        Dim str As String = "Alteradas as datas do {0} '{1}' de '{2} a {3}' para '{4} a {5}'"
        Dim descricao = String.Format(str, GetDescricaoElementoEMAEI(coordenador), nomeUtilizador, inicioOld.To_ddmmyyyy_ZeroPadded, termoOld.To_ddmmyyyy_ZeroPadded, inicioNew.To_ddmmyyyy_ZeroPadded, termoNew.To_ddmmyyyy_ZeroPadded)
        SaveLog(anoLetivo, LogTipo.EMAEI, descricao, user, ip)
    End Sub
    Friend Shared Sub EMAEI_Gravacao(toSave As DL54_EquipaEMAEI, anoLetivo As Integer, user As String, ip As String)
        ' An Id of 0 marks a member not yet saved, so no lookup is made and it is logged as added.
        Dim savedEM As InovarDal.IdentOrmModel.DL54_EquipaEMAEI = If(toSave.Id = 0, Nothing, IdentDataConnection.FirstOrDefault(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.Id = toSave.Id))

        If savedEM Is Nothing Then
            EMAEI_Adicionado(toSave.Nome, toSave.IsCoordenador, anoLetivo, user, ip)
        ElseIf savedEM.Inicio <> toSave.Inicio OrElse savedEM.Termo <> toSave.Termo Then
            EMAEI_DatasAlteradas(toSave.Nome, toSave.IsCoordenador, savedEM.Inicio, savedEM.Termo, toSave.Inicio, toSave.Termo, anoLetivo, user, ip)
        End If
    End Sub

    Private Shared Function GetDescricaoElementoEMAEI(coordenador As Boolean) As String
        Return If(coordenador, "coordenador", "elemento permanente")
    End Function
#End Region

    Friend Shared Sub SaveLog(anoLetivo As Integer, tipo As String, descricao As String, user As String, ip As String)
        ' User and IP are merged into one stored value by DL54_Service.BuildUserAndIp.
        Dim newLog = New DL54_ConfiguracoesLog(anoLetivo, tipo, descricao, DL54_Service.BuildUserAndIp(user, ip))
        ' Each call inserts exactly one log row.
        IdentDataConnection.Insert(newLog)
    End Sub
End Class

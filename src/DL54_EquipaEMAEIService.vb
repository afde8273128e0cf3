' Keeps the dated EMAEI team records and their coordinator, read and written through
' IdentDataConnection as InovarDal.IdentOrmModel entities and handed out as service-side
' DL54_EquipaEMAEI objects with user names filled in. Being a member on a date means having a
' record with Inicio on or before that date and Termo on or after it. Period queries instead keep
' only records lying wholly inside a range. GetMinMaxDates gives the school-year window used by
' the year checks and by copying a year. Saves, deletes and year copies that reach their save step
' write a log entry through DL54_ConfigLogService.
Imports InovarDal
Imports InovarDal.IdentOrmModel
Imports InovarServices.GLOBAL_
Imports InovarServices.EnsinoBasico

Public Class DL54_EquipaEMAEIService



    ''' <summary>
    ''' School year N runs from 1 September of N to 31 August of N+1. For example, 2023 gives
    ''' 2023-09-01 and 2024-08-31.
    ''' </summary>
    Public Shared Function GetMinMaxDates(anoLetivo As Integer) As Tuple(Of Date, Date)

        Dim min = New Date(anoLetivo, 09, 01)
        Dim max = New Date(anoLetivo + 1, 08, 31)
        Return Tuple.Create(min, max)

    End Function


    ''' <summary>
    ''' Lists the ids of the users returned by InovarMembership, converting each ProviderUserKey
    ''' through CStr and CInteger. Null entries are skipped. RecuperarDeAno uses this list to copy
    ''' only records whose users are still in it.
    ''' </summary>
    Public Shared Function GetIdsUtilizadoresParaEquipaEMAEI() As List(Of Integer)

        Dim output = New List(Of Integer)
        For Each user In InovarServices.InovarMembership.GetAllUsers()
            Dim usr = DirectCast(user, System.Web.Security.MembershipUser)
            If usr Is Nothing Then
                Continue For
            End If
            output.Add(New InovarServices.GLOBAL_.UtilService().CInteger(CStr(usr.ProviderUserKey)))
        Next
        Return output

    End Function


    ''' <summary>
    ''' Returns the IDUtilizador of a coordinator record active on the given date. Both Inicio and
    ''' Termo bounds are inclusive.
    ''' </summary>
    Friend Shared Function GetIdUtilizadorCoordenadorEMAEI(data As Date) As Integer

        Return IdentDataConnection.GetScalar(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI, Integer)(Function(x) x.IDUtilizador,
                                                                    Function(x) x.IsCoordenador = True AndAlso
                                                                        x.Inicio <= data AndAlso
                                                                            x.Termo >= data)

    End Function


    Public Shared Function GetNomeCoordenadorEMAEI(data As Date) As String

        Dim idCoordenador = GetIdUtilizadorCoordenadorEMAEI(data)
        ' A result of 0 is taken to mean there is no coordinator on that date, so an empty name is
        ' returned without a lookup.
        If idCoordenador = 0 Then
            Return String.Empty
        End If
        Return New UtilizadorService().GetRealUserName(idCoordenador)

    End Function


    ''' <summary>
    ''' Uses the same active-coordinator filter as GetIdUtilizadorCoordenadorEMAEI but returns the
    ''' whole record, mapped and named, or Nothing when none matches.
    ''' </summary>
    Public Shared Function GetCoordenadorEMAEI(data As Date) As DL54_EquipaEMAEI

        Dim registo = IdentDataConnection.FirstOrDefault(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.IsCoordenador = True AndAlso
                                                                                        x.Inicio <= data AndAlso
                                                                                            x.Termo >= data)
        If registo Is Nothing Then
            Return Nothing
        End If

        Dim o = New DL54_EquipaEMAEI(registo.Id, registo.IDUtilizador, registo.Inicio, registo.Termo, registo.IsCoordenador)
        o.Nome = New UtilizadorService().GetRealUserName(registo.IDUtilizador)
        Return o

    End Function


    ''' <summary>
    ''' One query answers both questions. Item1 is True when the user has any record active today,
    ''' and Item2 is that record's IsCoordenador flag. The result is (False, False) when there is
    ''' none. If several records match, Item2 comes from whichever one FirstOrDefault returns.
    ''' </summary>
    Public Shared Function IsEquipaOuCoordenadorEMAEI_Atual(idUtilizador As Integer) As Tuple(Of Boolean, Boolean)

        Dim data = Now.Date
        Dim ret = IdentDataConnection.FirstOrDefault(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.IDUtilizador = idUtilizador AndAlso x.Inicio <= data AndAlso x.Termo >= data)
        If ret Is Nothing Then
            Return Tuple.Create(False, False)
        End If
        Return Tuple.Create(True, ret.IsCoordenador)

    End Function


    Public Shared Function IsCoordenadorEMAEI_Atual(idUtilizador As Integer) As Boolean

        Return IsCoordenadorEMAEI(idUtilizador, Now.Date)

    End Function


    ''' <summary>
    ''' Passing True limits the match to records flagged as coordinator.
    ''' </summary>
    Public Shared Function IsCoordenadorEMAEI(idUtilizador As Integer, data As Date) As Boolean

        Return IsEquipaEMAEI(idUtilizador, data, True)

    End Function


    Public Shared Function IsEquipaEMAEI_Atual(idUtilizador As Integer) As Boolean

        Return IsEquipaEMAEI(idUtilizador, Now.Date)

    End Function


    Public Shared Function IsEquipaEMAEI(idUtilizador As Integer, data As Date) As Boolean

        ' Passing Nothing means the role is not filtered, so any active record counts.
        Return IsEquipaEMAEI(idUtilizador, data, Nothing)

    End Function

    Public Shared Function IsEquipaEMAEI(idUtilizador As Integer, data As Date, coordenador As Boolean?) As Boolean

        ' Dropping the time part makes the same-day bounds match. For example, 2024-03-10 15:00
        ' becomes 2024-03-10 00:00, which still matches a record whose Termo is 2024-03-10.
        data = data.Date
        If coordenador.HasValue Then
            Return IdentDataConnection.Any(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.IDUtilizador = idUtilizador AndAlso
                                                                            x.IsCoordenador = coordenador.Value AndAlso
                                                                                x.Inicio <= data AndAlso
                                                                                    x.Termo >= data)
        End If

        Return IdentDataConnection.Any(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.IDUtilizador = idUtilizador AndAlso
                                                                            x.Inicio <= data AndAlso
                                                                                x.Termo >= data)

    End Function


    ''' <summary>
    ''' Keeps only records wholly inside the range, so a record that crosses either edge is left
    ''' out.
    ''' </summary>
    Public Shared Function GetEquipaEMAEI(inicio As Date, termo As Date) As List(Of DL54_EquipaEMAEI)

        Dim items = IdentDataConnection.Select(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.Inicio >= inicio AndAlso x.Termo <= termo)
        If items.Count = 0 Then
            Return New List(Of DL54_EquipaEMAEI)
        End If

        ' Names are fetched in one batch for the distinct user ids. Items whose id is missing from
        ' the hash keep the default Nome.
        Dim hash = UtilizadorService.HashNomesUtilizadores((From i In items Select i.IDUtilizador).Distinct())
        Dim output = New List(Of DL54_EquipaEMAEI)
        For Each x In items
            Dim o = New DL54_EquipaEMAEI(x.Id, x.IDUtilizador, x.Inicio, x.Termo, x.IsCoordenador)
            If hash.ContainsKey(x.IDUtilizador) Then
                o.Nome = hash(x.IDUtilizador)
            End If
            output.Add(o)
        Next
        Return output

    End Function


    Public Shared Sub SaveEquipaEMAEI(toSave As DL54_EquipaEMAEI, anoLetivo As Integer, user As String, ip As String)

        Dim o = New InovarDal.IdentOrmModel.DL54_EquipaEMAEI(toSave.Id, toSave.IDUtilizador, toSave.Inicio, toSave.Termo, toSave.IsCoordenador)

        ' The log call comes before Save, so the entry is written even if the save then fails.
        DL54_ConfigLogService.EMAEI_Gravacao(toSave, anoLetivo, user, ip)
        Dim userIp = InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip, 250)
        IdentDataConnection.Save(o, userIp)
        ' Copies o.Id back after Save, so any key set on the entity during the save reaches the
        ' caller's object.
        toSave.Id = o.Id

    End Sub


    Public Shared Sub DeleteEquipaEMAEI(id As Integer, nome As String, coordenador As Boolean, anoLetivo As Integer, user As String, ip As String)

        ' Deletes by id only. The nome and coordenador arguments serve just the log entry.
        IdentDataConnection.DeleteByIdParam(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(id)
        DL54_ConfigLogService.EMAEI_Removido(nome, coordenador, anoLetivo, user, ip)

    End Sub


    Friend Shared Function TemRegistosNoAno(anoLetivoFrom As Integer) As Boolean

        Dim periodo = GetMinMaxDates(anoLetivoFrom)
        ' True when any record lies wholly within that school year's window.
        Return IdentDataConnection.Any(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.Inicio >= periodo.Item1 AndAlso x.Termo <= periodo.Item2)

    End Function


    Friend Shared Function RecuperarDeAno(anoLetivoFrom As Integer, anoLetivoTo As Integer,
                                            user As String, ip As String) As InovarServices.ValidationResult

        Dim periodoTo = GetMinMaxDates(anoLetivoTo)
        ' Stops before reading anything if the target year already has records, so existing data
        ' there is never mixed with copies.
        If IdentDataConnection.Any(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.Inicio >= periodoTo.Item1 AndAlso
                                                                        x.Termo <= periodoTo.Item2) Then

            Return InovarServices.ValidationResult.NotValidResult("Já existem elementos EMAEI configurados, pelo que nada foi alterado.")

        End If
        Dim userIp = DL54_Service.BuildUserAndIp(user, ip)

        Dim periodoFrom = GetMinMaxDates(anoLetivoFrom)
        Dim items = IdentDataConnection.Select(Of InovarDal.IdentOrmModel.DL54_EquipaEMAEI)(Function(x) x.Inicio >= periodoFrom.Item1 AndAlso
                                                                        x.Termo <= periodoFrom.Item2)

        If Not items.Any() Then
            Return InovarServices.ValidationResult.NotValidResult("Não existem elementos EMAEI a recuperar.")
        End If

        Dim hashUsers = GetIdsUtilizadoresParaEquipaEMAEI()
        ' This is a lazy Where, run again by Any, by the loop and by SaveAllWithTransaction. It
        ' yields the same items each time because the loop never changes IDUtilizador.
        Dim itemsRecupera = items.Where(Function(x) hashUsers.Contains(x.IDUtilizador))
        If itemsRecupera.Any() = False Then
            Return InovarServices.ValidationResult.NotValidResult("Não existem elementos EMAEI a recuperar.")
        End If

        For Each x In itemsRecupera
            ' The shift is always one year, whatever the gap between anoLetivoFrom and
            ' anoLetivoTo. For example, 2023-09-01..2024-08-31 becomes 2024-09-01..2025-08-31, and
            ' AddYears turns 29 February into 28 February.
            x.Id = Nothing
            x.Inicio = x.Inicio.AddYears(1)
            x.Termo = x.Termo.AddYears(1)
            x.ModifiedBy = ""
            x.ModifiedOn = Nothing
        Next
        Dim result = IdentDataConnection.SaveAllWithTransaction(itemsRecupera, userIp)

        ' The log gets Not result as its failure flag. It is written after the save whether or not
        ' the save succeeded.
        DL54_ConfigLogService.RecuperarAnoAnterior("EMAEI", anoLetivoTo, Not result, user, ip)
        If result Then
            Return InovarServices.ValidationResult.ValidResult()
        End If
        Return InovarServices.ValidationResult.NotValidResult("Não foi possível concluir a operação")

    End Function

End Class

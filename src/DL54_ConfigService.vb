' Answers whether a school year already has DL54 configuration, seeds the official default
' measures and sub-measures for a year, and copies configuration from one year to another. The
' copy methods call the measures, sub-measures and EMAEI services for each selected area, collect
' a labelled result per area, and fold them into one ValidationResult whose message joins every
' area's outcome.
Imports InovarDal
Imports InovarDal.IdentOrmModel

Public Class DL54_ConfigService

    ''' <summary>
    ''' Only active measures count, so a year whose measures are all deactivated reports False.
    ''' </summary>
    Public Shared Function ExistemMedidasConfiguradas(anoLetivo As Integer) As Boolean
        Return IdentDataConnection.Any(Of DL54_Medida)(Function(x) x.AnoLetivo = anoLetivo AndAlso x.Ativa)
    End Function

    Public Shared Function ExistemAcomodacoesConfiguradas(anoLetivo As Integer) As Boolean
        Return IdentDataConnection.Any(Of DL54_Acomodacao)(Function(x) x.AnoLetivo = anoLetivo AndAlso x.Ativa)
    End Function

    Public Shared Function TemRegistosNoAno(anoLetivo As Integer) As Boolean
        Return DL54_MedidasService.TemRegistosNoAno(anoLetivo) OrElse DL54_AcomodacoesService.TemRegistosNoAno(anoLetivo)
    End Function

    ' (veja-se DL54_Defaults.DefaultCategoriasEAcomodacoesOficiais)
    Public Shared Function TemMedidasSubMedidasOficiaisNoAno(anoLetivo As Integer) As Boolean
        Return DL54_MedidasService.TemMedidasOficiaisNoAno(anoLetivo) OrElse DL54_AcomodacoesService.TemSubMedidasOficiaisNoAno(anoLetivo)
    End Function

    Public Shared Sub RecuperarMedidasSubMedidasDefaults(anoLetivo As Integer, ativar As Boolean, user As String, ip As String)
        ' Seeding is skipped when official measures or sub-measures already exist for the year,
        ' which keeps repeated calls from inserting the defaults twice.
        If TemMedidasSubMedidasOficiaisNoAno(anoLetivo) Then Return

        Dim defaultMedidas As List(Of DL54_Medida) =
            DL54_Defaults.DefaultMedidasOficiais(anoLetivo)
        For Each medida In defaultMedidas
            medida.Ativa = ativar
        Next

        ' All the inserts below go through one connection that is closed when the block ends.
        Using conn = IdentDataConnection.DBFactory.OpenDbConnection()
            conn.SaveAll(defaultMedidas, user)

            ' Measures are saved first and the curricular-accommodations measure is looked up
            ' afterwards, so its Id is read from the saved row and passed to the default
            ' categories.
            Dim defaultMedidaOficial = defaultMedidas.FirstOrDefault(Function(x) x.CodigoInterno = DL54_MedidasService.CodInternoAcomodacoesCurriculares)
            Dim medidaOficialId As Integer = defaultMedidaOficial.Id

            Dim allDefaultCategorias As Dictionary(Of DL54_AcomodacaoCategoria, List(Of DL54_Acomodacao)) = DL54_Defaults.DefaultCategoriasEAcomodacoesOficiais(anoLetivo, medidaOficialId)

            For Each kvp As KeyValuePair(Of DL54_AcomodacaoCategoria, List(Of DL54_Acomodacao)) In allDefaultCategorias
                Dim defaultCategoria = kvp.Key
                defaultCategoria.Ativa = ativar
                ' Each category is saved before its sub-measures so that its Id can be copied into
                ' their IdCategoria.
                conn.Save(defaultCategoria, user)

                kvp.Value.ForEach(Sub(x)
                                      x.IdCategoria = defaultCategoria.Id
                                      x.Ativa = ativar
                                  End Sub)

                conn.SaveAll(kvp.Value, user)
            Next
        End Using
    End Sub

    Public Shared Function RecuperarDeAno(
         recuperarMedidasDefault As Boolean,
         anoLetivoFrom As Integer, anoLetivoTo As Integer,
         medidas As Boolean, acomodacoes As Boolean, emaei As Boolean,
         user As String, ip As String) As InovarServices.ValidationResult

        Dim feedBack As List(Of String) = New List(Of String)
        Dim success As Boolean
        Dim recup As List(Of Tuple(Of String, InovarServices.ValidationResult)) = New List(Of Tuple(Of String, InovarServices.ValidationResult))

        If recuperarMedidasDefault Then
            ' Defaults are seeded inactive in the target year and the medidas and acomodacoes
            ' flags are ignored; the entry is recorded as valid even when seeding was skipped
            ' because official data already existed.
            RecuperarMedidasSubMedidasDefaults(anoLetivoTo, False, user, ip)
            recup.Add(Tuple.Create("Medidas predefinidas:", InovarServices.ValidationResult.ValidResult()))
        Else
            If medidas Then
                Dim res As InovarServices.ValidationResult = DL54_MedidasService.RecuperarDeAno(anoLetivoFrom, anoLetivoTo, user, ip)
                recup.Add(Tuple.Create("Medidas:", res))
            End If

            If acomodacoes Then
                Dim res As InovarServices.ValidationResult = DL54_AcomodacoesService.RecuperarDeAno(anoLetivoFrom, anoLetivoTo, user, ip)
                recup.Add(Tuple.Create("Sub-medidas:", res))
            End If
        End If

        ' EMAEI is copied independently of the defaults choice.
        If emaei Then
            Dim res As InovarServices.ValidationResult = DL54_EquipaEMAEIService.RecuperarDeAno(anoLetivoFrom, anoLetivoTo, user, ip)
            recup.Add(Tuple.Create("EMAEI:", res))
        End If

        ' With no area selected there is nothing to report, so a not-valid result explains that
        ' instead.
        If Not recup.Any Then Return InovarServices.ValidationResult.NotValidResult("Não selecionou configurações a aplicar.")

        ' The overall result is valid if at least one area succeeded; e.g. Medidas valid and EMAEI
        ' failing gives success True and the message 'Medidas:', 'Finalizado com sucesso', a blank
        ' line, then 'EMAEI:' and its error.
        success = False
        For Each tp As Tuple(Of String, InovarServices.ValidationResult) In recup
            If tp.Item2.IsValid Then
                feedBack.Add(tp.Item1 & Environment.NewLine & "Finalizado com sucesso")
                success = True
            Else
                feedBack.Add(tp.Item1 & Environment.NewLine & tp.Item2.Message)
            End If
        Next

        ' Area blocks are separated by a blank line.
        Return New InovarServices.ValidationResult(success, String.Join(Environment.NewLine & Environment.NewLine, feedBack))
    End Function

    ''' <summary>
    ''' Behaves like the other overload with recuperarMedidasDefault set to False: only the selected
    ''' areas are copied from anoLetivoFrom to anoLetivoTo.
    ''' </summary>
    Public Shared Function RecuperarDeAno(
       anoLetivoFrom As Integer, anoLetivoTo As Integer,
       medidas As Boolean, acomodacoes As Boolean, emaei As Boolean,
       user As String, ip As String) As InovarServices.ValidationResult

        Dim feedBack As List(Of String) = New List(Of String)
        Dim success As Boolean
        Dim recup As List(Of Tuple(Of String, InovarServices.ValidationResult)) = New List(Of Tuple(Of String, InovarServices.ValidationResult))

        If medidas Then
            Dim res As InovarServices.ValidationResult = DL54_MedidasService.RecuperarDeAno(anoLetivoFrom, anoLetivoTo, user, ip)
            recup.Add(Tuple.Create("Medidas:", res))
        End If

        If acomodacoes Then
            Dim res As InovarServices.ValidationResult = DL54_AcomodacoesService.RecuperarDeAno(anoLetivoFrom, anoLetivoTo, user, ip)
            recup.Add(Tuple.Create("Sub-medidas:", res))
        End If

        If emaei Then
            Dim res As InovarServices.ValidationResult = DL54_EquipaEMAEIService.RecuperarDeAno(anoLetivoFrom, anoLetivoTo, user, ip)
            recup.Add(Tuple.Create("EMAEI:", res))
        End If

        If Not recup.Any Then Return InovarServices.ValidationResult.NotValidResult("Não selecionou configurações a aplicar.")

        ' Success is True when any copied area returns a valid result, even if others failed.
        success = False
        For Each tp As Tuple(Of String, InovarServices.ValidationResult) In recup
            If tp.Item2.IsValid Then
                feedBack.Add(tp.Item1 & Environment.NewLine & "Finalizado com sucesso")
                success = True
            Else
                feedBack.Add(tp.Item1 & Environment.NewLine & tp.Item2.Message)
            End If
        Next

        Return New InovarServices.ValidationResult(success, String.Join(Environment.NewLine & Environment.NewLine, feedBack))
    End Function
End Class

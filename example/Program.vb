Imports System.IO
Imports DL54
Imports Npgsql

''' <summary>Sets the database of App.config up, lays the official measures of a year and prints what some services return.</summary>
Module Program

    Sub Main()
        ' Reads the "Ident" connection string from App.config. If that entry is missing,
        ' ConnectionStrings returns Nothing and reading ConnectionString throws.
        Dim cs = Configuration.ConfigurationManager.ConnectionStrings("Ident").ConnectionString
        Using cn As New NpgsqlConnection(cs)
            cn.Open()
            ' Runs all of schema.sql, found beside the executable, as one command, so the tables
            ' exist before any service below reads them.
            Using cmd As New NpgsqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Const ano As Integer = 2026
        Console.WriteLine("Medidas configuradas em {0}: {1}", ano, DL54_ConfigService.ExistemMedidasConfiguradas(ano))
        DL54_ConfigService.RecuperarMedidasSubMedidasDefaults(ano, True, "exemplo", "localhost")
        For Each m In DL54_MedidasService.Load(ano)
            Console.WriteLine("  {0,3} {1}", m.Ordem, m.Descricao)
        Next
        ' The id of that year's curricular accommodations measure, used to list its sections.
        Dim idAcomodacoes = DL54_MedidasService.GetIdMedidaAcomodacoesCurriculares(ano)
        For Each c In DL54_AcomodacoesService.LoadCategorias(ano, idAcomodacoes)
            Console.WriteLine("Secção: {0}", c.Descricao)
        Next
        ' Copies the configuration of ano into the next year; only the result's Message is
        ' printed.
        Dim resultado = DL54_ConfigService.RecuperarDeAno(ano, ano + 1, True, True, False, "exemplo", "localhost")
        Console.WriteLine("Recuperar de {0} para {1}:{2}{3}", ano, ano + 1, Environment.NewLine, resultado.Message)
        For Each l In DL54_ConfigLogService.GetLogs(ano + 1)
            Console.WriteLine("  log: {0}", l.Descricao)
        Next
    End Sub

End Module

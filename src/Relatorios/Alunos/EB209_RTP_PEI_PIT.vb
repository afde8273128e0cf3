Namespace Global.Relatorios.Alunos

    ''' <summary>
    ''' The RTP, PEI or PIT document of a student (EB209f, EB209g, EB209h): identification, the
    ''' answered questionnaire, the responsibles and the signatures.
    ''' </summary>
    Public Class EB209_RTP_PEI_PIT
        Inherits Telerik.Reporting.Report

        ''' <summary>
        ''' Chooses the DocumentName in the constructor, and in SetToReport it chooses which list of
        ''' responsibles is shown.
        ''' </summary>
        Public Enum Relatorio
            RTP = 1
            PEI = 2
            PIT = 3
        End Enum

        ''' <summary>
        ''' Texts are printed as given, each as "label: value". Questionario starts as an empty
        ''' list; either list of responsibles may be Nothing, and then its block is left out.
        ''' </summary>
        Public Class Dados
            Public Property IDRelatorio As String
            Public Property AnoLetivo As String
            Public Property DataHomologacao As String
            Public Property NomeCoordenadorIMP As String
            Public Property NomeDiretor As String
            Public Property NomePresidenteCP As String
            Public Property NomeEMAEI As String
            Public Property NomeTurma As String
            Public Property NivelEducacaoEnsino As String
            Public Property AnoEscolaridade As String
            Public Property Nome As String
            Public Property Escola As String
            Public Property NomeEE As String
            Public Property DataDeNascimento As String
            Public Property Idade As Integer?
            Public Property Questionario As New List(Of SubQuestionarios_Perguntas.Formula)
            Public Property ResponsaveisMedidas As List(Of SubDL54_Responsaveis.Responsavel)
            Public Property ResponsaveisPIT As List(Of SubDL54_Responsaveis.Responsavel)
        End Class

        ''' <summary>
        ''' Set only by the constructor, so the type of an instance never changes after it is built.
        ''' </summary>
        Public ReadOnly Property Tipo As Relatorio
        Public ReadOnly Property FontSize As Integer
        Public ReadOnly Property MostraLogotipoRodape As Boolean

        Public Sub New(tipo As Relatorio, fontSize As Integer, mostraLogotipoRodape As Boolean)
            Me.Tipo = tipo
            Me.FontSize = fontSize
            Me.MostraLogotipoRodape = mostraLogotipoRodape
            Name = "EB209_RTP_PEI_PIT"
            ' Only RTP and PEI are matched explicitly; every other value, including a number
            ' outside the enum such as 4, gets the PIT document name.
            Select Case tipo
                Case Relatorio.RTP
                    DocumentName = "Relatório Técnico-Pedagógico"
                Case Relatorio.PEI
                    DocumentName = "Programa Educativo Individual"
                Case Else
                    DocumentName = "Plano Individual de Transição"
            End Select
        End Sub

        ''' <summary>
        ''' Lays the data out as the report's items, replacing any earlier ones.
        ''' </summary>
        Public Sub SetToReport(d As Dados)
            ' Clearing first means a second call on the same instance replaces the layout instead
            ' of appending a second copy of every item.
            Items.Clear()
            ' The title joins the report id and the DocumentName from the constructor with " - ".
            ' For example, an id "A1" on a PEI instance gives "A1 - Programa Educativo
            ' Individual".
            AddTexto("titulo", d.IDRelatorio & " - " & DocumentName)
            AddCampo("Ano letivo", d.AnoLetivo)
            AddCampo("Escola", d.Escola)
            AddCampo("Nome", d.Nome)
            AddCampo("Data de nascimento", d.DataDeNascimento)
            ' A missing age becomes Nothing, which AddCampo turns into the bare label "Idade: ".
            AddCampo("Idade", If(d.Idade.HasValue, CStr(d.Idade.Value), Nothing))
            AddCampo("Nível de educação/ensino", d.NivelEducacaoEnsino)
            AddCampo("Ano de escolaridade", d.AnoEscolaridade)
            AddCampo("Turma", d.NomeTurma)
            AddCampo("Encarregado de educação", d.NomeEE)

            ' The questionnaire subreport is always added, even when Questionario is empty.
            Items.Add(New Telerik.Reporting.SubReport() With {.Name = "questionario", .ReportSource = New SubQuestionarios_Perguntas(d.Questionario)})

            ' PIT shows only ResponsaveisPIT, while RTP and PEI show only ResponsaveisMedidas; the
            ' other list in Dados is ignored.
            If Tipo = Relatorio.PIT Then
                AddResponsaveis("Responsáveis pela elaboração do PIT", d.ResponsaveisPIT)
            Else
                AddResponsaveis("Responsáveis pela implementação das medidas", d.ResponsaveisMedidas)
            End If

            AddCampo("Coordenador da implementação das medidas", d.NomeCoordenadorIMP)
            AddCampo("Coordenador da equipa multidisciplinar", d.NomeEMAEI)
            AddCampo("Presidente do conselho pedagógico", d.NomePresidenteCP)
            AddCampo("Diretor", d.NomeDiretor)
            AddCampo("Data de homologação", d.DataHomologacao)
            ' NomeEE is printed a second time here, as the guardian's agreement line below the
            ' signatures, apart from the identification block.
            AddCampo("Encarregado de educação (tomei conhecimento e concordo)", d.NomeEE)
        End Sub

        ''' <summary>
        ''' A Nothing list adds nothing, not even the title. An empty list still adds the subreport
        ''' with its title alone.
        ''' </summary>
        Private Sub AddResponsaveis(titulo As String, responsaveis As List(Of SubDL54_Responsaveis.Responsavel))
            If responsaveis Is Nothing Then Return
            Items.Add(New Telerik.Reporting.SubReport() With {.Name = "responsaveis", .ReportSource = New SubDL54_Responsaveis(titulo, responsaveis)})
        End Sub

        ''' <summary>
        ''' The label is also used as the item's Name. VB's &amp; treats a Nothing value as empty
        ''' text, so a missing value prints as "label: ".
        ''' </summary>
        Private Sub AddCampo(rotulo As String, valor As String)
            AddTexto(rotulo, rotulo & ": " & valor)
        End Sub

        ''' <summary>
        ''' Items are appended in call order, so the order of calls in SetToReport is the order of
        ''' the items.
        ''' </summary>
        Private Sub AddTexto(nome As String, texto As String)
            Items.Add(New Telerik.Reporting.TextBox() With {.Name = nome, .Value = texto})
        End Sub

    End Class

End Namespace

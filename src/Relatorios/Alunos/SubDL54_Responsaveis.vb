Namespace Global.Relatorios.Alunos

    ''' <summary>
    ''' A titled list of the people responsible for the measures or for the PIT.
    ''' </summary>
    Public Class SubDL54_Responsaveis
        Inherits Telerik.Reporting.Report

        ''' <summary>
        ''' One line of the list: a person's name and, optionally, the subject they are linked to.
        ''' </summary>
        Public Class Responsavel
            Public Property NomeElemento As String
            Public Property NomeDisciplina As String

            Public Sub New(nomeElemento As String, nomeDisciplina As String)
                Me.NomeElemento = nomeElemento
                Me.NomeDisciplina = nomeDisciplina
            End Sub
        End Class

        ''' <summary>
        ''' The title box comes first, then one box per responsible in list order. The list must not
        ''' be Nothing, since the For Each would fail; EB209_RTP_PEI_PIT skips the call for Nothing.
        ''' </summary>
        Public Sub New(titulo As String, responsaveis As List(Of Responsavel))
            Name = "SubDL54_Responsaveis"
            Items.Add(New Telerik.Reporting.TextBox() With {.Name = "titulo", .Value = titulo})
            For Each r In responsaveis
                ' For example, ("Teacher", "Maths") gives "Teacher - Maths", while an empty or
                ' Nothing subject gives "Teacher" alone.
                Dim texto = If(String.IsNullOrEmpty(r.NomeDisciplina), r.NomeElemento, r.NomeElemento & " - " & r.NomeDisciplina)
                Items.Add(New Telerik.Reporting.TextBox() With {.Name = "responsavel", .Value = texto})
            Next
        End Sub

    End Class

End Namespace

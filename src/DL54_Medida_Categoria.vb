''' <summary>
''' The three categories of measures of Decree-Law 54/2018: universal, selective and additional.
''' </summary>
Public Class DL54_Medida_Categoria
    Inherits DL54_Categoria

    Public Property DescricaoPlural As String

    Public Shared ReadOnly Universais As New DL54_Medida_Categoria(1, "Universal", "Universais")
    Public Shared ReadOnly Seletivas As New DL54_Medida_Categoria(2, "Seletiva", "Seletivas")
    Public Shared ReadOnly Adicionais As New DL54_Medida_Categoria(3, "Adicional", "Adicionais")

    Private Sub New(id As Integer, descricao As String, descricaoPlural As String)
        MyBase.New(id, descricao, True, True, id, 0, 0)
        Me.DescricaoPlural = descricaoPlural
    End Sub

    ''' <summary>The category of that id; Nothing for an unknown id.</summary>
    Public Shared Function FromID(id As Integer) As DL54_Medida_Categoria
        Select Case id
            Case Universais.Id : Return Universais
            Case Seletivas.Id : Return Seletivas
            Case Adicionais.Id : Return Adicionais
        End Select
        Return Nothing
    End Function
End Class

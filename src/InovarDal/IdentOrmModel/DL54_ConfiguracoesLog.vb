Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' An entry of the configuration change log of a school year (table dl54_configuracoeslog).
    ''' </summary>
    Public Class DL54_ConfiguracoesLog
        Public Property Id As Integer
        Public Property AnoLetivo As Integer
        Public Property Tipo As String
        Public Property Descricao As String
        Public Property Data As Date
        Public Property User As String

        Public Sub New()
        End Sub

        Public Sub New(anoLetivo As Integer, tipo As String, descricao As String, user As String)
            Me.AnoLetivo = anoLetivo
            Me.Tipo = tipo
            Me.Descricao = descricao
            Me.Data = Now
            Me.User = user
        End Sub
    End Class

End Namespace

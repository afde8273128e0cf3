Namespace Global.InovarDal.IdentOrmModel

    ''' <summary>
    ''' An evaluation moment of the school's period organisation (semesters and the like). A
    ''' moment that coincides with a classic period (1 to 3) names it in PeriodoClassico, else 0.
    ''' </summary>
    Public Class OrganizacaoPeriodo
        Public Property Id As Integer
        Public Property PeriodoClassico As Integer

        Public Sub New()
        End Sub
    End Class

End Namespace

Namespace Global.InovarMais.Core.Shared

    ''' <summary>
    ''' The applications of the school-management program. INTERNET is the regular subsystem and
    ''' Profissional the vocational one; class data carries the application it came from.
    ''' </summary>
    Public Enum AppItem
        Inovar = 1
        INTERNET = 2
        Profissional = 3
        RVP = 4
        Escola_DL54 = 5
    End Enum

End Namespace

''' <summary>
''' Plain data record for a placement: location, activities, skills, schedule and the person
''' responsible.
''' </summary>
Public Class DL54_Estagio

    Public Property Id As Integer
    Public Property Local As String
    Public Property Atividades As String
    Public Property Competencias As String
    Public Property Calendarizacao As String
    Public Property Responsavel As String

End Class

' Stand-in for Telerik.Reporting: reports, report books and the items a report lays out, as plain text.
Imports System.Text

Namespace Telerik.Reporting

    ''' <summary>
    ''' An item laid out on a report; it writes its text when the report is rendered.
    ''' </summary>
    Public MustInherit Class ReportItemBase
        Public Property Name As String

        Friend MustOverride Sub WriteText(sb As StringBuilder)
    End Class

    Public Class TextBox
        Inherits ReportItemBase

        Public Property Value As String

        Friend Overrides Sub WriteText(sb As StringBuilder)
            sb.AppendLine(Value)
        End Sub
    End Class

    ''' <summary>
    ''' A report placed inside another.
    ''' </summary>
    Public Class SubReport
        Inherits ReportItemBase

        Public Property ReportSource As Report

        Friend Overrides Sub WriteText(sb As StringBuilder)
            If ReportSource IsNot Nothing Then ReportSource.WriteText(sb)
        End Sub
    End Class

    Public Class Report
        Inherits ReportItemBase

        Public Property DocumentName As String
        Public ReadOnly Property Items As New List(Of ReportItemBase)

        Friend Overrides Sub WriteText(sb As StringBuilder)
            For Each i In Items
                i.WriteText(sb)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Reports rendered one after the other into one document.
    ''' </summary>
    Public Class ReportBook
        Public ReadOnly Property Reports As New List(Of Report)
    End Class

End Namespace

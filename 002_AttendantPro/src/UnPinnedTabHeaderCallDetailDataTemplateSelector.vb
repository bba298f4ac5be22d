' Chooses which of seven XAML-assigned DataTemplates renders a detail panel tab header, picking by
' the panel wrapper's DetailInfoType.
Imports System.Windows.Controls
Imports System.Windows

Public Class UnPinnedTabHeaderCallDetailDataTemplateSelector
    Inherits DataTemplateSelector

    Public Property CompanyTemplate As DataTemplate

    Public Property CallInfoTemplate As DataTemplate

    Public Property RecordingInfoTemplate As DataTemplate

    Public Property CrmInfoTemplate As DataTemplate

    Public Property RelatedPeopleTemplate As DataTemplate

    Public Property CompanyContactTemplate As DataTemplate

    Public Property CalendarContactTemplate As DataTemplate

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        ' CType throws InvalidCastException for any item that is not a DetailPanelWrapper; a
        ' Nothing item passes the cast and then fails with a NullReferenceException on the next
        ' line.
        Dim detailPanel As DetailPanelWrapper = CType(item, DetailPanelWrapper)

        If detailPanel.DetailInfoType = DetailPanelType.Company Then
            Return CompanyTemplate
        ElseIf detailPanel.DetailInfoType = DetailPanelType.CallInfo Then
            Return CallInfoTemplate
        ElseIf detailPanel.DetailInfoType = DetailPanelType.RecordingInfo Then
            Return RecordingInfoTemplate
        ElseIf detailPanel.DetailInfoType = DetailPanelType.CrmInfo Then
            Return CrmInfoTemplate
        ElseIf detailPanel.DetailInfoType = DetailPanelType.RelatedPeople Then
            Return RelatedPeopleTemplate
        ElseIf detailPanel.DetailInfoType = DetailPanelType.ContactCompanyInfo Then
            Return CompanyContactTemplate
        ElseIf detailPanel.DetailInfoType = DetailPanelType.Calendar Then
            Return CalendarContactTemplate
        End If

        ' Reached for any DetailInfoType not listed above, so adding a DetailPanelType value needs
        ' a new branch and template property here; a listed type whose template property was never
        ' set returns Nothing instead.
        Throw New NotImplementedException($"Please handle the type - {detailPanel.DetailInfoType}")

    End Function
End Class

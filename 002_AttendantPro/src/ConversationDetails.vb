' Defines the conversation detail panels for CRM, call and company info as DetailPanelWrapper
' subclasses. A constructor that receives the main view model and the owning details view model
' passes both to the base. It then tags the panel with its DetailPanelType and copies the default
' width and height into the current size. The parameterless constructors set only the type.
Imports TalsaRen.Models

Public Class CrmInfoDetail
    Inherits DetailPanelWrapper

    Sub New(mvm As MainViewModel, wrapper As IDetailsViewModel)
        MyBase.New(mvm, wrapper)

        Initialization()
        DefaultSizes()
    End Sub

    Sub New()
        Initialization()
    End Sub

    Private Sub Initialization()
        DetailInfoType = DetailPanelType.CrmInfo
    End Sub

    Private Sub DefaultSizes()
        ' Wide and short: 350 by 90 becomes both the default and the starting size.
        DefaultWidth = 350
        DefaultHeight = 90
        Width = DefaultWidth
        Height = DefaultHeight
    End Sub
End Class
Public Class CallInfoDetail
    Inherits DetailPanelWrapper

    Sub New(mvm As MainViewModel, wrapper As IDetailsViewModel)
        MyBase.New(mvm, wrapper)

        Initialization()
        DefaultSizes()
    End Sub

    Sub New()
        Initialization()
    End Sub

    Private Sub Initialization()
        DetailInfoType = DetailPanelType.CallInfo
    End Sub

    Private Sub DefaultSizes()
        ' At 300 by 210, CallInfoDetail gets the tallest default of these panels.
        DefaultWidth = 300
        DefaultHeight = 210
        Width = DefaultWidth
        Height = DefaultHeight
    End Sub
End Class

Public Class CompanyInfoDetail
    Inherits DetailPanelWrapper

    Sub New(mvm As MainViewModel, wrapper As IDetailsViewModel)
        MyBase.New(mvm, wrapper)

        Initialization()
        DefaultSizes()
    End Sub

    Sub New()
        Initialization()
    End Sub

    Private Sub Initialization()
        DetailInfoType = DetailPanelType.CompanyInfo
    End Sub

    Private Sub DefaultSizes()
        ' CompanyInfoDetail shares CrmInfoDetail's 350 width but starts taller, at 120.
        DefaultWidth = 350
        DefaultHeight = 120
        Width = DefaultWidth
        Height = DefaultHeight
    End Sub
End Class

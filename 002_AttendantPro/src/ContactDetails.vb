' Defines two contact detail panels, calendar and company info, as DetailPanelWrapper subclasses.
' Each tags itself with its DetailPanelType, and when it is built with view models it copies its
' default width and height into its current size.
Imports TalsaRen.Models

Public Class ContactCalendar
    Inherits DetailPanelWrapper

    Sub New(mvm As MainViewModel, wrapper As IDetailsViewModel)
        MyBase.New(mvm, wrapper)

        Initialization()
        DefaultSizes()
    End Sub

    ''' <summary>
    ''' The parameterless constructor sets only the panel type, so width and height stay as the base
    ''' class leaves them.
    ''' </summary>
    Sub New()
        Initialization()
    End Sub

    Private Sub Initialization()
        DetailInfoType = DetailPanelType.Calendar
    End Sub

    Private Sub DefaultSizes()
        ' The current size starts equal to the default, 275 by 150 here.
        DefaultWidth = 275
        DefaultHeight = 150
        Width = DefaultWidth
        Height = DefaultHeight
    End Sub
End Class

Public Class CompanyInfoContact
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
        DetailInfoType = DetailPanelType.ContactCompanyInfo
    End Sub

    Private Sub DefaultSizes()
        DefaultWidth = 250
        DefaultHeight = 125
        Width = DefaultWidth
        Height = DefaultHeight
    End Sub
End Class

''' <summary>
''' Detail panel of the RelatedPeople type; only the constructor that takes the main view model
''' applies its 275 by 250 default size, while the parameterless one leaves the size unset.
''' </summary>
Public Class RelatedPeopleContact
    Inherits DetailPanelWrapper

    Public Sub New(mvm As MainViewModel, wrapper As IDetailsViewModel)
        MyBase.New(mvm, wrapper)

        Initialization()
        DefaultSizes()
    End Sub

    Public Sub New()
        Initialization()
    End Sub

    Private Sub Initialization()

        Me.DetailInfoType = DetailPanelType.RelatedPeople
    End Sub

    Private Sub DefaultSizes()
        Me.DefaultWidth = 275
        Me.DefaultHeight = 250
        Width = DefaultWidth
        Height = DefaultHeight
    End Sub


End Class

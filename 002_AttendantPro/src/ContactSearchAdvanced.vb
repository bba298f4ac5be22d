''' <summary>
''' Holds the AdvancedSearchFilters for an advanced contact search in one plain property, with no
''' change notification or validation.
''' </summary>
Public Class ContactSearchAdvanced
    Inherits ContactSearchBase

#Region "Variables"

#End Region

#Region "Properties"
    Private _SearchFilters As AdvancedSearchFilters
    Public Property SearchFilters As AdvancedSearchFilters
        Get
            Return _SearchFilters
        End Get
        Set
            _SearchFilters = Value
        End Set
    End Property

#End Region ' Properties

End Class

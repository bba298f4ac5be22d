' Holds a search value plus filters keyed by Lync ContactInformationType or by plain string keys.
Imports Microsoft.Lync.Model

Public Class LyncSearch
    Public Property SearchValue As String
    Public Property SearchFilters As Dictionary(Of ContactInformationType, String)
    Public Property UnknownSearchFilters As Dictionary(Of String, String)
End Class

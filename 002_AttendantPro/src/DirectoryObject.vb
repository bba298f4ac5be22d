''' <summary>
''' Holds user account data as public properties with no logic: identity, contact and address
''' details, on-premises sync fields and password settings. The nullable Date? and Boolean? sync
''' fields can tell an absent value apart from False or a default date. The non-nullable
''' accountEnabled and refreshTokensValidFromDateTime instead fall back to False and Date.MinValue
''' when never set. Fields typed Object accept any value shape, so readers must check the runtime
''' type. The List properties start as Nothing, so callers must test them before iterating.
''' </summary>
Public Class DirectoryObject
    Public Property odatatype As String
    Public Property id As String
    Public Property deletedDateTime As Object
    Public Property accountEnabled As Boolean
    Public Property businessPhones As List(Of String)
    Public Property city As String
    Public Property companyName As String
    Public Property country As String
    Public Property department As String
    Public Property displayName As String
    Public Property employeeId As Object
    Public Property givenName As String
    Public Property jobTitle As String
    Public Property mail As String
    Public Property mailNickname As String
    Public Property mobilePhone As String
    Public Property onPremisesDomainName As String
    Public Property onPremisesImmutableId As String
    Public Property onPremisesLastSyncDateTime As Date?
    Public Property onPremisesSecurityIdentifier As String
    Public Property onPremisesSamAccountName As String
    Public Property onPremisesSyncEnabled As Boolean?
    Public Property onPremisesUserPrincipalName As String
    Public Property passwordPolicies As String
    Public Property passwordProfile As Object
    Public Property officeLocation As String
    Public Property postalCode As String
    Public Property preferredDataLocation As Object
    Public Property preferredLanguage As Object
    Public Property proxyAddresses As List(Of String)
    Public Property refreshTokensValidFromDateTime As Date
    Public Property showInAddressList As Object
    Public Property imAddresses As List(Of String)
    Public Property state As String
    Public Property streetAddress As String
    Public Property surname As String
    Public Property usageLocation As String
    Public Property userPrincipalName As String
    Public Property userType As String
End Class

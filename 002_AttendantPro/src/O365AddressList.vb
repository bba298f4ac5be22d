Imports System.DirectoryServices

''' <summary>
''' The address lists Exchange keeps in the directory's configuration partition.
''' </summary>
Public NotInheritable Class O365AddressList
    Private Shared logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' The id (objectGUID) of the default global address list, as FindPeople takes it; Nothing when the directory
    ''' can't be reached or holds no such list.
    ''' </summary>
    Public Shared ReadOnly Property GlobalAddressListAddressListId As String
        Get
            Try
                Using rootDse As New DirectoryEntry("LDAP://RootDSE")
                    Dim configurationNC As String = CStr(rootDse.Properties("configurationNamingContext").Value)
                    Using exchangeServices As New DirectoryEntry($"LDAP://CN=Microsoft Exchange,CN=Services,{configurationNC}"),
                          searcher As New DirectorySearcher(exchangeServices, "(&(objectClass=addressBookContainer)(cn=Default Global Address List))", {"objectGUID"})
                        Dim result As SearchResult = searcher.FindOne()
                        If result IsNot Nothing Then Return New Guid(CType(result.Properties("objectGUID")(0), Byte())).ToString()
                    End Using
                End Using
            Catch ex As Exception
                logger.Warn(ex, "Could not read the global address list id from the directory.")
            End Try
            Return Nothing
        End Get
    End Property
End Class

' Shared helpers: a module-wide bCancel flag, a user lookup in the current domain, LDAP filter
' escaping, and two routines that print to debug output. getUser roots a subtree search at the
' domain reported by ADSystemInfo and passes the search value through escapeLdapFilter before
' building the filter. propList relies on getUser and prints every attribute name of the account
' it finds.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory

Module mdlFunctions

    Public bCancel As Boolean
#Region "User functions"
    ''' <summary>
    ''' By default this matches through ambiguous name resolution (anr); when bFromSAM is True it
    ''' matches the exact SAMAccountName instead. Only the first hit is returned. Any failure,
    ''' including no match, where FindOne returns Nothing and the chained call throws, yields
    ''' Nothing.
    ''' </summary>
    Public Function getUser(ByVal pstrUsername As String, Optional ByVal bFromSAM As Boolean = False) As DirectoryEntry

        Dim adsysinfo As ActiveDs.ADSystemInfo
        Dim objSearchResults As DirectorySearcher

        Dim objUser As DirectoryEntry = Nothing
        If Not bFromSAM Then
            Try
                adsysinfo = CreateObject("ADSystemInfo")
                objUser = New DirectoryEntry("LDAP://" & adsysinfo.DomainDNSName)
                objSearchResults = New DirectorySearcher(objUser, "(&(objectclass=user)(anr=" & escapeLdapFilter(pstrUsername) & "))", Nothing, DirectoryServices.SearchScope.Subtree)

                objUser = objSearchResults.FindOne().GetDirectoryEntry()
            Catch ex As Exception
                objUser = Nothing
            End Try

        Else
            Try
                adsysinfo = CreateObject("ADSystemInfo")
                objUser = New DirectoryEntry("LDAP://" & adsysinfo.DomainDNSName)
                objSearchResults = New DirectorySearcher(objUser)
                objSearchResults.Filter = "(&(objectclass=user)(SAMAccountName=" & escapeLdapFilter(pstrUsername) & "))"
                objSearchResults.PropertiesToLoad.Clear()
                objSearchResults.PropertiesToLoad.Add("SAMAccountName")
                objSearchResults.SearchScope = SearchScope.Subtree
                objUser = objSearchResults.FindOne().GetDirectoryEntry()
            Catch ex As Exception
                objUser = Nothing
            End Try
        End If
        Return objUser
    End Function

    Private Function escapeLdapFilter(ByVal pstrValue As String) As String
        If pstrValue Is Nothing Then Return pstrValue
        ' The backslash is replaced first so the backslashes added for the other characters are
        ' not escaped again; for example, a*(b becomes a\2a\28b.
        Return pstrValue.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
    End Function

    Public Sub check()
        Dim oSession As Redemption.RDOSession = New Redemption.RDOSessionClass
        oSession.LogonExchangeMailbox("mmuster", "mailserver.example")

        oSession.Logoff()
        ' The mailbox session just opened is logged off and then logged on again without arguments
        ' before the kind of each store is printed.
        oSession.Logon()
        For Each oStore As Redemption.RDOStore In oSession.Stores

            Debug.Print(oStore.StoreKind.ToString)
        Next
    End Sub
    Public Sub propList()
        Dim objUser As DirectoryEntry = getUser("tuser", True)
        Dim p As Object
        ' A failed lookup returns Nothing, so the routine exits without printing anything.
        If objUser Is Nothing Then Exit Sub

        For Each p In objUser.Properties.PropertyNames
            Debug.Print(p)
        Next


    End Sub


#End Region

End Module

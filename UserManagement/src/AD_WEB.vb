Imports System.DirectoryServices
Imports System.Data.SqlClient

Namespace Global.Utilities

    ''' <summary>
    ''' Active Directory lookups over LDAP: users by account name, the domain's NetBIOS name, a
    ''' user's primary mail address and the domain's Exchange servers. Each search runs under the
    ''' credentials of the entry it is given. Searchers are left to the collector rather than
    ''' disposed: under Mono, disposing one disconnects by aborting its reader thread, which can take
    ''' the runtime down.
    ''' </summary>
    Public Class AD_WEB

        ''' <summary>
        ''' The user's entry found by sAMAccountName below DomainEntry, or Nothing when there is none,
        ''' with the attributes the library reads from it.
        ''' </summary>
        Public Function GetUserInfoNew(ByVal UserName As String, ByVal DomainEntry As DirectoryEntry) As SearchResult
            Dim Searcher As New DirectorySearcher(DomainEntry, "(&(objectClass=user)(sAMAccountName=" & EscapeFilterValue(UserName) & "))",
                                                  {"sAMAccountName", "mail", "proxyAddresses", "userPrincipalName", "physicalDeliveryOfficeName", "description", "homeDrive", "homeDirectory", "profilePath"})
            Searcher.SearchScope = SearchScope.Subtree
            Return Searcher.FindOne()
        End Function

        ''' <summary>
        ''' The NetBIOS name of the domain that DomainPath names, read from the crossRef entry of the
        ''' configuration partition; "" when the partition has no entry for the domain. RootDSE and
        ''' the partition are read with the process's own rights, as the directory serves them to its
        ''' members; DomainEntry's password can't be read back to bind with.
        ''' </summary>
        Public Function GetNetBiosName(ByVal DomainPath As String, ByVal DomainEntry As DirectoryEntry) As String
            Dim Server As String = ServerPath(DomainPath)
            Dim RootDSE As New DirectoryEntry(Server & "/RootDSE")
            Dim ConfigurationPath As String = CStr(RootDSE.Properties("configurationNamingContext").Value)
            Dim DomainDN As String = CStr(RootDSE.Properties("defaultNamingContext").Value)
            Dim PartitionsEntry As New DirectoryEntry(Server & "/CN=Partitions," & ConfigurationPath)
            Dim Searcher As New DirectorySearcher(PartitionsEntry, "(&(objectClass=crossRef)(nCName=" & EscapeFilterValue(DomainDN) & "))", {"nETBIOSName"})
            Searcher.SearchScope = SearchScope.OneLevel
            Dim Partition As SearchResult = Searcher.FindOne()
            If Partition Is Nothing OrElse Partition.Properties("nETBIOSName").Count = 0 Then Return ""
            Return CStr(Partition.Properties("nETBIOSName")(0))
        End Function

        ''' <summary>
        ''' The user's primary SMTP address: the proxyAddresses value written "SMTP:", else the mail
        ''' attribute, else "". Throws ELDANORException (UserNotFound) when the user is not found.
        ''' </summary>
        Public Function GetPrimaryMailAdressNew(ByVal UserName As String, ByVal DomainEntry As DirectoryEntry) As String
            Dim User As SearchResult = GetUserInfoNew(UserName, DomainEntry)
            If User Is Nothing Then Throw New ELDANOR.ELDANORException(ELDANOR.ELDANORExceptionCode.UserNotFound)
            For Each ProxyAddress As Object In User.Properties("proxyAddresses")
                If CStr(ProxyAddress).StartsWith("SMTP:", StringComparison.Ordinal) Then Return Mid(CStr(ProxyAddress), 6)
            Next
            If User.Properties("mail").Count > 0 Then Return CStr(User.Properties("mail")(0))
            Return ""
        End Function

        ''' <summary>
        ''' The DNS name of an Exchange server of the given version that holds the given role, found in
        ''' the configuration partition of Domain, bound with the account DomainAccounts stores for
        ''' it. "" when there is none, or for a version that has no servers of its own.
        ''' </summary>
        Public Function GetExchangeServerNew(ByVal Domain As String, ByVal ServerRole As ELDANOR.Common.ExchangeServerRoleType, ByVal ExchangeVersion As ELDANOR.Common.ExchangeSetting, ByVal SQLDBConnection As SqlConnection) As String
            Dim VersionPrefix As String
            Select Case ExchangeVersion
                Case ELDANOR.Common.ExchangeSetting.Exchange_2007
                    VersionPrefix = "Version 8."
                Case ELDANOR.Common.ExchangeSetting.Exchange_2010
                    VersionPrefix = "Version 14."
                Case ELDANOR.Common.ExchangeSetting.Exchange_2013
                    VersionPrefix = "Version 15.0"
                Case ELDANOR.Common.ExchangeSetting.Exchange_2016
                    VersionPrefix = "Version 15.1"
                Case Else
                    Return ""
            End Select

            Dim DomainUser As String = ""
            Dim DomainPassword As String = ""
            Using Command As New SqlCommand("Select DomainUser, DomainPassword From DomainAccounts Where (Domain = @Domain)", SQLDBConnection)
                Command.Parameters.AddWithValue("@Domain", If(Domain, ""))
                Using Reader As SqlDataReader = Command.ExecuteReader()
                    If Not Reader.Read() Then Return ""
                    DomainUser = CStr(Reader("DomainUser"))
                    DomainPassword = CStr(Reader("DomainPassword"))
                End Using
            End Using

            Dim Account As String = Domain & "\" & DomainUser
            Dim RootDSE As New DirectoryEntry("LDAP://" & Domain & "/RootDSE", Account, DomainPassword)
            Dim ConfigurationPath As String = CStr(RootDSE.Properties("configurationNamingContext").Value)
            Dim ConfigurationEntry As New DirectoryEntry("LDAP://" & Domain & "/" & ConfigurationPath, Account, DomainPassword)
            Dim Searcher As New DirectorySearcher(ConfigurationEntry, "(objectClass=msExchExchangeServer)", {"cn", "serialNumber", "msExchCurrentServerRoles", "dNSHostName"})
            Searcher.SearchScope = SearchScope.Subtree
            For Each Server As SearchResult In Searcher.FindAll()
                If Server.Properties("serialNumber").Count = 0 OrElse Server.Properties("msExchCurrentServerRoles").Count = 0 Then Continue For
                If Not CStr(Server.Properties("serialNumber")(0)).StartsWith(VersionPrefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                If (CInt(Server.Properties("msExchCurrentServerRoles")(0)) And ServerRole) = 0 Then Continue For
                If Server.Properties("dNSHostName").Count > 0 Then Return CStr(Server.Properties("dNSHostName")(0))
                Return CStr(Server.Properties("cn")(0))
            Next
            Return ""
        End Function

        Private Shared Function ServerPath(ByVal DomainPath As String) As String
            Dim Server As String = Mid(DomainPath, Len("LDAP://") + 1)
            If Server.Contains("/") Then Server = Server.Substring(0, Server.IndexOf("/"))
            Return "LDAP://" & Server
        End Function

        ''' <summary>
        ''' Escapes the characters RFC 4515 reserves in a filter value.
        ''' </summary>
        Private Shared Function EscapeFilterValue(ByVal Value As String) As String
            Return If(Value, "").Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
        End Function
    End Class

End Namespace

Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports Microsoft.Win32
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn
Imports UM = UserManagement.UserManagement

''' <summary>
''' Gives ServiceEndpoint a contract description so the endpoint checks can build endpoints without
''' a real service.
''' </summary>
<ServiceContract>
Public Interface IPing
    <OperationContract>
    Function Ping() As String
End Interface

Public Class OutsideSystemTests
    ''' <summary>
    ''' The address scheme matters: Set_WebRef_Settings chooses the security mode from it.
    ''' </summary>
    Private Shared Function Endpoint(Binding As Binding, Address As String) As ServiceEndpoint
        Return New ServiceEndpoint(ContractDescription.GetContract(GetType(IPing)), Binding, New EndpointAddress(Address))
    End Function

    <Fact>
    Public Sub TabulexDataIsFetchedWithItsLicenseHeaders()
        Dim Listener As New HttpListener
        ' Listens on a random local port between 20000 and 40000.
        Dim Port As Integer = New Random().Next(20000, 40000)
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Served = Threading.Tasks.Task.Run(Function()
                                                   Dim Context = Listener.GetContext()
                                                   Dim Headers As String = Context.Request.Headers("X-Tabulex-IdentityType") & "|" & Context.Request.Headers("X-Tabulex-License") & "|" & Context.Request.UserAgent
                                                   Dim Body = Text.Encoding.UTF8.GetBytes("[{""id"":1}]")
                                                   Context.Response.OutputStream.Write(Body, 0, Body.Length)
                                                   Context.Response.Close()
                                                   Return Headers
                                               End Function)
        ' The fetch returns the response body unchanged. The license argument travels as a header
        ' beside a fixed identity type and user agent.
        Assert.Equal("[{""id"":1}]", New UM().GetDataFromTabulexURL("http://127.0.0.1:" & Port & "/api/students", "LIC-42"))
        Assert.Equal("TrioIdentity|LIC-42|(Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; Trident/5.0))", Served.Result)
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub OracleSettingsAreWrittenAsTheDriverReadsThem()
        Dim Manager As New UM
        ' Standard style builds a full DESCRIPTION data source, while EZConnect uses
        ' host:port/service. An undefined ConnectionType value throws.
        Assert.Equal("Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=db)(PORT=1521)))(CONNECT_DATA=(SERVICE_NAME=EASY)));User Id=u;Password=p;Validate Connection=true;", Manager.MakeOracleConnectionString("u", "p", "db", "1521", "EASY", UM.ConnectionType.Oracle_Standard))
        Assert.Equal("User Id=u;Password=p;Data Source=db:1521/EASY", Manager.MakeOracleConnectionString("u", "p", "db", "1521", "EASY", UM.ConnectionType.Oracle_EZConnect))
        Assert.Throws(Of Exception)(Function() Manager.MakeOracleConnectionString("u", "p", "db", "1521", "EASY", CType(9, UM.ConnectionType)))
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("TNS_ADMIN", Folder)
        Manager.CreateTNSNames_ORA("db", "1521", "EASY")
        Dim Easy As String = File.ReadAllText(Path.Combine(Folder, "TNSnames.ora"))
        ' The first file uses alias "EASYC" with a SID entry.
        Assert.StartsWith("EASYC = ", Easy)
        Assert.Contains("(ADDRESS = (PROTOCOL = TCP)(Host = db)(Port = 1521))", Easy)
        Assert.Contains("(SID = EASY)", Easy)
        Manager.CreateTNSNames_ORA_SIS("sis", "1522", "SISDB")
        ' The second call replaces the file rather than appending, because its content now starts
        ' with "SIS = " and uses SERVICE_NAME.
        Dim Sis As String = File.ReadAllText(Path.Combine(Folder, "TNSnames.ora"))
        Assert.StartsWith("SIS = ", Sis)
        Assert.Contains("(HOST = sis)(PORT = 1522)", Sis)
        Assert.Contains("(SERVICE_NAME = SISDB)", Sis)
        Environment.SetEnvironmentVariable("TNS_ADMIN", Nothing)
        Assert.Throws(Of Exception)(Sub() Manager.CreateTNSNames_ORA("db", "1521", "EASY"))
    End Sub

    <Fact>
    Public Sub EndpointsGetLargeMessagesTimeoutsAndTheirSecurityMode()
        Dim Manager As New UM
        Dim Secure = Endpoint(New BasicHttpBinding(), "https://svc.example/ping")
        ' https gets Transport security and http gets TransportCredentialOnly. The size limit
        ' rises to Integer.MaxValue, and the second argument sets minutes, so 5 gives a 5-minute
        ' send timeout.
        Manager.Set_WebRef_Settings(Secure, 5)
        Dim SecureBinding = CType(Secure.Binding, BasicHttpBinding)
        Assert.Equal(BasicHttpSecurityMode.Transport, SecureBinding.Security.Mode)
        Assert.Equal(Integer.MaxValue, SecureBinding.MaxReceivedMessageSize)
        Assert.Equal(TimeSpan.FromMinutes(5), SecureBinding.SendTimeout)
        Dim Plain = Endpoint(New BasicHttpBinding(), "http://svc.example/ping")
        Manager.Set_WebRef_Settings(Plain, 1)
        Assert.Equal(BasicHttpSecurityMode.TransportCredentialOnly, CType(Plain.Binding, BasicHttpBinding).Security.Mode)

        Dim Basic = Endpoint(New BasicHttpBinding(), "http://svc.example/ping")
        ' Basic bindings get buffer and message sizes of 2147483647 and timeouts in minutes.
        Manager.UpdateEndPointSettings(Basic, 3)
        Assert.Equal(2147483647, CType(Basic.Binding, BasicHttpBinding).MaxBufferSize)
        Assert.Equal(TimeSpan.FromMinutes(3), Basic.Binding.ReceiveTimeout)
        ' For custom bindings the HTTP or HTTPS transport element is raised. A TCP transport,
        ' whether custom or NetTcpBinding, throws.
        Dim Custom = Endpoint(New CustomBinding(New TextMessageEncodingBindingElement(), New HttpsTransportBindingElement()), "https://svc.example/ping")
        Manager.UpdateEndPointSettings(Custom, 2)
        Assert.Equal(2147483647, CType(Custom.Binding, CustomBinding).Elements.Find(Of HttpsTransportBindingElement)().MaxReceivedMessageSize)
        Assert.Equal(TimeSpan.FromMinutes(2), Custom.Binding.SendTimeout)
        Dim PlainCustom = Endpoint(New CustomBinding(New TextMessageEncodingBindingElement(), New HttpTransportBindingElement()), "http://svc.example/ping")
        Manager.UpdateEndPointSettings(PlainCustom, 2)
        Assert.Equal(2147483647, CType(PlainCustom.Binding, CustomBinding).Elements.Find(Of HttpTransportBindingElement)().MaxReceivedMessageSize)
        Assert.Throws(Of Exception)(Sub() Manager.UpdateEndPointSettings(Endpoint(New CustomBinding(New TextMessageEncodingBindingElement(), New TcpTransportBindingElement()), "net.tcp://svc.example/ping"), 2))
        Assert.Throws(Of Exception)(Sub() Manager.UpdateEndPointSettings(Endpoint(New NetTcpBinding(), "net.tcp://svc.example/ping"), 2))

        ' Of the two policy results tried, only None is accepted.
        Assert.True(Manager.CertificateCheck(Nothing, Nothing, Nothing, Security.SslPolicyErrors.None))
        Assert.False(Manager.CertificateCheck(Nothing, Nothing, Nothing, Security.SslPolicyErrors.RemoteCertificateNameMismatch))
    End Sub

    <Fact>
    Public Sub IMacrosIsFoundInTheUninstallListAndGetsItsLicense()
        ' The path ends in "/" because the license value is expected to be Path followed directly
        ' by the file name.
        Dim Manager As New UM With {.Path = "/opt/suite/"}
        Dim Uninstall As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        ' A unique entry name keeps the test from touching existing uninstall entries. Writing
        ' under LocalMachine needs administrator rights.
        Dim Entry As String = "UMTest-" & Guid.NewGuid().ToString("N")
        Try
            Using Key = Registry.LocalMachine.CreateSubKey(Uninstall & "\" & Entry)
                Key.SetValue("DisplayName", "Other tool")
            End Using
            ' Detection goes by the entry's DisplayName. Overwriting it with the matching name
            ' flips the result to True and also writes the license settings under CurrentUser.
            Assert.False(Manager.CheckIfImacrosIsInstalled())
            Using Key = Registry.LocalMachine.CreateSubKey(Uninstall & "\" & Entry)
                Key.SetValue("DisplayName", "iMacros 12 Enterprise")
            End Using
            Assert.True(Manager.CheckIfImacrosIsInstalled())
            Using Key = Registry.CurrentUser.OpenSubKey("Software\Ipswitch\iMacros")
                Assert.Equal("/opt/suite/iMacros_license.txt", Key.GetValue("LicenseKey"))
                Assert.Equal("True", Key.GetValue("InstalledSamples"))
            End Using
        Finally
            ' Both trees are removed even if an assertion fails.
            Registry.LocalMachine.DeleteSubKeyTree(Uninstall & "\" & Entry, False)
            Registry.CurrentUser.DeleteSubKeyTree("Software\Ipswitch", False)
        End Try
    End Sub
End Class

<Collection("Database")>
Public Class ProxyTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub ProxyCredentialsComeFromTheRunningUsersDomainAccount()
        Dim Manager = Host.Start()
        ' Every out value starts as "x" so the test can see that each one is overwritten.
        Dim UserName As String = "x", Password As String = "x", Domain As String = "x", Proxy As String = "x"
        ' The original proxy variable is restored in Finally.
        Dim Saved As String = Environment.GetEnvironmentVariable("http_proxy")
        Try
            Environment.SetEnvironmentVariable("http_proxy", Nothing)
            ' With no proxy the call returns False and clears all four values.
            Assert.False(Manager.GetProxyInformation(UserName, Password, Domain, Proxy))
            Assert.Equal({"", "", "", ""}, {UserName, Password, Domain, Proxy})
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:3128")
            ' A proxy without a domain account for the running user returns True, but the proxy
            ' value stays "".
            Assert.True(Manager.GetProxyInformation(UserName, Password, Domain, Proxy))
            Assert.Equal("", Proxy)
            SqlServer.Execute(Manager, "Insert Into DomainAccounts (Domain, DomainUser, DomainPassword) Values ('school.local', '" & Environment.UserName & "', 'pw')")
            Assert.True(Manager.GetProxyInformation(UserName, Password, Domain, Proxy))
            ' The running user's account row supplies name, password and domain, and the proxy
            ' comes back with a trailing "/".
            Assert.Equal({Environment.UserName, "pw", "school.local", "http://127.0.0.1:3128/"}, {UserName, Password, Domain, Proxy})
        Finally
            Environment.SetEnvironmentVariable("http_proxy", Saved)
        End Try
    End Sub
End Class

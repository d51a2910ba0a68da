Imports System.Net.Mail
Imports ELDANOR
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn
Imports Stand = UserManagement.Tests.DirectoryAndMailStandIns

<Collection("Database")>
Public Class MailTests
    Private ReadOnly Host As SqlServerStandIn
    Private ReadOnly Outside As DirectoryAndMailStandIns

    Public Sub New(Host As SqlServerStandIn, Outside As DirectoryAndMailStandIns)
        Me.Host = Host
        Me.Outside = Outside
        ' Drains messages left over from earlier tests, so each test counts only its own. It then
        ' loads ann1, whose mail attribute differs from the proxy address with the uppercase SMTP:
        ' prefix, and cy3, which has no attributes.
        Outside.TakeMessages()
        Outside.SetDirectory(Stand.User("ann1", """mail"":""ann@school.local"",""proxyAddresses"":[""smtp:a@old.local"",""SMTP:ann.lee@school.local""]") & "," & Stand.User("cy3"))
    End Sub

    <Fact>
    Public Sub ProfessionalMailGoesFromAndToTheUsersPrimaryAddresses()
        Dim Manager = Host.Start()
        ' Registers the domain credentials used for "localhost". The X-Auth-User check below shows
        ' them authenticating the send.
        Stand.AddDomainAccount(Manager)
        SqlServer.Execute(Manager, "Insert Into Students (StudieNr, UserDomain) Values ('ann1', 'localhost'), ('cy3', 'localhost')")
        Manager.SendMailProfessional("ann1@localhost", "localhost", "Timetable", "Line 1" & vbCrLf & "Line 2", "", "ann1")
        Dim Message As String = Outside.TakeMessages().Single()
        Assert.Contains("X-Envelope-From: ann.lee@school.local", Message)
        Assert.Contains("X-Envelope-To: ann.lee@school.local", Message)
        Assert.Contains("X-Auth-User: localhost\" & Stand.DomainUser, Message)
        Assert.Contains("Subject: Timetable", Message)
        Assert.Contains("Line 1Line 2", Message)

        ' bo2 has no directory entry as the first argument, so the envelope sender falls back to
        ' bo2@localhost.
        Manager.SendMailProfessional("bo2", "localhost", "S", "B", "", "ann1")
        Assert.Contains("X-Envelope-From: bo2@localhost", Outside.TakeMessages().Single())
        ' An unknown last user sends nothing and raises nothing. cy3 has a directory entry but no
        ' address, and that case throws.
        Manager.SendMailProfessional("bo2", "localhost", "S", "B", "", "nobody")
        Assert.Empty(Outside.TakeMessages())
        Assert.Throws(Of Exception)(Sub() Manager.SendMailProfessional("ann1", "localhost", "S", "B", "", "cy3"))
        ' A domain with no stored account raises the coded Domain_does_not_exist_in_ELDANOR
        ' exception.
        Dim Unknown = Assert.Throws(Of ELDANORException)(Sub() Manager.SendMailProfessional("ann1", "other.local", "S", "B", "", "ann1"))
        Assert.Equal(ELDANORExceptionCode.Domain_does_not_exist_in_ELDANOR, Unknown.ExceptionCode)
    End Sub

    <Fact>
    Public Sub AccountMailsUseTheirMailAccountRows()
        Dim Manager = Host.Start()
        ' The mail accounts get ids 1–3 in insertion order. The Pupils template points to 1,
        ' global errors to 2 and the SMS gateway to 3.
        SqlServer.Execute(Manager, "
Insert Into MailAccounts (MailAccountFrom, MailAccountTo, MailAccountMailServer, MailAccountUserName, MailAccountPassword) Values
 ('status@school.local', 'it@school.local', '127.0.0.1', 'status', 'p1'), ('errors@school.local', 'admin@school.local', '127.0.0.1', 'errors', 'p2'), ('sms@school.local', 'sms-admin@school.local', '127.0.0.1', 'sms', 'p3')
Insert Into ConfigurationTable (Template, Mail_ID) Values ('Pupils', 1)
Update Table_DatabaseInformation Set GlobalMailAddress = 2, Mail_ID = 3")
        ' Five sends yield three messages. Staff has no configuration row, and an error mail with
        ' an empty body is not sent. The remaining messages arrive in call order: status, error,
        ' SMS.
        Manager.SendStatusMail("Pupils", "Run done", "All fine")
        Manager.SendStatusMail("Staff", "Run done", "All fine")
        Manager.SendGlobalErrorMail("Failure", "Import failed")
        Manager.SendGlobalErrorMail("Failure", "")
        Manager.SendGlobalErrorMailSMSGatewayServer("Gateway", "Modem down")
        Dim Messages = Outside.TakeMessages()
        Assert.Equal(3, Messages.Count)
        Assert.Contains("X-Envelope-To: it@school.local", Messages(0))
        Assert.Contains("X-Auth-User: status", Messages(0))
        Assert.Contains("X-Envelope-From: errors@school.local", Messages(1))
        Assert.Contains("Import failed", Messages(1))
        Assert.Contains("X-Envelope-To: sms-admin@school.local", Messages(2))
        ' With no account rows the error mail is skipped without an exception.
        SqlServer.Execute(Manager, "Delete MailAccounts")
        Manager.SendGlobalErrorMail("Failure", "Import failed")
        Assert.Empty(Outside.TakeMessages())
    End Sub

    <Fact>
    Public Sub PlainMailsFormatBodiesAndReportFailures()
        Dim Manager = Host.Start()
        ' CR/LF is stripped from the subject ("Twolines"). In the body each line break becomes
        ' <br> unless the line already ends with <br>, so "x<br>", "y", "z" gives "x<br>y<br>z".
        Manager.SendMail("a@school.local", "b@school.local", "Two" & vbCrLf & "lines", "x<br>" & vbCrLf & "y" & vbCrLf & "z", "127.0.0.1", "u", "p", True)
        ' An empty recipient sends nothing, which is why five calls give four messages.
        Manager.SendMail("a@school.local", "", "S", "B", "127.0.0.1", "u", "p", True)
        ' The merge-letter variant keeps the body's CR/LF unchanged. The picture-path variant
        ' converts them to <br>.
        Manager.SendMail_MergeLetter("a@school.local", "b@school.local", "Letter", "<p>1</p>" & vbCrLf & "<p>2</p>", "127.0.0.1", "u", "p", True)
        Manager.SendMailGetPicturePath("a@school.local", "b@school.local", "Pictures", "p1" & vbCrLf & "p2", "127.0.0.1", "u", "p", True)
        ' This overload takes a prebuilt MailMessage, with the arguments in the order user,
        ' server, password.
        Manager.SendMail(New MailMessage("c@school.local", "d@school.local", "Built", "Body"), "u", "127.0.0.1", "p")
        Dim Messages = Outside.TakeMessages()
        Assert.Equal(4, Messages.Count)
        Assert.Contains("Subject: Twolines", Messages(0))
        Assert.Contains("x<br>y<br>z", Messages(0))
        Assert.Contains("Content-Type: text/html", Messages(0))
        Assert.Contains("<p>1</p>" & vbCrLf & "<p>2</p>", Messages(1))
        Assert.Contains("p1<br>p2", Messages(2))
        Assert.Contains("X-Envelope-From: c@school.local", Messages(3))

        ' The path needs a trailing separator because the log file name is built by concatenating
        ' Path, ScriptName and ".Log".
        Manager.Path = IO.Path.GetTempPath() & Guid.NewGuid().ToString("N") & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(Manager.Path)
        Manager.CreateLogFile()
        ' Nothing is expected to answer on port 1. With the last argument False the failure is
        ' only logged. With True it is thrown, and the log must still contain "(SendMail) Error".
        Manager.SendMail("a@school.local", "b@school.local", "S", "B", "127.0.0.1:1", "u", "p", False)
        Assert.ThrowsAny(Of Exception)(Sub() Manager.SendMail("a@school.local", "b@school.local", "S", "B", "127.0.0.1:1", "u", "p", True))
        Manager.CloseLogFile()
        Assert.Contains("(SendMail) Error", IO.File.ReadAllText(Manager.Path & Manager.ScriptName & ".Log"))
    End Sub
End Class

<Collection("Database")>
Public Class DirectoryTests
    Private ReadOnly Host As SqlServerStandIn
    Private ReadOnly Outside As DirectoryAndMailStandIns

    Public Sub New(Host As SqlServerStandIn, Outside As DirectoryAndMailStandIns)
        Me.Host = Host
        Me.Outside = Outside
    End Sub

    <Fact>
    Public Sub DomainEntriesAndLookupsComeFromTheDirectory()
        ' ann1 has an office and both kinds of address, bo2 has only a mail attribute, and cy3 has
        ' neither.
        Outside.SetDirectory(Stand.User("ann1", """mail"":""ann@school.local"",""proxyAddresses"":[""smtp:a@old.local"",""SMTP:ann.lee@school.local""],""physicalDeliveryOfficeName"":""Room 2""") & "," &
                             Stand.User("bo2", """mail"":""bo@school.local""") & "," & Stand.User("cy3"))
        Dim Manager = Host.Start()
        Stand.AddDomainAccount(Manager)
        Dim Domain = Manager.Connect2Domain("localhost")
        Dim Lookup As New Utilities.AD_WEB
        ' A known user returns its directory entry with properties. An unknown user returns
        ' Nothing instead of throwing.
        Dim Ann = Lookup.GetUserInfoNew("ann1", Domain)
        Assert.Equal("Room 2", Ann.Properties("physicalDeliveryOfficeName")(0))
        Assert.Null(Lookup.GetUserInfoNew("nobody", Domain))
        Assert.Equal("SCHOOL", Lookup.GetNetBiosName(Domain.Path, Domain))
        ' The primary address is the uppercase-SMTP proxy address, else the mail attribute, else
        ' "". Only a missing user throws UserNotFound.
        Assert.Equal("ann.lee@school.local", Lookup.GetPrimaryMailAdressNew("ann1", Domain))
        Assert.Equal("bo@school.local", Lookup.GetPrimaryMailAdressNew("bo2", Domain))
        Assert.Equal("", Lookup.GetPrimaryMailAdressNew("cy3", Domain))
        Assert.Equal(ELDANORExceptionCode.UserNotFound, Assert.Throws(Of ELDANORException)(Function() Lookup.GetPrimaryMailAdressNew("nobody", Domain)).ExceptionCode)

        Assert.Equal(ELDANORExceptionCode.Domain_does_not_exist_in_ELDANOR, Assert.Throws(Of ELDANORException)(Function() Manager.Connect2Domain("other.local")).ExceptionCode)
        ' A wrong stored password makes the connection itself fail.
        SqlServer.Execute(Manager, "Update DomainAccounts Set DomainPassword = 'wrong'")
        Assert.ThrowsAny(Of Exception)(Function() Manager.Connect2Domain("localhost"))
    End Sub

    <Fact>
    Public Sub ExchangeServersAreFoundByVersionAndRole()
        ' EX13 carries serial 15.0, role value 38 and a DNS host name. EX16 carries serial 15.1
        ' and role value 2, with no host name.
        Outside.SetDirectory("{""dn"":""CN=EX13,CN=Servers,CN=Configuration,DC=school,DC=local"",""attributes"":{""objectClass"":[""top"",""server"",""msExchExchangeServer""],""cn"":""EX13"",""serialNumber"":""Version 15.0 (Build 30847.31)"",""msExchCurrentServerRoles"":""38"",""dNSHostName"":""ex13.school.local""}}," &
                             "{""dn"":""CN=EX16,CN=Servers,CN=Configuration,DC=school,DC=local"",""attributes"":{""objectClass"":[""top"",""server"",""msExchExchangeServer""],""cn"":""EX16"",""serialNumber"":""Version 15.1 (Build 1713.5)"",""msExchCurrentServerRoles"":""2""}}")
        Dim Manager = Host.Start()
        Stand.AddDomainAccount(Manager)
        Dim Lookup As New Utilities.AD_WEB
        ' EX13 matches CAS for the 2013 setting and is returned by its dNSHostName. EX16 matches
        ' Mailbox for 2016 and, having no host name, is returned by its cn.
        Assert.Equal("ex13.school.local", Lookup.GetExchangeServerNew("localhost", ELDANOR.Common.ExchangeServerRoleType.CAS, ELDANOR.Common.ExchangeSetting.Exchange_2013, Manager.SQLDBConnection))
        Assert.Equal("EX16", Lookup.GetExchangeServerNew("localhost", ELDANOR.Common.ExchangeServerRoleType.Mailbox, ELDANOR.Common.ExchangeSetting.Exchange_2016, Manager.SQLDBConnection))
        ' EX16's role value is expected not to match CAS. Office_365 and an unknown domain return
        ' "" rather than throwing.
        Assert.Equal("", Lookup.GetExchangeServerNew("localhost", ELDANOR.Common.ExchangeServerRoleType.CAS, ELDANOR.Common.ExchangeSetting.Exchange_2016, Manager.SQLDBConnection))
        Assert.Equal("", Lookup.GetExchangeServerNew("localhost", ELDANOR.Common.ExchangeServerRoleType.CAS, ELDANOR.Common.ExchangeSetting.Office_365, Manager.SQLDBConnection))
        Assert.Equal("", Lookup.GetExchangeServerNew("other.local", ELDANOR.Common.ExchangeServerRoleType.CAS, ELDANOR.Common.ExchangeSetting.Exchange_2013, Manager.SQLDBConnection))
        Assert.Equal("ex13.school.local", Manager.GetExchangeServer(ELDANOR.Common.ExchangeSetting.Exchange_2013_Remote_Mailbox, ELDANOR.Common.ExchangeServerRoleType.HUB, "localhost"))
        ' The setting can also be passed as text, and "Exchange 2010" matches no server.
        Assert.Equal("EX16", Manager.GetExchangeServer("Exchange 2016 - Private mail", ELDANOR.Common.ExchangeServerRoleType.Mailbox, "localhost"))
        Assert.Equal("", Manager.GetExchangeServer("Exchange 2010", ELDANOR.Common.ExchangeServerRoleType.Mailbox, "localhost"))
    End Sub
End Class

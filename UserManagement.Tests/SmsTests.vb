Imports ELDANOR
Imports ELDANOR.Common.SMS
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn
Imports Stand = UserManagement.Tests.DirectoryAndMailStandIns

<Collection("Database")>
Public Class SmsTextTests
    Private ReadOnly Host As SqlServerStandIn
    Private ReadOnly Outside As DirectoryAndMailStandIns

    ''' <summary>
    ''' xUnit passes both fixtures to the constructor. The directory entries are set again for every
    ''' test.
    ''' </summary>
    Public Sub New(Host As SqlServerStandIn, Outside As DirectoryAndMailStandIns)
        Me.Host = Host
        Me.Outside = Outside
        ' ann1 has a mail address, a UPN and an office in the directory, while bo2 has only a
        ' name.
        Outside.SetDirectory(Stand.User("ann1", """mail"":""ann@school.local"",""userPrincipalName"":""ann1@school.local"",""physicalDeliveryOfficeName"":""Room 2""") & "," & Stand.User("bo2"))
    End Sub

    Private Function StartSchool() As Global.UserManagement.UserManagement
        Dim Manager = Host.Start()
        Stand.AddDomainAccount(Manager)
        ' ann1 and bo2 joined activity 1a ten days ago, and cy3 joins 2b in five days. teach has
        ' no activity. bo2's phone is "n/a" and bo2 never receives SMS. The extra table gives ann1
        ' a private email and an empty phone.
        SqlServer.Execute(Manager, "
Insert Into ConfigurationTable (Template, FQDNAddUser) Values ('Pupils', 'localhost')
Insert Into Students (StudieNr, Fornavne, Efternavn, FullName, MobilePhone, City, Aktivitet, ActivityDescription, Kort_Betegnelse, StartDato, SlutDato, Aktiviteter_StartDato, Action, TemplateNumber, PrimaryTemplateNumber, NeverReceiveSMS, UserDomain) Values
 ('ann1', 'Ann', 'Lee', 'Ann Lee', '+45 12 34 56 78', 'Aarhus', '1a', 'Class 1a', '1A', '" & SqlServer.Day(-10) & "', Null, '" & SqlServer.Day(-10) & "', 'Add', 1, 1, 0, 'localhost'),
 ('bo2', 'Bo', 'Berg', 'Bo Berg', 'n/a', 'Vejle', '1a', 'Class 1a', '1A', '" & SqlServer.Day(-10) & "', Null, '" & SqlServer.Day(-10) & "', 'Add', 1, 1, 1, 'localhost'),
 ('cy3', 'Cy', 'Dahl', 'Cy Dahl', '87654321', 'Odense', '2b', 'Class 2b', '2B', '" & SqlServer.Day(5) & "', Null, '" & SqlServer.Day(5) & "', 'Add', 1, 1, 0, 'localhost'),
 ('teach', 'Tea', 'Cher', 'Tea Cher', '11111111', '', '', '', '', Null, Null, Null, 'Add', 1, 1, 0, 'localhost')
Insert Into ActivitiesSMSPhoneNumbers (UserName, PhoneNumber, Email) Values ('ann1', '', 'ann@home.example')")
        Return Manager
    End Function

    <Fact>
    Public Sub MessagesAreFilledPerUserFromTablesAndDirectory()
        Dim Manager = StartSchool()
        ' The sender's name and phone are taken from the "teach" row. The results are sorted by
        ' user name even though the list gives bo2 first. <Activity> stays empty because no
        ' activity is passed, which leaves two spaces before "from".
        Dim Texts = Manager.GenerateSMS("teach", "Hi <First name> <Last name> (<Username>, <City>) <Email> <Office> <UPN> <NetBiosName>\<Domain> <Activity> from <Sender Name> <Sender MobilePhone>", {"bo2", "ann1"}, "", False)
        Assert.Equal({"ann1", "bo2"}, Texts.Select(Function(S) S.Username))
        Assert.Equal("Hi Ann Lee (ann1, Aarhus) ann@school.local Room 2 ann1@school.local SCHOOL\localhost  from Tea Cher 11111111", Texts(0).Message)
        ' The phone number keeps its spaces and + sign.
        Assert.Equal("+45 12 34 56 78", Texts(0).PhoneNumber)
        ' EMail comes from the extra table, not from the directory mail, which fills <Email> in
        ' the text.
        Assert.Equal("ann@home.example", Texts(0).EMail)
        Assert.Equal("localhost", Texts(0).Domain)
        Assert.False(Texts(0).NeverReceiveSMS)
        ' bo2 has no directory values, so <Email>, <Office> and <UPN> become empty, leaving four
        ' spaces in a row. The non-numeric "n/a" is returned as "".
        Assert.Equal("Hi Bo Berg (bo2, Vejle)    SCHOOL\localhost  from Tea Cher 11111111", Texts(1).Message)
        Assert.Equal("", Texts(1).PhoneNumber)
        Assert.True(Texts(1).NeverReceiveSMS)

        ' The text is cut to MaxSMSLength characters. "Dear <Name>, welcome" becomes "Dear Ann
        ' Lee, welcome", and its first 8 characters are "Dear Ann".
        Manager.MaxSMSLength = 8
        Assert.Equal("Dear Ann", Manager.GenerateSMS("", "Dear <Name>, welcome", {"ann1"}, "", False).Single().Message)
        ' No users and no activity, an unknown user, or an empty text each produce no messages.
        Assert.Empty(Manager.GenerateSMS("", "Text", Nothing, "", False))
        Assert.Empty(Manager.GenerateSMS("", "Text", {"nobody"}, "", False))
        Assert.Empty(Manager.GenerateSMS("", "", {"ann1"}, "", False))
    End Sub

    <Fact>
    Public Sub ActivityMessagesReachItsCurrentOrElseItsFutureUsers()
        Dim Manager = StartSchool()
        ' Without a user list, the activity's current members get messages, including bo2, who
        ' never receives SMS. <Activity StartDate> is written in the same form that SqlServer.Day
        ' produces.
        Assert.Equal({"Ann Lee: Class 1a (1A) " & SqlServer.Day(-10), "Bo Berg: Class 1a (1A) " & SqlServer.Day(-10)},
                     Manager.GenerateSMS("", "<Name>: <Activity description> (<Activity short description>) <Activity StartDate>", Nothing, "1a", False).Select(Function(S) S.Message))
        ' 2b has no current member, so its future member cy3 gets the message, and the last
        ' argument gives the same result either way.
        Assert.Equal({"cy3"}, Manager.GenerateSMS("", "<Username>", Nothing, "2b", False).Select(Function(S) S.Message))
        Assert.Equal({"cy3"}, Manager.GenerateSMS("", "<Username>", Nothing, "2b", True).Select(Function(S) S.Message))
        ' An unknown activity gives an empty result.
        Assert.Empty(Manager.GenerateSMS("", "<Username>", Nothing, "9z", False))
    End Sub

    <Fact>
    Public Sub GlobalMessagesFillAccountTagsAndUseTheUsersText()
        Dim Manager = StartSchool()
        ' User name, password and domain come from the arguments. The NetBIOS name is found for
        ' the "localhost" domain, and the first name comes from the user's Students row.
        Assert.Equal("ann1 / pw-1 @ localhost (SCHOOL) Ann", Manager.GenerateGlobalSMS("<Username> / <Password> @ <Domain> (<NetBiosName>) <First name>", "ann1", "pw-1", "localhost"))
        ' With an empty domain, <NetBiosName> stays in the text as written, while <First name> is
        ' still filled.
        Assert.Equal("bo2 <NetBiosName> <First name>", Manager.GenerateGlobalSMS("<Username> <NetBiosName> <First name>", "bo2", "", ""))
        ' For an unknown domain <NetBiosName> becomes empty, and an unknown user leaves <First
        ' name> empty.
        Assert.Equal("x  unknown.local", Manager.GenerateGlobalSMS("x <NetBiosName> <Domain>", "x", "", "unknown.local"))
    End Sub
End Class

<Collection("Database")>
Public Class PhoneLookupTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub NumbersAndContactsAreFoundForUsers()
        Dim Manager = Host.Start()
        ' ann1 has two rows, only one of which has a phone. bo2's phone is empty, but the extra
        ' table has a number for bo2. gus exists only in the extra table.
        SqlServer.Execute(Manager, "
Insert Into Students (StudieNr, MobilePhone, PrivateMail, NeverReceiveSMS, TemplateNumber, PrimaryTemplateNumber, UserDomain, AdminSystem) Values
 ('ann1', '12 34 56 78', 'ann@home.example', 1, 1, 1, 'school.local', 'Lectio'), ('ann1', Null, Null, 1, 2, 1, 'school.local', 'Easy'),
 ('bo2', '', Null, 0, 1, 1, 'school.local', 'Easy')
Insert Into ActivitiesSMSPhoneNumbers (UserName, PhoneNumber, Email, NeverReceiveSMS) Values ('bo2', '99999999', 'bo@home.example', 1), ('gus', '55555555', '', 0)")
        ' GetPhoneNumber reads Students only, so bo2 gives "" although the other table holds a
        ' number.
        Assert.Equal("12 34 56 78", Manager.GetPhoneNumber("ann1"))
        Assert.Equal("", Manager.GetPhoneNumber("bo2"))
#Disable Warning BC40000
        Assert.Equal("12 34 56 78", Manager.GetPhoneNumber("ann1", "ignored"))
#Enable Warning BC40000
        Dim Ann = Manager.GetContactInfo("ann1")
        Assert.Equal({"12 34 56 78", "ann@home.example", "True"}, {Ann.PhoneNumber, Ann.Email, CStr(Ann.DeniedSMS)})
        Dim Bo = Manager.GetContactInfo("bo2")
        ' For bo2 the extra table's number, email and NeverReceiveSMS win over the Students row's
        ' empty phone and 0.
        Assert.Equal({"99999999", "bo@home.example", "True"}, {Bo.PhoneNumber, Bo.Email, CStr(Bo.DeniedSMS)})
        Dim Guest = Manager.GetContactInfo("gus")
        Assert.Equal({"55555555", "", "False"}, {Guest.PhoneNumber, Guest.Email, CStr(Guest.DeniedSMS)})
        Dim Nobody = Manager.GetContactInfo("nobody")
        ' An unknown user gets empty fields, and DeniedSMS is True.
        Assert.Equal({"", "", "True"}, {Nobody.PhoneNumber, Nobody.Email, CStr(Nobody.DeniedSMS)})

        ' The bare number, the one starting with 45, +45 or 0045, all resolve to ann1, whose
        ' stored number has spaces. So the country code and spaces are removed before matching.
        For Each Form In {"12345678", "4512345678", "+4512345678", "004512345678"}
            Dim User As String = "", Domain As String = ""
            Manager.GetUsernameAndDomainFromMobilePhoneNumber(Form, User, Domain)
            Assert.Equal("ann1@school.local", User & "@" & Domain)
        Next
        Dim Kept As String = "kept", KeptDomain As String = "kept.local"
        ' When nothing matches, the ByRef arguments keep their earlier values.
        Manager.GetUsernameAndDomainFromMobilePhoneNumber("11111111", Kept, KeptDomain)
        Assert.Equal("kept@kept.local", Kept & "@" & KeptDomain)

        ' Each admin system appears once, and the expected order is not the insert order. A domain
        ' with no rows gives an empty list.
        Assert.Equal({"Easy", "Lectio"}, Manager.GetAdminSystems("ann1", "school.local"))
        Assert.Empty(Manager.GetAdminSystems("ann1", "other.local"))
    End Sub

    <Fact>
    Public Sub CountryCodeIsStrippedForLocalNumbersOnly()
        Dim Manager = Host.Start()
        ' With the default settings, 45 is removed from the front of local numbers. With True, a
        ' foreign "+46" becomes "0046" and a bare "46…" is left alone. With False, the "+" is
        ' simply dropped.
        Assert.Equal("12345678", Manager.SMSStripLocalCountryCode("+45 12 34 56 78", False))
        Assert.Equal("12345678", Manager.SMSStripLocalCountryCode("004512345678", True))
        Assert.Equal("12345678", Manager.SMSStripLocalCountryCode("4512345678", True))
        Assert.Equal("0046701234567", Manager.SMSStripLocalCountryCode("+46701234567", True))
        Assert.Equal("46701234567", Manager.SMSStripLocalCountryCode("+46701234567", False))
        Assert.Equal("46701234567", Manager.SMSStripLocalCountryCode("46701234567", True))
        SqlServer.Execute(Manager, "Update SMSServerSettings Set CountryCode = '47', LocalNumberLength = 8")
        ' The new settings only apply after being reloaded: now 47 followed by 8 digits is treated
        ' as local.
        Manager.GetSMSServerCountryCodeSettingsNoErrorHandling()
        Assert.Equal("12345678", Manager.SMSStripLocalCountryCode("+4712345678", False))
        SqlServer.Execute(Manager, "Delete SMSServerSettings")
        ' With no settings rows, or with no table at all, the reload keeps the CountryCode that
        ' was set by hand and throws nothing.
        Manager.CountryCode = "44"
        Manager.GetSMSServerCountryCodeSettingsNoErrorHandling()
        Assert.Equal("44", Manager.CountryCode)
        SqlServer.Execute(Manager, "Drop Table SMSServerSettings")
        Manager.GetSMSServerCountryCodeSettingsNoErrorHandling()
        Assert.Equal("44", Manager.CountryCode)
    End Sub
End Class

<Collection("Database")>
Public Class SmsGatewayServerTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub GatewayServerStartsAndKeepsTheSmsLog()
        ' The returned folder ends with a separator, since the ini file name is appended to it
        ' directly.
        Dim Folder As String = Host.NewProgramFolder()
        Dim Server As New Global.UserManagement.SMSGatewayServer
        Server.Init(True, Folder)
        Assert.Equal(ConnectionState.Open, Server.SQLDBConnection.State)
        ' After Init, SMSLog exists as a table and not as a view, trigger or function.
        ' SP_Write2SMSLog exists as a stored procedure.
        Assert.True(Server.DoesTableExist("SMSLog"))
        Assert.False(Server.DoesTableExist("Nope"))
        Assert.True(Server.DoesStoredProcedureExist("SP_Write2SMSLog"))
        Assert.False(Server.DoesViewExist("SMSLog"))
        Assert.False(Server.DoesTriggerExist("SMSLog"))
        Assert.False(Server.DoesUserDefinedFunctionExist("SMSLog"))
        Assert.False(Server.DoesIndexExist("IX", "SMSLog"))
        Using Command As New SqlClient.SqlCommand("Insert Into Gateways (URL, UserName, Password, ModemType) Values ('sms1.local/api', 'u', 'p', 1), ('https://sms2.local', 'u2', 'p2', 2)", Server.SQLDBConnection)
            Command.ExecuteNonQuery()
        End Using
        Dim Gateways = Server.GetGateways()
        Assert.Equal({"HTTP://sms1.local/api|sms1.local/api|FoxBox", "https://sms2.local|sms2.local|inLogicModem"}, Gateways.Select(Function(G) G.URL & "|" & G.HostName & "|" & G.ModemType.ToString))

        ' Both overloads store the status 5. The two rows get consecutive IDs.
        Dim Plain As Integer = Server.WriteSMS2Log(ModemTypes.iSMS, "12345678", "Hello", 5)
        Dim Sent As Integer = Server.WriteSMS2Log(ModemTypes.FoxBox, 1, "777", "87654321", "Hi", 5)
        Assert.Equal(Plain + 1, Sent)
        Assert.Equal(5, Server.GetSMSLogStatus(Plain))
        ' The success update finds the row by SMS_ID 777, returns its log ID and sets its status
        ' to 0.
        Assert.Equal(Sent, Server.UpdateSMSLog_Success(777, New DateTime(2024, 2, 3, 4, 5, 6), 1))
        Assert.Equal(0, Server.GetSMSLogStatusSMS_ID(777))
        ' Given an SMS_ID, the status text "3" is stored as the number 3 and the row's log ID is
        ' returned. The overload without the last argument takes a log ID instead.
        Assert.Equal(Sent, Server.UpdateSMS2LogStatus(777, "3", 1))
        Assert.Equal(3, Server.GetSMSLogStatus(Sent))
        Server.UpdateSMS2LogStatus(Plain, "4")
        Assert.Equal(4, Server.GetSMSLogStatus(Plain))
        ' Modem type, gateway, the new SMS_ID 888 and the send time are written to row Plain, and
        ' its status 4 stays.
        Server.UpdateSMS2Log(ModemTypes.inLogicModem, 2, Plain, 888, New DateTime(2024, 2, 3, 4, 5, 6))
        Assert.Equal(4, Server.GetSMSLogStatusSMS_ID(888))
        ' An unknown log ID throws ELDANORException with NotFound. An unknown SMS_ID throws
        ' exactly System.Exception, because Assert.Throws checks the exact type.
        Assert.Equal(ELDANORExceptionCode.NotFound, Assert.Throws(Of ELDANORException)(Function() Server.GetSMSLogStatus(999)).ExceptionCode)
        Assert.Throws(Of Exception)(Function() Server.GetSMSLogStatusSMS_ID(999))
        Server.Write2SMSReceiveLog(ModemTypes.FoxBox, "12345678", "Reply", "New", New DateTime(2024, 2, 3, 4, 5, 6))
        Using Command As New SqlClient.SqlCommand("Select Convert(nvarchar, ReceivedFromGateway, 120) + '|' + PhoneNumber + '|' + Message From SMSReceiveLog", Server.SQLDBConnection)
            Assert.Equal("2024-02-03 04:05:06|12345678|Reply", Command.ExecuteScalar())
        End Using
        Using Command As New SqlClient.SqlCommand("Select Convert(nvarchar, WhenSent, 120) + '|' + Convert(nvarchar, ModemType) + '|' + Convert(nvarchar, Gateway_ID) From SMSLog Where ID = " & Plain, Server.SQLDBConnection)
            ' The modem type is stored as its number, 2, next to gateway 2.
            Assert.Equal("2024-02-03 04:05:06|2|2", Command.ExecuteScalar())
        End Using

        Using Command As New SqlClient.SqlCommand("Update Table_DatabaseInformation Set DatabaseVersion = '1.0.8'", Server.SQLDBConnection)
            Command.ExecuteNonQuery()
        End Using
        ' The stored version is first set to an older value, and this call is expected to write
        ' back the value checked below.
        Server.Check4DatabaseInformationTable()
        Using Command As New SqlClient.SqlCommand("Select DatabaseVersion From Table_DatabaseInformation", Server.SQLDBConnection)
            Assert.Equal("19.3.5", Command.ExecuteScalar())
        End Using
        Server.CloseSQLConnections()
        Assert.Equal(ConnectionState.Closed, Server.SQLDBConnection.State)
    End Sub

    <Fact>
    Public Sub ExeFolderReadsTheIniOfItsBinFolder()
        Dim Folder As String = Host.NewProgramFolder()
        Dim Server As New Global.UserManagement.SMSGatewayServer
        Server.Init(True, Folder)
        Server.CloseSQLConnections()
        ' Folder ends with a separator, so the first GetDirectoryName only drops that separator
        ' and the second one gives the parent. For example, "/t/x/prog/" becomes "/t/x/prog" and
        ' then "/t/x".
        Dim Root As String = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(Folder))
        IO.Directory.CreateDirectory(IO.Path.Combine(Root, "bin"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Root, "exe"))
        IO.File.Copy(Folder & "UserManagement.ini", IO.Path.Combine(Root, "bin", "UserManagement.ini"), True)
        Dim FromExe As New Global.UserManagement.SMSGatewayServer
        ' With False, the ini file copied into the sibling "bin" folder is used, and the
        ' connection opens. UserManagement.Path is the given folder plus a trailing backslash.
        FromExe.Init(False, Root & "\exe")
        Assert.Equal(ConnectionState.Open, FromExe.SQLDBConnection.State)
        Assert.Equal(Root & "\exe\", FromExe.UserManagement.Path)
        FromExe.CloseSQLConnections()
    End Sub
End Class

Imports ELDANOR
Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn

''' <summary>
''' Checks how UserManagement copies guest and multiple users into Students and the activity tables,
''' which imported activities fall inside a template's date window, how contact information is read,
''' saved and exported, and how the Students table is read. Each test seeds its own fresh database
''' with SQL, calls one library method, and compares rows that SqlServerStandIn.Rows flattens to
''' "|"-joined text, with "null" for database nulls. Text date columns are written and compared as
''' dd-MM-yyyy strings from SqlServerStandIn.Day.
''' </summary>
<Collection("Database")>
Public Class UserTableTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    ''' <summary>
    ''' Every seeded row points to ConfigurationTable_ID 1, the template inserted just before, whose
    ''' DisableUsersNumericUpDown of 2 sets the grace in days after EndDato.
    ''' </summary>
    <Fact>
    Public Sub GuestUsersAreCopiedByTheirDatesAndDeletedAfterTheGrace()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into ConfigurationTable (Template, FQDNAddUser, DisableUsersNumericUpDown) Values ('Guests', 'guest.local', 2)
Insert Into GuestUsers (ConfigurationTable_ID, UserName, FirstName, LastName, StartDato, EndDato, CompanyName) Values
 (1, 'g-now', 'Gus', 'Now', DateAdd(day, -1, GetDate()), DateAdd(day, 5, GetDate()), 'Acme'),
 (1, 'g-open', 'Gus', 'Open', DateAdd(day, -1, GetDate()), Null, ''),
 (1, 'g-soon', 'Gus', 'Soon', DateAdd(day, 3, GetDate()), DateAdd(day, 10, GetDate()), ''),
 (1, 'g-ended', 'Gus', 'Ended', DateAdd(day, -9, GetDate()), DateAdd(day, -2, GetDate()), ''),
 (1, 'g-old', 'Gus', 'Old', DateAdd(day, -20, GetDate()), DateAdd(day, -3, GetDate()), ''),
 (1, '', 'No', 'Name', DateAdd(day, -1, GetDate()), Null, '')
Insert Into ActivitiesSMSPhoneNumbers (UserName, PhoneNumber) Values ('g-now', '12345678')")
        ' Copying twice must give the same three rows, so a repeated copy may not add duplicates.
        Manager.CopyGuestUsersToTables(False)
        Manager.CopyGuestUsersToTables(False)
        ' g-ended and g-old have ended, so they are not copied, and neither is the row without a
        ' name. g-soon starts in 3 days and so gets Action Future. Only g-now has a row in
        ' ActivitiesSMSPhoneNumbers, which supplies its mobile number, and an open EndDato is
        ' carried over as null.
        Assert.Equal({"g-now|Add|Gus Now|guest.local|12345678|Acme|" & SqlServer.Day(-1) & "|" & SqlServer.Day(5), "g-open|Add|Gus Open|guest.local|null||" & SqlServer.Day(-1) & "|null", "g-soon|Future|Gus Soon|guest.local|null||" & SqlServer.Day(3) & "|" & SqlServer.Day(10)},
                     SqlServer.Rows(Manager, "Select StudieNr, Action, FullName, UserDomain, MobilePhone, CompanyName, StartDato, SlutDato From Students Order By StudieNr"))
        ' The guests' activity is named after the template and takes its domain from FQDNAddUser.
        Assert.Equal({"Guests|Guests|guest.local"}, SqlServer.Rows(Manager, "Select Aktivitet, ADRunTemplate, ActivityDomain From Table_Aktivitet"))
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Count(*) From Table_Aktivitet_Web"))
        ' With True the copy goes to ImportFromDB, tagged 'Guest Users', and no rows are written
        ' to ImportFromDB_Aktivitet.
        Manager.CopyGuestUsersToTables(True)
        Assert.Equal(3, SqlServer.Scalar(Manager, "Select Count(*) From ImportFromDB Where RecordType = 'Guest Users'"))
        Assert.Equal(0, SqlServer.Scalar(Manager, "Select Count(*) From ImportFromDB_Aktivitet"))
        Manager.DeleteGuestUsersFromDB()
        ' With a grace of 2 days, g-ended (ended 2 days ago) stays and g-old (3 days ago) is
        ' deleted. The nameless row also stays, and the OrderBy on N = "" puts it last, because
        ' False sorts before True.
        Assert.Equal({"g-ended", "g-now", "g-open", "g-soon", ""}, SqlServer.Rows(Manager, "Select UserName From GuestUsers Order By UserName Desc").OrderBy(Function(N) N = "").ThenBy(Function(N) N).ToList())
    End Sub

    ''' <summary>
    ''' With DisableUsersNumericUpDown 0 there is no grace: lab-3, which ended yesterday, is neither
    ''' copied nor kept.
    ''' </summary>
    <Fact>
    Public Sub MultipleUsersJoinTheirGroupAndAreDeletedAfterTheGrace()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into ConfigurationTable (Template, FQDNAddUser, DisableUsersNumericUpDown) Values ('Shared', 'school.local', 0)
Insert Into MultipleUsers (ConfigurationTable_ID, UserName, GroupName, StartDato, EndDato) Values
 (1, 'lab-1', 'Lab', DateAdd(day, -1, GetDate()), DateAdd(day, 1, GetDate())),
 (1, 'lab-2', 'Lab', DateAdd(day, 4, GetDate()), Null),
 (1, 'lab-3', 'Lab', DateAdd(day, -5, GetDate()), DateAdd(day, -1, GetDate()))")
        Manager.CopyMultipleUsersToTables(False)
        Assert.Equal({"lab-1|Add|Lab|Multiple Users", "lab-2|Future|Lab|Multiple Users"}, SqlServer.Rows(Manager, "Select StudieNr, Action, Aktivitet, RecordType From Students Order By StudieNr"))
        ' Multiple users get their group as the activity, and the template as its Kort_Betegnelse.
        Assert.Equal({"Lab|Shared"}, SqlServer.Rows(Manager, "Select Aktivitet, Kort_Betegnelse From Table_Aktivitet"))
        Manager.DeleteMultipleUsersFromDB()
        Assert.Equal({"lab-1", "lab-2"}, SqlServer.Rows(Manager, "Select UserName From MultipleUsers Order By UserName"))
    End Sub

    ''' <summary>
    ''' The activity window is 7 days before the start and 3 days after the end. 1a starts in 5 days
    ''' and is taken, 1b starts in 10 and is not, 1c ended 2 days ago and is taken, 1d ended 5 days
    ''' ago and is not. u3's Del row is not taken.
    ''' </summary>
    <Fact>
    Public Sub ActivitiesAreTakenWithinTheTemplatesWindow()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into ActivitySettings (ActivitiesCreateBeforeStart, ActivitiesKeepAliveAfterEnd) Values (7, 3)
Insert Into ConfigurationTable (Template, FQDNAddUser, ActivitySettings_ID, ActivitiesADGroupName) Values ('Pupils', 'school.local', 1, 'Web-Pupils'), ('Staff', 'staff.local', 1, '')
Insert Into RunTemplatesSettings (ConfigurationTable_ID, Enabled) Values (1, 1)
Insert Into ImportFromDB (StudieNr, Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, Aktivitet, Kort_Betegnelse, Betegnelse, StartDato, SlutDato, Aktiviteter_StartDato, Aktiviteter_SlutDato) Values
 ('u1', 'Pupils', 'Pupils', 1, 1, 'Add', '1a', '1a', 'Class 1a', '" & SqlServer.Day(-30) & "', Null, '" & SqlServer.Day(5) & "', Null),
 ('u1', 'Pupils', 'Pupils', 1, 1, 'Add', '1b', '1b', 'Class 1b', '" & SqlServer.Day(-30) & "', Null, '" & SqlServer.Day(10) & "', Null),
 ('u2', 'Pupils', 'Pupils', 1, 1, 'Add', '1c', '1c', 'Class 1c', '" & SqlServer.Day(-30) & "', '" & SqlServer.Day(-2) & "', '" & SqlServer.Day(-30) & "', '" & SqlServer.Day(-2) & "'),
 ('u2', 'Pupils', 'Pupils', 1, 1, 'Add', '1d', '1d', 'Class 1d', '" & SqlServer.Day(-30) & "', '" & SqlServer.Day(-5) & "', '" & SqlServer.Day(-30) & "', '" & SqlServer.Day(-5) & "'),
 ('u3', 'Pupils', 'Pupils', 1, 1, 'Del', '1e', '1e', 'Class 1e', '" & SqlServer.Day(-30) & "', Null, '" & SqlServer.Day(-1) & "', Null),
 ('u4', 'Staff', 'Staff', 2, 2, 'Add', 'S1', 'S1', 'Staff room', '" & SqlServer.Day(-30) & "', Null, '" & SqlServer.Day(-1) & "', Null)")
        Manager.Insert_ImportFromDB_Aktivitet()
        ' S1 is taken but its ADRunTemplate is null, because RunTemplatesSettings enables run
        ' templates only for ConfigurationTable row 1, Pupils.
        Assert.Equal({"1a|Pupils|school.local|Pupils", "1c|Pupils|school.local|Pupils", "S1|Staff|staff.local|null"}, SqlServer.Rows(Manager, "Select Aktivitet, Template, ActivityDomain, ADRunTemplate From ImportFromDB_Aktivitet Order By Aktivitet"))
        Manager.Insert_ImportFromDB_Aktivitet_Web()
        ' AccessGroup comes from the template's ActivitiesADGroupName, which is 'Web-Pupils' for
        ' the Pupils rows and empty for Staff.
        Assert.Equal({"1a|Web-Pupils", "1c|Web-Pupils", "S1|"}, SqlServer.Rows(Manager, "Select Aktivitet, AccessGroup From ImportFromDB_Aktivitet_Web Order By Aktivitet"))
    End Sub

    <Fact>
    Public Sub ContactInformationIsReadSavedAndExported()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into ConfigurationTable (Template, UNICAccountSettings_ID) Values ('Pupils', 1)
Insert Into Students (StudieNr, Fornavne, Efternavn, City, PostNummer, MobilePhone, PhoneNumber, RecordType, Action, AdminSystem, UserType, TemplateNumber, PrimaryTemplateNumber, StartDato, SlutDato, BirthDay) Values
 ('ann1', 'Ann', 'Lee', Null, '8000', Null, '111', 'Student', 'Add', 'Easy', 'Student', 1, 1, '01-08-2020', '30-06-2023', '05-03-2008'),
 ('ann1', 'Ann', 'Lee', 'Aarhus', '8001', '222', Null, 'Student', 'Add', 'Easy', 'Student', 1, 1, '01-08-2019', '30-06-2024', '05-03-2008')")
        ' Leaving starts as "Kept" so the test can show that GetUserInformation leaves it alone.
        Dim City As String = "", Zip As String = "", Area As String = "", Street As String = "", Phone As String = "", Mobile As String = "", Internal As String = "", Leaving As String = "Kept"
        Manager.GetUserInformation("ann1", "Student", Leaving, City, Zip, Area, Street, Phone, Mobile, Internal)
        ' ann1 has two rows, and each value comes from whichever row holds one: City and Mobile
        ' from the second row, Zip and Phone from the first.
        Assert.Equal({"Kept", "Aarhus", "8000", "", "111", "222"}, {Leaving, City, Zip, Street, Phone, Mobile})

        Dim Info As New Global.UserManagement.UserInfo(Manager.SQLDBConnection, "ann1")
        Assert.Equal("Ann", Info.FirstName)
        Assert.Equal("222", Info.MobilePhone)
        Assert.Null(Info.PrivateMail)
        ' StartDate and EndDate span both rows, taking the earliest start (2019) and the latest
        ' end (2024), as DateTime text in the current culture.
        Assert.Equal(New DateTime(2019, 8, 1).ToString(), Info.StartDate)
        Assert.Equal(New DateTime(2024, 6, 30).ToString(), Info.EndDate)
        Info.PrivateMobilePhone = "333"
        Info.PrivateMail = "ann@home.example"
        Info.NeverReceiveSMS = True
        ' Saving twice must not duplicate rows. The private mobile number goes into MobilePhone of
        ' every Students row, as the Distinct query shows, and into a single
        ' ActivitiesSMSPhoneNumbers row and a single export row that has no AdminSystem.
        Info.SaveInfo(Info, Manager.SQLDBConnection, True)
        Info.SaveInfo(Info, Manager.SQLDBConnection, True)
        Assert.Equal({"333|ann@home.example|True"}, SqlServer.Rows(Manager, "Select Distinct MobilePhone, PrivateMail, NeverReceiveSMS From Students"))
        Assert.Equal({"ann1|333|ann@home.example|True"}, SqlServer.Rows(Manager, "Select UserName, PhoneNumber, Email, NeverReceiveSMS From ActivitiesSMSPhoneNumbers"))
        Assert.Equal({"ann1|null|333|ann@home.example"}, SqlServer.Rows(Manager, "Select UserName, AdminSystem, PrivateMobilePhone, PrivateMail From ExportUserInfoToAdminSystems"))

        ' A UserInfo holding only Username and PicturePrivacySetting keeps MobilePhone at 333, but
        ' its unset NeverReceiveSMS is still written, as False.
        Dim Preferences As New Global.UserManagement.UserInfo With {.Username = "ann1", .PicturePrivacySetting = 2}
        Preferences.SaveInfo(Preferences, Manager.SQLDBConnection, True)
        Assert.Equal({"333|False|2"}, SqlServer.Rows(Manager, "Select Distinct MobilePhone, NeverReceiveSMS, PicturePrivacySetting From Students"))

        SqlServer.Execute(Manager, "Insert Into ExportUserInfoToAdminSystems (UserName, AdminSystem) Values ('gone', 'Easy'), ('ann1', 'Other')")
        ' Only the export row whose user and AdminSystem match a Students row ('ann1', 'Easy') is
        ' filled in, and rows for an unknown user or another admin system stay null until the
        ' cleanup removes them.
        Manager.Populate_ExportUserInfoToAdminSystems()
        Assert.Equal({"ann1|Easy|Student|333", "ann1|Other|null|null", "gone|Easy|null|null"}, SqlServer.Rows(Manager, "Select UserName, AdminSystem, UserType, PrivateMobilePhone From ExportUserInfoToAdminSystems Order By UserName, AdminSystem"))
        Manager.CleanUp_ExportUserInfoToAdminSystems()
        Assert.Equal({"ann1|Easy"}, SqlServer.Rows(Manager, "Select UserName, AdminSystem From ExportUserInfoToAdminSystems"))
        ' With one row's StartDato set to Null, StartDate still comes from the other row.
        SqlServer.Execute(Manager, "Update Students Set StartDato = Null Where PostNummer = '8000'")
        Assert.Equal(New DateTime(2019, 8, 1).ToString(), New Global.UserManagement.UserInfo(Manager.SQLDBConnection, "ann1").StartDate)
    End Sub

    <Fact>
    Public Sub StudentsTableReadsMergeRowsAndPickValues()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into Fronter_Learners (UserName) Values ('ann1')
Insert Into Students (StudieNr, Fornavne, City, WorkMail, RecordType, Action, BirthDay, Template, Aktivitet, IDFromAdministrativeSystem) Values
 ('ann1', 'Ann', '', Null, 'Student', 'Add', '05-03-2008', 'Pupils', 'b', 'ID-1'),
 ('ann1', 'Ann', 'Aarhus', 'ann@school.example', 'Student', 'Add', '05-03-2008', 'Pupils', 'a', 'ID-1'),
 ('bo2', 'Bo', 'Vejle', Null, 'Student', 'Add', Null, 'Pupils', 'c', Null),
 ('cy3', 'Cy', 'Odense', Null, 'Employee', 'Add', Null, 'Staff', 'd', Null),
 ('pc1', Null, Null, Null, 'ComputerAccount', 'Add', Null, 'Pc', 'e', Null)
Insert Into Students_Before_Criteria (StudieNr, CPR, Aktivitet, RecordType) Values ('dy4', '0101', 'x', 'UserAccount')")
        ' Only Student rows come back, ann1 and bo2. ann1's two rows merge into one user with the
        ' non-empty City and WorkMail, and a BirthDay parsed from dd-MM-yyyy.
        Dim All = Manager.GetAllUsersInformationFromStudentsTable(UserTypes.Student, ELDANORPrograms.GetStudents)
        Assert.Equal({"ann1", "bo2"}, All.Select(Function(U) U.UserName))
        Assert.Equal("Aarhus", All(0).City)
        Assert.Equal("ann@school.example", All(0).WorkMail)
        Assert.Equal(New DateTime(2008, 3, 5), All(0).BirthDay)
        ' For Fronter only users listed in Fronter_Learners are returned, and cy3 is an Employee,
        ' so asking for it as a Student gives nothing.
        Assert.Equal({"ann1"}, Manager.GetAllUsersInformationFromStudentsTable(UserTypes.Student, ELDANORPrograms.Fronter).Select(Function(U) U.UserName))
        Assert.Equal({"cy3"}, Manager.GetAllUsersInformationFromStudentsTable(UserTypes.Employee, ELDANORPrograms.GetStudents).Select(Function(U) U.UserName))
        Assert.Empty(Manager.GetAllUsersInformationFromStudentsTable(UserTypes.Student, ELDANORPrograms.GetStudents, "cy3"))

        ' RecordType becomes UserAccount so that lookups by ObjectTypes.UserAccount find ann1.
        SqlServer.Execute(Manager, "Update Students Set RecordType = 'UserAccount' Where StudieNr = 'ann1'")
        Assert.Equal("a", Manager.GetValueFromStudentsTable("ann1", "Aktivitet", ObjectTypes.UserAccount))
        ' ann1 has two rows, with Aktivitet 'a' and 'b', and the fourth argument False makes the
        ' lookup return the other row's value.
        Assert.Equal("b", Manager.GetValueFromStudentsTable("ann1", "Aktivitet", ObjectTypes.UserAccount, False))
        Assert.Equal("e", Manager.GetValueFromStudentsTable("pc1", "Aktivitet", ObjectTypes.ComputerAccount, Template:="Pc"))
        ' With UseStudents_Before_Criteria the key is matched against that table's CPR column,
        ' '0101' for dy4.
        Assert.Equal("x", Manager.GetValueFromStudentsTable("0101", "Aktivitet", ObjectTypes.UserAccount, UseStudents_Before_Criteria:=True))
        ' "<Not Used>" returns the key it was given, and a given IDFromAdministrativeSystem is
        ' returned instead of the stored one.
        Assert.Equal("ann1", Manager.GetValueFromStudentsTable("ann1", "<Not Used>", ObjectTypes.UserAccount))
        Assert.Equal("Given", Manager.GetValueFromStudentsTable("ann1", "IDFromAdministrativeSystem", ObjectTypes.UserAccount, IDFromAdministrativeSystem:="Given"))
        ' pc1 is a ComputerAccount, so looking it up as a UserAccount throws ELDANORException with
        ' code LogOK, while a blank name throws a plain Exception.
        Dim Missing = Assert.Throws(Of ELDANORException)(Function() Manager.GetValueFromStudentsTable("pc1", "Aktivitet", ObjectTypes.UserAccount))
        Assert.Equal(ELDANORExceptionCode.LogOK, Missing.ExceptionCode)
        Assert.Throws(Of Exception)(Function() Manager.GetValueFromStudentsTable(" ", "Aktivitet", ObjectTypes.UserAccount))
    End Sub
End Class

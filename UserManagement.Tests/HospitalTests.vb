Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn

<Collection("Database")>
Public Class HospitalTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    ' Four employees of one ward: starting within the window, starting after it, left within the
    ' keep-alive and left before it.
    Private Function StartHospital() As Global.UserManagement.UserManagement
        Dim Manager = Host.Start()
        ' With a 3-day creation window and a 2-day keep-alive, start offsets 3 and 4 fall just
        ' inside and just outside the window, and leaving offsets -1 and -2 fall inside and
        ' outside the keep-alive; E4 is also inactive in SLI.
        SqlServer.Execute(Manager, "
Insert Into ConfigurationTable (Template, FQDNAddUser, SygehusCreateUserHowManyDaysBeforeHeStarts, SygehusKeepAliveUser) Values ('Hospital', 'hosp.local', 3, 2)
Insert Into Sygehus_Lokation (Lokation, CompanyName, Address, PostalCode, City, PhoneNumber, SMSPasscode) Values ('North', 'Region', 'Main St 1', '8000', 'Aarhus', '7000', '42')
Insert Into Business_OverallDepartments (Name) Values ('Surgery')
Insert Into Sygehus_Afdelinger (AfdelingsNavn, ConfigurationTableID, LokationsID, OverallDepartmentsID) Values ('Ward 1', 1, 1, 1)
Insert Into Sygehus_Stillingsbetegnelser (StillingsbetegnelseNavn) Values ('Nurse')
Insert Into SLI (SLI_ID_Employee, Primary_Template_Employees, CPR, SLI_Employee_Active) Values ('E1', 'Hospital', '1111', 1), ('E2', 'Hospital', '2222', 1), ('E3', 'Hospital', '3333', 1), ('E4', 'Hospital', '4444', 0)
Insert Into Sygehus_Ekstra_Bruger_Attributer (SLI_ID, Fornavne, Efternavn, PreferredName, AfdelingsID, AnsaettelsesDato, FratraedelsesDato, EksternTelefon, MobilTelefon, InternTelefon, EnableMail, AddToDistributionGroup, AddToSecurityGroup, Manager_SLI_ID) Values
 (1, 'Ann', 'Lee', 'Annie', 1, '" & SqlServer.Day(3) & "', '', '8888', '2222', '123', 1, 1, 0, 2),
 (2, 'Bo', 'Berg', '', 1, '" & SqlServer.Day(4) & "', '', '', '', '', 0, 0, 0, Null),
 (3, 'Cy', 'Dahl', '', 1, '" & SqlServer.Day(-90) & "', '" & SqlServer.Day(-1) & "', '', '', '', 0, 0, 0, Null),
 (4, 'Di', 'Eng', '', 1, '" & SqlServer.Day(-90) & "', '" & SqlServer.Day(-2) & "', '', '', '', 0, 0, 0, Null)
Insert Into Sygehus_Xref_Afdelinger_SLI_Table (SLI_ID, AfdelingsID, AddToDistributionGroup, AddToSecurityGroup) Values (1, 1, 0, 1), (2, 1, 0, 1), (3, 1, 0, 1), (4, 1, 0, 1)
Insert Into Sygehus_Xref_Stillingsbetegnelser_SLI_Table (SLI_ID, StillingsbetegnelseID) Values (1, 1), (2, 1), (3, 1), (4, 1)")
        Return Manager
    End Function

    <Fact>
    Public Sub EmployeesAreFedIntoTheUserTablesAndActivatedInTheirWindow()
        Dim Manager = StartHospital()
        ' True fills ImportFromDB for all employees, and every row starts with Action Del until
        ' the action pass runs.
        Manager.Business_Populate_Table(True)
        ' E1's row gathers data from every linked table: first and last names joined into
        ' FullName, the position title as the description, the ward, location and overall
        ' department, Manager resolved from Manager_SLI_ID 2 to E2, CPR as the professional ID,
        ' and the empty leaving date stored as null.
        Assert.Equal({"E1|Del|Ann Lee|Nurse|Ward 1|8888|2222|123|Sygehus|Sygehus-Employee|Employee|1|0|Surgery|Region|Main St 1|Aarhus|7000|42|Annie|hosp.local|1111|E2|" & SqlServer.Day(3) & "|null"},
                     SqlServer.Rows(Manager, "Select StudieNr, Action, FullName, Employee_Description, AfdelingsNavn, PhoneNumber, MobilePhone, InternalPhone, AdminSystem, UserType, RecordType, AddToDistributionGroup, AddToSecurityGroup, SecondaryDepartmentCode, CompanyName, Adresse, City, LocationPhoneNumber, SMSPasscode, PreferedName, UserDomain, Employee_Professionel_ID, Manager, StartDato, SlutDato From ImportFromDB Where StudieNr = 'E1'"))
        ' The action pass sets Add for E1, who is inside the creation window, and for E3, who is
        ' inside the keep-alive; E2 starts one day too late and E4 left too long ago, so both stay
        ' Del.
        Manager.Business_Opdater_Action(True)
        Assert.Equal({"E1|Add", "E2|Del", "E3|Add", "E4|Del"}, SqlServer.Rows(Manager, "Select StudieNr, Action From ImportFromDB Order By StudieNr"))

        ' False with an ID works on Students for that one employee; calling it twice still leaves
        ' a single Students row, so repeating the call does not duplicate it.
        Manager.Business_Populate_Table(False, "E2")
        Manager.Business_Populate_Table(False, "E2")
        Manager.Business_Opdater_Action(False, "E2")
        ' E2 stays Del, AfgangsDato stays null, and StartDato carries the start date through.
        Assert.Equal({"E2|Del|null|" & SqlServer.Day(4)}, SqlServer.Rows(Manager, "Select StudieNr, Action, AfgangsDato, StartDato From Students Where StudieNr = 'E2'"))
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Count(*) From Students"))
    End Sub

    <Fact>
    Public Sub SystemAssignmentsAreCreatedOrRestoredForActiveEmployees()
        Dim Manager = StartHospital()
        ' The Cosmic type is listed under Business_PatientTransport and the AD Groups type under
        ' Business_Systems_ADGroups; the system named Manual is not Automatic.
        SqlServer.Execute(Manager, "
Insert Into Sygehus_SystemType (SystemTypeName) Values ('Cosmic'), ('AD Groups')
Insert Into Business_PatientTransport (SystemTypeID) Values (1)
Insert Into Business_Systems_ADGroups (SystemTypeID) Values (2)
Insert Into Sygehus_Systemer (SystemNavn, SystemTypeID, Automatic, DaysToKeepAlive) Values ('Cosmic <EPJ>', 1, 1, 1), ('AD group', 2, 1, 0), ('Manual', 1, 0, 0)
Insert Into Sygehus_Xref_Systemer_SLI_Table (SLI_ID, SystemerID, Aktiv, Nedlaeg, Oprettet) Values
 (1, 1, 1, 0, 0), (3, 1, 1, 0, 0), (4, 1, 1, 0, 0), (2, 1, 0, 1, 0), (1, 2, 1, 0, 0), (1, 3, 1, 0, 0)")
        ' Only Cosmic assignments change: the rows of E1 and E3 with Aktiv 1 get Oprettet 1, E4
        ' (inactive in SLI) keeps 0, E2's row with Aktiv 0 and Nedlaeg 1 has Nedlaeg cleared but
        ' not Oprettet set, and E1's AD group and Manual rows stay 0.
        Manager.Business_UpdateSystemAssignments("Cosmic")
        Assert.Equal({"1|1|0|1", "1|2|0|0", "1|3|0|0", "2|1|0|0", "3|1|0|1", "4|1|0|0"}, SqlServer.Rows(Manager, "Select SLI_ID, SystemerID, Convert(int, Nedlaeg), Convert(int, Oprettet) From Sygehus_Xref_Systemer_SLI_Table Order By SLI_ID, SystemerID"))
        ' Running the AD Groups type marks E1's AD group assignment as created.
        Manager.Business_UpdateSystemAssignments("AD Groups")
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Convert(int, Oprettet) From Sygehus_Xref_Systemer_SLI_Table Where SLI_ID = 1 And SystemerID = 2"))
        ' All of E1's assignments are listed, Manual included, in name order rather than ID order,
        ' HTML-encoded and each followed by <br>.
        Assert.Equal("AD group<br>Cosmic &lt;EPJ&gt;<br>Manual<br>", Manager.GetSystemsForUser(1))
        ' E2's only assignment has Aktiv 0, and the result is an empty string.
        Assert.Equal("", Manager.GetSystemsForUser(2))
    End Sub
End Class

<Collection("Database")>
Public Class CheckRecordTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub CheckRecordsMoveThroughTheirStates()
        Dim Manager = Host.Start()
        ' Each table holds one marker row: ImportFromDB and Students use Template and CPR set to
        ' CheckRecord with the status in AD_Result, while the SkemaBrikker table keeps its whole
        ' marker text in SkemaBegivenhed_ID.
        SqlServer.Execute(Manager, "Insert Into ImportFromDB (Template, CPR, AD_Result) Values ('CheckRecord', 'CheckRecord', 'Started')
Insert Into Students (Template, CPR, AD_Result) Values ('CheckRecord', 'CheckRecord', 'FinalSuccess')
Insert Into ImportFromDB_SkemaBrikker (SkemaBegivenhed_ID) Values ('CheckRecord = Started')")
        Assert.True(Manager.CheckDatabaseStatus("Started"))
        Manager.UpdateCheckRecord("Started", "Done")
        ' The status comparison ignores case here, and a status that no longer matches throws
        ' instead of returning False.
        Assert.True(Manager.CheckDatabaseStatus("done"))
        Assert.Throws(Of Exception)(Function() Manager.CheckDatabaseStatus("Started"))
        ' The Students check passes with FinalSuccess and throws once the marker reads Failure.
        Manager.CheckDatabaseStatusStudentsTable()
        Assert.True(Manager.CheckSkemaBrikkerDatabaseStatus("CheckRecord = Started"))
        ' The SkemaBrikker variant takes the table name and replaces the whole marker text.
        Manager.UpdateCheckRecord_SkemaBrikker("CheckRecord = Started", "CheckRecord = FinalSuccess", "ImportFromDB_SkemaBrikker")
        Assert.Throws(Of Exception)(Function() Manager.CheckSkemaBrikkerDatabaseStatus("CheckRecord = Started"))
        SqlServer.Execute(Manager, "Update Students Set AD_Result = 'Failure'")
        Assert.Throws(Of Exception)(Sub() Manager.CheckDatabaseStatusStudentsTable())
    End Sub

    <Fact>
    Public Sub EachProgramKeepsItsRunStatusAndRemovalLog()
        Dim Manager = Host.Start()
        Dim Programs = {ELDANORPrograms.GoogleAppsDrives, ELDANORPrograms.GoogleAppsSites, ELDANORPrograms.GoogleAppsClassrooms, ELDANORPrograms.Moodle, ELDANORPrograms.MoodleCohorts, ELDANORPrograms.Canvas,
                        ELDANORPrograms.Office365SharePoint, ELDANORPrograms.ELearningForce, ELDANORPrograms.Office365OneNoteClassNotebook, ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams}
        For Each Program In Programs
            ' For each listed program, MakeCheckRecord sets Failure and the check passes without
            ' throwing; after the update, only Success passes.
            Manager.MakeCheckRecord(Program)
            Manager.CheckDatabaseStatus("Failure", Program)
            Manager.UpdateCheckRecord("Failure", "Success", Program)
            Manager.CheckDatabaseStatus("Success", Program)
            Assert.Throws(Of Exception)(Sub() Manager.CheckDatabaseStatus("Failure", Program))
        Next
        ' Calling MakeCheckRecord again after Success sets the status back to Failure, while a
        ' program outside the list, ADUser, throws.
        Manager.MakeCheckRecord(ELDANORPrograms.Moodle)
        Assert.Equal("Failure", SqlServer.Scalar(Manager, "Select Status From Moodle_RunStatus"))
        Assert.ThrowsAny(Of Exception)(Sub() Manager.MakeCheckRecord(ELDANORPrograms.ADUser))

        ' The Moodle rows are 181, 179 and 0 days old; cleanup keeps two and drops old, so the
        ' cut-off lies between 179 and 181 days, and Canvas's log is left alone by Moodle's
        ' cleanup.
        SqlServer.Execute(Manager, "Insert Into Moodle_RemoveLog (Name, WhenRemoved) Values ('old', GetDate() - 181), ('edge', GetDate() - 179), ('new', GetDate())
Insert Into Canvas_RemoveLog (Name, WhenRemoved) Values ('old', GetDate() - 200)")
        Manager.CleanUpRemoveLog(ELDANORPrograms.Moodle)
        Assert.Equal(2, SqlServer.Scalar(Manager, "Select Count(*) From Moodle_RemoveLog"))
        Assert.Equal(0, SqlServer.Scalar(Manager, "Select Count(*) From Moodle_RemoveLog Where Name = 'old'"))
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Count(*) From Canvas_RemoveLog"))
        For Each Program In Programs
            Manager.CleanUpRemoveLog(Program)
        Next
        ' The loop clears Canvas's row, which is 200 days old.
        Assert.Equal(0, SqlServer.Scalar(Manager, "Select Count(*) From Canvas_RemoveLog"))
    End Sub
End Class

Imports System.Text
Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn
Imports DBField = UserManagement.UserManagement.DBField

''' <summary>
''' xUnit passes Host in through the constructor from the fixture of the "Database" collection, and
''' test classes in the same collection run one after another, never in parallel.
''' </summary>
<Collection("Database")>
Public Class CatalogTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    ''' <summary>
    ''' Each existence check below gets an object that matches and a same-named object of another
    ''' kind: for example, V_Child is a view and not a table, and UQ_Parent_Code is a unique
    ''' constraint rather than a check constraint.
    ''' </summary>
    Private Function StartWithTables() As Global.UserManagement.UserManagement
        Dim Manager = Host.Start()
        ' Create View, Create Trigger and Create Function must each start their own T-SQL batch,
        ' which is why the script is split by GO lines.
        SqlServer.Execute(Manager, "
Create Table Parent (ID int Identity(1,1) Primary Key, Code nvarchar(10) Not Null Constraint UQ_Parent_Code Unique, Born date, Active bit Not Null Default 0, Amount int Default 5, Note nvarchar(20) Default N'none', Stamp datetime)
Create Table Child (ID int Identity(1,1) Primary Key, ParentID int Constraint FK_Child_Parent References Parent(ID), Qty int Constraint CK_Child_Qty Check (Qty > 0))
Create Index IX_Child_Qty On Child (Qty)
Create Table Audit (ID int Identity(1,1), Text nvarchar(50), Kind char(3))
GO
Create View V_Child As Select ID, Qty From Child
GO
Create Trigger TR_Audit On Audit After Insert As Print 'inserted'
GO
Create Function dbo.TF_Children() Returns @Result Table (ID int) As Begin Insert Into @Result Values (1) Return End")
        Return Manager
    End Function

    <Fact>
    Public Sub ExistenceChecksAnswerTrueAndFalse()
        Dim Manager = StartWithTables()
        ' Names match without regard to case, so "parent" and "PARENT" find the table declared as
        ' Parent, while a view name given to the table check answers False.
        Assert.True(Manager.DoesTableExist("parent"))
        Assert.False(Manager.DoesTableExist("V_Child"))
        Assert.True(Manager.DoesColumnExistInTable("PARENT", "code"))
        Assert.False(Manager.DoesColumnExistInTable("Parent", "Missing"))
        ' SP_Write2SMSLog is not created in this test, so this relies on the procedure already
        ' being in the database that Host.Start gives; a table name passed here answers False.
        Assert.True(Manager.DoesStoredProcedureExist("SP_Write2SMSLog"))
        Assert.False(Manager.DoesStoredProcedureExist("Parent"))
        ' DoesConstraintExist finds the check constraint but not the unique one, so unique
        ' constraints have to be asked about through their own method.
        Assert.True(Manager.DoesConstraintExist("CK_Child_Qty"))
        Assert.False(Manager.DoesConstraintExist("UQ_Parent_Code"))
        Assert.True(Manager.DoesUniqueConstraintExist("UQ_Parent_Code"))
        Assert.True(Manager.DoesForeignKeyConstraintExist("FK_Child_Parent"))
        Assert.False(Manager.DoesForeignKeyConstraintExist("CK_Child_Qty"))
        Assert.True(Manager.DoesTriggerExist("TR_Audit"))
        Assert.False(Manager.DoesTriggerExist("V_Child"))
        Assert.True(Manager.DoesUserDefinedFunctionExist("TF_Children"))
        Assert.True(Manager.DoesViewExist("V_Child"))
        Assert.False(Manager.DoesViewExist("Child"))
        ' The index lookup is scoped to the table: the same index name under Parent answers False,
        ' while case differences in either name are ignored.
        Assert.True(Manager.DoesIndexExist("ix_child_qty", "CHILD"))
        Assert.False(Manager.DoesIndexExist("IX_Child_Qty", "Parent"))
        ' Code is the only column with no identity, default or null allowance, so inserting just
        ' Code is enough to turn the empty table into one with rows.
        Assert.False(Manager.DoesTableHaveRows("Parent"))
        SqlServer.Execute(Manager, "Insert Into Parent (Code) Values ('A')")
        Assert.True(Manager.DoesTableHaveRows("Parent"))
    End Sub

    <Fact>
    Public Sub DeletingConstraintsIndexesAndTablesLeavesTheRest()
        Dim Manager = StartWithTables()
        ' The parent row takes identity 1 in the new table and the child row refers to it, so the
        ' foreign key holds before it is dropped.
        SqlServer.Execute(Manager, "Insert Into Parent (Code) Values ('A'); Insert Into Child (ParentID, Qty) Values (1, 2)")
        ' Only foreign keys are removed; the check constraint on the same table must survive.
        Manager.DeleteAllForeignKeyConstraintsFromTable("child")
        Assert.False(Manager.DoesForeignKeyConstraintExist("FK_Child_Parent"))
        Assert.True(Manager.DoesConstraintExist("CK_Child_Qty"))
        Manager.DeleteAllIndexesFromTable("child")
        Assert.False(Manager.DoesIndexExist("IX_Child_Qty", "Child"))
        ' On Parent the index behind UQ_Parent_Code stays, and on Child the primary-key index
        ' stays, so only plain indexes are removed.
        Manager.DeleteAllIndexesFromTable("parent")
        Assert.True(Manager.DoesUniqueConstraintExist("UQ_Parent_Code"))
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Count(*) From sys.indexes Where object_id = OBJECT_ID('Child') And is_primary_key = 1"))
        ' Dropping keys and indexes keeps the data, so Qty still reads 2.
        Assert.Equal(2, SqlServer.Scalar(Manager, "Select Qty From Child"))
        Manager.DeleteTable("CHILD")
        ' Deleting a table that does not exist returns without throwing.
        Manager.DeleteTable("NoSuchTable")
        Assert.False(Manager.DoesTableExist("Child"))
        Assert.True(Manager.DoesTableExist("Parent"))
    End Sub

    <Fact>
    Public Sub TableDescriptionsFollowTheColumns()
        Dim Manager = StartWithTables()
        ' Names come back in the order the columns were declared and with their declared casing.
        Assert.Equal({"ID", "Code", "Born", "Active", "Amount", "Note", "Stamp"}, Manager.GetTableFieldNames("Parent"))
        ' Only stamp is excluded here, matched without regard to case, yet ID is also missing from
        ' the expected columns, so the identity column is left out of the DataTable on its own.
        Dim Table As DataTable = Manager.GetTable("Parent", {"stamp"})
        Assert.Equal({"Code", "Born", "Active", "Amount", "Note"}, Table.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
        ' Schema details carry over to each DataColumn: Not Null gives AllowDBNull False,
        ' nvarchar(10) gives MaxLength 10, date maps to DateTime and bit maps to Boolean.
        Assert.False(Table.Columns("Code").AllowDBNull)
        Assert.Equal(10, Table.Columns("Code").MaxLength)
        Assert.Equal(GetType(DateTime), Table.Columns("Born").DataType)
        Assert.Equal(GetType(Boolean), Table.Columns("Active").DataType)
        ' Declared defaults are parsed into typed values: bit Default 0 becomes False, int Default
        ' 5 becomes 5, and N'none' loses its N prefix and quotes to become "none".
        Assert.Equal(False, Table.Columns("Active").DefaultValue)
        Assert.Equal(5, Table.Columns("Amount").DefaultValue)
        Assert.Equal("none", Table.Columns("Note").DefaultValue)
        ' GetTableFields applies the same exclusions, so it yields exactly one entry per DataTable
        ' column.
        Assert.Equal(Table.Columns.Count, Manager.GetTableFields("Parent", {"stamp"}).Count)
        Assert.Equal(3, Manager.GetTable("Audit").Columns("Kind").MaxLength)
        ' Assert.Throws requires exactly System.Exception and not a subclass, so an unknown table
        ' must raise that base type.
        Assert.Throws(Of Exception)(Function() Manager.GetTable("NoSuchTable"))
        ' With ID excluded, GetDataTable keeps the other six columns but types every one of them
        ' as String, whatever its SQL type.
        Dim Strings As DataTable = Manager.GetDataTable("Parent", {"ID"})
        Assert.Equal(6, Strings.Columns.Count)
        Assert.True(Strings.Columns.Cast(Of DataColumn).All(Function(C) C.DataType Is GetType(String)))
        ' The key column name depends on the table: DomainAccounts uses DomainAccounts_ID, while
        ' Parent uses ID.
        Assert.Equal("DomainAccounts_ID", Manager.GetTableIDColumn("DomainAccounts"))
        Assert.Equal("ID", Manager.GetTableIDColumn("Parent"))
        ' The arguments are type, not-null flag, length and default; the single quote inside the
        ' default is doubled, giving Default('O''Neil').
        Assert.Equal("NvarChar(50) Not Null Default('O''Neil')", Manager.ConvertDotNetTypeToSQLType(GetType(String), True, 50, "O'Neil"))
        ' A nullable Integer yields a bare Int even with the flag True, and for DateTime the
        ' length 1 is ignored and Date comes back.
        Assert.Equal("Int", Manager.ConvertDotNetTypeToSQLType(GetType(Integer?), True))
        Assert.Equal("Date", Manager.ConvertDotNetTypeToSQLType(GetType(DateTime), False, 1))
        ' Guid needs no further arguments, while Double has no mapping and raises a plain
        ' Exception.
        Assert.Equal("UNIQUEIDENTIFIER", Manager.ConvertDotNetTypeToSQLType(GetType(Guid)))
        Assert.Throws(Of Exception)(Function() Manager.ConvertDotNetTypeToSQLType(GetType(Double)))
    End Sub

    <Fact>
    Public Sub BatchOnNewConnectionCommitsOrRollsBackAndKeepsBuilder()
        Dim Manager = StartWithTables()
        Dim Batch As New StringBuilder("Insert Into Parent (Code) Values ('A')")
        ' A batch that succeeds is cleared from the caller's StringBuilder.
        Manager.PerformSQLNewConnectionNoErrorHandling(Batch)
        Assert.Equal(0, Batch.Length)
        Batch.AppendLine("Insert Into Parent (Code) Values ('B')")
        Batch.AppendLine("Insert Into Parent (Code) Values ('A')")
        ' B inserts but the second A breaks UQ_Parent_Code, so the call throws and the builder
        ' keeps its text; the row count stays 1, so B was rolled back together with the failure.
        Assert.ThrowsAny(Of Exception)(Sub() Manager.PerformSQLNewConnectionNoErrorHandling(Batch))
        Assert.NotEqual(0, Batch.Length)
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Count(*) From Parent"))
        Batch.Clear()
        Batch.AppendLine("Insert Into Parent (Code) Values ('A')")
        Batch.AppendLine("Insert Into Parent (Code) Values ('C')")
        ' With the failing insert placed first, C is not kept either, so the whole batch is
        ' committed or none of it is.
        Assert.ThrowsAny(Of Exception)(Sub() Manager.PerformSQLNewConnectionNoErrorHandling(Batch))
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Count(*) From Parent"))
    End Sub
End Class

<Collection("Database")>
Public Class RowTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub SaveToDBInsertsUpdatesAndDeletesByTheTablesKey()
        Dim Manager = Host.Start()
        ' The password value contains a single quote, and it must read back unchanged from
        ' GetDomainAccounts below.
        Dim Fields As New List(Of DBField) From {New DBField("Domain", "a.local"), New DBField("DomainUser", "svc"), New DBField("DomainPassword", "p'w"), New DBField("ShowOnWeb", True), New DBField("MailServer", Nothing, False)}
        ' An ID of 0 inserts a row and returns its new key, and the next insert into this table
        ' returns First + 1.
        Dim First As Integer = Manager.SaveToDB(0, "DomainAccounts", Fields)
        Dim Second As Integer = Manager.SaveToDB(0, "DomainAccounts", New List(Of DBField) From {New DBField("Domain", "b.local")})
        Assert.Equal(First + 1, Second)
        ' A non-zero ID updates that row and returns the same ID; a Description written as DBNull
        ' later reads back through GetDomainAccounts as an empty string.
        Assert.Equal(First, Manager.SaveToDB(First, "DomainAccounts", New List(Of DBField) From {New DBField("MailServer", "mail.a.local"), New DBField("Description", DBNull.Value, False)}))
        ' With the trailing True, an ID of 0 does not insert a third row: the call returns First,
        ' and the value lands on that row, as DisplayNameOnWeb shows below.
        Assert.Equal(First, Manager.SaveToDB(0, "DomainAccounts", New List(Of DBField) From {New DBField("DisplayNameOnWeb", "A")}, True))
        Dim Account = Manager.GetDomainAccounts().Single(Function(A) A.ID = First)
        Assert.Equal("p'w", Account.Password)
        Assert.Equal("mail.a.local", Account.MailServer)
        Assert.Equal("A", Account.DisplayNameOnWeb)
        Assert.True(Account.ShowOnWeb)
        Assert.Equal("", Account.Description)
        ' Deleting by key removes only First, leaving Second as the only account.
        Manager.DeleteFromDB(First, "DomainAccounts")
        Assert.Equal({Second}, Manager.GetDomainAccounts().Select(Function(A) A.ID))
        Dim Stamp As New DateTime(2024, 5, 6, 7, 8, 9)
        ' JobLogs keys its rows by ID rather than by a table-prefixed column, and the same call
        ' still works; the DateTime keeps its seconds and the integer stays numeric.
        Dim Log As Integer = Manager.SaveToDB(0, "JobLogs", New List(Of DBField) From {New DBField("ProgramName", "x"), New DBField("RunDate", Stamp), New DBField("ElapsedSeconds", 12)})
        Assert.Equal(Stamp, SqlServer.Scalar(Manager, "Select RunDate From JobLogs Where ID = " & Log))
        Assert.Equal(12, SqlServer.Scalar(Manager, "Select ElapsedSeconds From JobLogs Where ID = " & Log))
    End Sub

    <Fact>
    Public Sub CopyTableCopiesSharedColumnsButExcluded()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "Insert Into ImportFromDB (StudieNr, Fornavne, Efternavn, Action) Values ('u1', 'Ann', 'Lee', 'Add'), ('u2', 'Bo', 'Berg', 'Del')")
        ' CopyTable only builds the SQL text: ID and Efternavn are excluded, the other columns are
        ' listed, and the filter limits which source rows are copied.
        Dim Sql As String = Manager.CopyTable("ImportFromDB", "Students", New List(Of String) From {"ID", "Efternavn"}, "(Action = 'Add')")
        Assert.Contains("Insert Into Students (Template, PrimaryTemplate, TemplateNumber", Sql)
        Assert.DoesNotContain("Efternavn", Sql)
        ' CopyTable_Execute runs the same copy; only u1 matches Action = 'Add', and Efternavn,
        ' being excluded, arrives as null.
        Manager.CopyTable_Execute("ImportFromDB", "Students", New List(Of String) From {"ID", "Efternavn"}, "(Action = 'Add')")
        Assert.Equal("u1|Ann|", SqlServer.Scalar(Manager, "Select StudieNr + '|' + Fornavne + '|' + IsNull(Efternavn, '') From Students"))
        ' An unknown destination table gives an empty string rather than an exception.
        Assert.Equal("", Manager.CopyTable("ImportFromDB", "NoSuchTable", New List(Of String)))
    End Sub
End Class

<Collection("Database")>
Public Class BulkTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub WriteBulkFromReaderAddsContextColumnAndFixesValues()
        Dim Manager = Host.Start()
        ' SkemaBrikkerAdminServers_ID is not in the source, so its value can only come from the
        ' dictionary passed to WriteBulk.
        SqlServer.Execute(Manager, "Create Table Staging (ID int Identity(1,1) Primary Key, SkemaBrikkerAdminServers_ID nvarchar(10), Aktivitet nvarchar(50), StartTime nvarchar(10), EndTime nvarchar(10), Room nvarchar(10))")
        Dim Source As New DataTable
        For Each Name In {"Aktivitet", "StartTime", "EndTime", "Room"}
            Source.Columns.Add(Name, GetType(String))
        Next
        ' The rows test each value fix in turn: surrounding spaces, a time of 24:00, a null, and a
        ' trailing Chr(0).
        Source.Rows.Add(" 1a Math ", "08:00", "24:00", Nothing)
        Source.Rows.Add("2b" & Chr(0), "24:00", "24:00:00", "R2")
        Dim Reader As IDataReader = Source.CreateDataReader()
        ' The dictionary entry is written into every row as a constant column.
        Manager.WriteBulk(Reader, "Staging", "", ELDANORPrograms.UNILOGIN, AdminSystems.Lectio, New Dictionary(Of String, String) From {{"SkemaBrikkerAdminServers_ID", "7"}})
        ' WriteBulk closes the reader it is given.
        Assert.True(Reader.IsClosed)
        Using Command As New SqlClient.SqlCommand("Select SkemaBrikkerAdminServers_ID + '|' + Aktivitet + '|' + StartTime + '|' + EndTime + '|' + IsNull(Room, 'null') From Staging Order By ID", Manager.SQLDBConnection)
            Using Rows = Command.ExecuteReader()
                ' Aktivitet is trimmed, EndTime 24:00 becomes 23:59, and the null Room stays null
                ' rather than turning into an empty string.
                Rows.Read() : Assert.Equal("7|1a Math|08:00|23:59|null", Rows(0))
                ' Chr(0) is removed and StartTime 24:00 also becomes 23:59, but 24:00:00 is left
                ' as it is, so only the exact text 24:00 is changed.
                Rows.Read() : Assert.Equal("7|2b|23:59|24:00:00|R2", Rows(0))
                Assert.False(Rows.Read())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WriteBulkForPbsOffsetsIdsAndKeepsMissingOnes()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "Create Table Staging (Template nvarchar(20), Action nvarchar(10), AdminSystem nvarchar(20), UserType nvarchar(20), RecordType nvarchar(20), PrimaryTemplate nvarchar(20), ExtID nvarchar(20))")
        Dim Source As New DataTable
        Source.Columns.Add("ExtID", GetType(String))
        Source.Rows.Add("1000")
        Source.Rows.Add(DBNull.Value)
        Dim Reader As IDataReader = Source.CreateDataReader()
        ' IncreaseIdWithSTR names the column to offset and IncreaseIdWith gives the amount;
        ' neither is a Staging column, so they act as options, while the other entries fill
        ' constant columns.
        Manager.WriteBulk(Reader, "Staging", "", ELDANORPrograms.PBS, AdminSystems.Lectio, New Dictionary(Of String, String) From {
            {"Template", "Pupils"}, {"Action", "Add"}, {"AdminSystem", "PBS"}, {"UserType", "Student"}, {"RecordType", "Student"}, {"PrimaryTemplate", "Pupils"}, {"IncreaseIdWithSTR", "ExtID"}, {"IncreaseIdWith", "500000"}})
        ' 1000 + 500000 gives 501000; the null ExtID is not offset and stays null, sorting last in
        ' descending order because SQL Server orders null lowest.
        Assert.Equal({"Pupils|501000", "Pupils|null"}, SqlServer.Rows(Manager, "Select Template, ExtID From Staging Order By ExtID Desc"))
    End Sub

    <Fact>
    Public Sub WriteBulkFromDataSetGroupsByContextColumns()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "Create Table Staging (ID int Identity(1,1) Primary Key, SkemaBrikkerAdminServers_ID nvarchar(10), Aktivitet nvarchar(50), EndTime nvarchar(10))")
        Dim Data As New DataSet
        Dim Source = Data.Tables.Add()
        Source.Columns.Add("Aktivitet", GetType(String))
        Source.Columns.Add("EndTime", GetType(String))
        Source.Rows.Add("1a", "24:00")
        ' The DataSet overload matches the lower-case dictionary key to the column regardless of
        ' case, and it applies the same 24:00 to 23:59 change for SkemaBrikker.
        Manager.WriteBulk(Data, "Staging", "", ELDANORPrograms.SkemaBrikker, AdminSystems.Lectio, New Dictionary(Of String, String) From {{"skemabrikkeradminservers_id", "3"}})
        Assert.Equal("3|1a|23:59", SqlServer.Scalar(Manager, "Select SkemaBrikkerAdminServers_ID + '|' + Aktivitet + '|' + EndTime From Staging"))
    End Sub

    <Fact>
    Public Sub PerformSQLRefusesUnknownColumnsAndSkipsEmptyTables()
        Dim Manager = Host.Start()
        Dim Rows As New DataTable
        Rows.Columns.Add("Status", GetType(String))
        ' An empty DataTable writes nothing and does not throw.
        Manager.PerformSQL(Rows, "Moodle_RunStatus", Nothing)
        Rows.Rows.Add("Failure")
        Rows.Rows.Add("Success")
        ' Both rows are written and then removed from the DataTable, which comes back with zero
        ' rows.
        Manager.PerformSQL(Rows, "Moodle_RunStatus", Nothing)
        Assert.Equal(0, Rows.Rows.Count)
        Assert.Equal(2, SqlServer.Scalar(Manager, "Select Count(*) From Moodle_RunStatus"))
        Rows.Columns.Add("Nope", GetType(String))
        Rows.Rows.Add("x", "y")
        ' A column that Moodle_RunStatus lacks makes the call raise exactly System.Exception.
        Assert.Throws(Of Exception)(Sub() Manager.PerformSQL(Rows, "Moodle_RunStatus", Nothing))
    End Sub
End Class

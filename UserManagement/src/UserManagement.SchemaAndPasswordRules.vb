Imports System.Data.SqlClient
Imports System.Web.Security

Partial Public Class UserManagement



    Public Sub DeleteAllForeignKeyConstraintsFromTable(ByVal TableName$)

        ' The name lookup is a scalar subquery, so it must find at most one table. If the same
        ' name exists in two schemas, SQL Server raises an error before anything is dropped. The
        ' bracketed names let constraint names that contain spaces run in the dynamic statement.
        Dim SQLString$ = "
Declare @TableName NvarChar(1000) = (SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE (Lower(TABLE_NAME) = Lower(@TableNameParameter)))

declare @ConstraintName sysname
Declare @sql nvarchar(max) = ''
       
DECLARE @MainStudents_Cursor CURSOR 
Declare Fields_Cursor CURSOR LOCAL FAST_FORWARD For  
Select INFORMATION_SCHEMA.TABLE_CONSTRAINTS.CONSTRAINT_NAME 
From INFORMATION_SCHEMA.TABLE_CONSTRAINTS 
Where
INFORMATION_SCHEMA.TABLE_CONSTRAINTS.CONSTRAINT_TYPE = 'FOREIGN KEY'
And INFORMATION_SCHEMA.TABLE_CONSTRAINTS.TABLE_NAME = @TableName
Order By INFORMATION_SCHEMA.TABLE_CONSTRAINTS.CONSTRAINT_NAME
OPEN Fields_Cursor 
FETCH NEXT FROM Fields_Cursor INTO @ConstraintName
While @@FETCH_STATUS = 0
BEGIN
    Set @sql = N'alter table [' + @TableName + '] drop constraint [' + @ConstraintName + ']'
    Exec sp_executesql @sql
FETCH NEXT FROM Fields_Cursor INTO @ConstraintName
End
CLOSE Fields_Cursor
DEALLOCATE Fields_Cursor
"
        Dim Command1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        ' If() turns a Nothing argument into an empty string. That matches no table, so the call
        ' does nothing.
        Command1.Parameters.AddWithValue("@TableNameParameter", If(TableName, ""))
        Command1.CommandTimeout = CommandTimeOut
        Command1.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Drops every index on the table except those behind a primary key or a unique constraint. A
    ''' plain unique index or a clustered index that is not the primary key is therefore dropped
    ''' too. The HEAP entry is skipped because it is the table itself, not an index that can be
    ''' dropped.
    ''' </summary>
    Public Sub DeleteAllIndexesFromTable(ByVal TableName$)

        ' The match on sys.tables.name ignores the schema, but the drop statement always names
        ' [dbo]. The table name is first resolved without regard to letter case, as in the foreign
        ' key method.
        Dim SQLString$ = "
Declare @TableName NvarChar(1000) = (SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE (Lower(TABLE_NAME) = Lower(@TableNameParameter)))

declare @IndexName sysname
Declare @sql nvarchar(max) = ''
       
DECLARE @MainStudents_Cursor CURSOR 
Declare Fields_Cursor CURSOR LOCAL FAST_FORWARD For  
Select sys.[indexes].[name] 
FROM sys.[tables]
JOIN sys.[indexes] On sys.[tables].[object_id] = sys.[indexes].[object_id] 
WHERE 
(sys.[tables].[is_ms_shipped] = 0)
And (sys.[indexes].[type_desc] <> 'HEAP')
And (sys.[tables].[name] = @TableName) 
And (sys.[indexes].is_primary_key = 'False') 
And (sys.[indexes].is_unique_constraint = 'False') 
Order By sys.[indexes].[name]
OPEN Fields_Cursor 
FETCH NEXT FROM Fields_Cursor INTO @IndexName
While @@FETCH_STATUS = 0
BEGIN
    Set @sql = N'drop index [' + @IndexName + '] On [dbo].[' + @TableName + ']'
    Exec sp_executesql @sql
FETCH NEXT FROM Fields_Cursor INTO @IndexName
End
CLOSE Fields_Cursor
DEALLOCATE Fields_Cursor
"
        Dim Command1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@TableNameParameter", If(TableName, ""))
        Command1.CommandTimeout = CommandTimeOut
        Command1.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Drops the table only when a table of that name exists, compared without regard to case, so
    ''' an unknown name does nothing.
    ''' </summary>
    Public Sub DeleteTable(ByVal TableName$)

        Dim SQLString$ = ""
        ' In VB, Nothing = "" is True for strings, so a Nothing name also returns here without a
        ' query.
        If TableName = "" Then Return
        SQLString = "
Declare @TableName NvarChar(1000) = (SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE (Lower(TABLE_NAME) = Lower(@TableNameParameter)))
IF @TableName Is Not Null
    Exec ('Drop Table [' + @TableName + ']')
"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@TableNameParameter", TableName)
        ' No CommandTimeout is set, so this drop uses the SqlCommand default of 30 seconds instead
        ' of CommandTimeOut.
        Command1.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' True when the table has a column of that name. Both names are compared in lower case, and
    ''' tables in any schema count.
    ''' </summary>
    Public Function DoesColumnExistInTable(ByVal TableName$, ByVal ColumnName$) As Boolean

        Dim SQLString$ = ""
        SQLString = "
Select COLUMN_NAME
From INFORMATION_SCHEMA.COLUMNS
Where
(Lower(TABLE_NAME) = Lower(@TableNameParameter))
And (Lower(COLUMN_NAME) = Lower(@ColumnNameParameter))
"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@TableNameParameter", If(TableName, ""))
        Command1.Parameters.AddWithValue("@ColumnNameParameter", If(ColumnName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        ' The reader is closed on both paths. Without Multiple Active Result Sets, an open reader
        ' on the shared connection would make the next command on it fail.
        If Reader1.HasRows Then
            Reader1.Close()
            Return True
        Else
            Reader1.Close()
            Return False
        End If

    End Function

    ''' <summary>
    ''' OBJECT_ID returns Null for an unknown or empty name. The comparison then finds no row and
    ''' the result is False. Type 'P' limits the match to SQL stored procedures, and the name may
    ''' carry a schema prefix.
    ''' </summary>
    Public Function DoesStoredProcedureExist(ByVal StoredProcedureName$) As Boolean

        Dim SQLString$ = ""
        SQLString = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectNameParameter, 'P')"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@ObjectNameParameter", If(StoredProcedureName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same pattern as the other existence checks. Type 'C' matches CHECK constraints only, so a
    ''' foreign key or unique constraint of that name gives False.
    ''' </summary>
    Public Function DoesConstraintExist(ByVal ConstraintName$) As Boolean

        Dim SQLString$ = ""
        SQLString = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectNameParameter, 'C')"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@ObjectNameParameter", If(ConstraintName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Type 'UQ' matches UNIQUE constraints only. A unique index created without a constraint is
    ''' not found here.
    ''' </summary>
    Public Function DoesUniqueConstraintExist(ByVal ConstraintName$) As Boolean

        Dim SQLString$ = ""
        SQLString = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectNameParameter, 'UQ')"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@ObjectNameParameter", If(ConstraintName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Type 'F' matches FOREIGN KEY constraints only.
    ''' </summary>
    Public Function DoesForeignKeyConstraintExist(ByVal ConstraintName$) As Boolean

        Dim SQLString$ = ""
        SQLString = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectNameParameter, 'F')"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@ObjectNameParameter", If(ConstraintName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Type 'TR' matches SQL triggers.
    ''' </summary>
    Public Function DoesTriggerExist(ByVal TriggerName$) As Boolean

        Dim SQLString$ = ""
        SQLString = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectNameParameter, 'TR')"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@ObjectNameParameter", If(TriggerName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' OBJECT_ID is called here without a type, so the type filter does the narrowing instead.
    ''' </summary>
    Public Function DoesUserDefinedFunctionExist(ByVal FunctionName$) As Boolean

        Dim SQLString$ = ""
        ' FN, IF and TF are scalar, inline table-valued and multi-statement table-valued SQL
        ' functions. CLR functions (FS, FT) give False.
        SQLString = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectNameParameter) And type In ('FN', 'IF', 'TF')"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@ObjectNameParameter", If(FunctionName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Type 'V' matches views only.
    ''' </summary>
    Public Function DoesViewExist(ByVal ViewName$) As Boolean

        Dim SQLString$ = ""
        SQLString = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectNameParameter, 'V')"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@ObjectNameParameter", If(ViewName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' True when the resolved table has an index of that name, compared without regard to case.
    ''' </summary>
    Public Function DoesIndexExist(ByVal IndexName$, ByVal TableName$) As Boolean

        Dim SQLString$ = ""
        ' If the table is not found, @TableName is Null, OBJECT_ID(Null) is Null, and no row
        ' matches, so the result is False.
        SQLString = "
Declare @TableName NvarChar(1000) = (SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE (Lower(TABLE_NAME) = Lower(@TableNameParameter)))
SELECT * FROM sys.indexes WHERE Lower(name) = Lower(@IndexNameParameter) AND object_id = OBJECT_ID(@TableName)
"
        Dim Command1 As New SqlClient.SqlCommand(SQLString, SQLDBConnection)
        Command1.Parameters.AddWithValue("@TableNameParameter", If(TableName, ""))
        Command1.Parameters.AddWithValue("@IndexNameParameter", If(IndexName, ""))
        Dim Reader1 As SqlClient.SqlDataReader = Command1.ExecuteReader

        If Not Reader1.HasRows Then
            Reader1.Close()
            Return False
        Else
            Reader1.Close()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Builds a password for an employee from the SLI tables. It opens its own connection, which
    ''' the Finally block closes even when a lookup throws. The password comes from
    ''' GeneratePassword, using the template named in the employee row.
    ''' </summary>
    Public Function CreatePasswordFromBusinessTables(ByVal UserName$, ByVal ResetPassword As Boolean) As String

        Dim SQLString$ = ""

        Dim Command1 As SqlClient.SqlCommand
        Dim SQLDBConnectionX As SqlClient.SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim Reader1 As SqlClient.SqlDataReader

        Dim Password$ = ""
        Dim FirstName$ = ""
        Dim LastName$ = ""
        Dim CPR$ = ""
        Dim PrimaryTemplate$ = ""
        Dim IDFromAdministrativeSystem$ = ""
        Dim Birthday$ = ""

        Try
            ' Birthday is the first six characters of CPR. A Null CPR gives a Null Birthday, so
            ' the Birthday variable stays "".
            SQLString = "
Select Distinct Top 1 SLI.Primary_Template_Employees As PrimaryTemplate, Fornavne As FirstName, Efternavn As SurName, SubString(CPR, 1, 6) As Birthday
, SLI.SLI_ID_Employee, CPR, Null As InitialPassword, SLI.SLI_ID_Employee As IDFromAdministrativeSystem 
From SLI
Join Sygehus_Ekstra_Bruger_Attributer On (SLI.ID = Sygehus_Ekstra_Bruger_Attributer.SLI_ID)
Where 
(SLI.SLI_ID_Employee = '" & UserName.Replace("'", "''") & "') 
"
            Command1 = New SqlClient.SqlCommand(SQLString, SQLDBConnectionX)
            Command1.CommandTimeout = CommandTimeOut
            Reader1 = Command1.ExecuteReader

            ' An unknown employee ID throws. Callers such as GenerateSMS therefore get an
            ' exception rather than an empty password.
            If Not Reader1.HasRows Then
                Reader1.Close()
                Throw New Exception("No Primary_Template_Employees for this user.")
            End If

            Reader1.Read()
            ' FirstName, SurName, SLI_ID_Employee, CPR, PrimaryTemplate and
            ' IDFromAdministrativeSystem must not be Null: converting DBNull to String throws
            ' InvalidCastException. UserName is replaced by the stored ID.
            FirstName = Reader1("FirstName")
            LastName = Reader1("SurName")
            UserName = Reader1("SLI_ID_Employee")
            CPR = Reader1("CPR")
            If Not Reader1("Birthday") Is DBNull.Value Then Birthday = Reader1("Birthday")
            PrimaryTemplate = Reader1("PrimaryTemplate")
            IDFromAdministrativeSystem = Reader1("IDFromAdministrativeSystem")
            Reader1.Close()

            ' An empty initial password is passed here, and GeneratePassword stores it as DBNull.
            ' The random modes therefore generate and save a new password on every call for these
            ' users.
            Password = GeneratePassword(UserName, FirstName, LastName, CPR, Birthday, "", PrimaryTemplate, IDFromAdministrativeSystem, ResetPassword)

        Finally
            SQLDBConnectionX.Close()
        End Try
        Return Password

    End Function

    ''' <summary>
    ''' Looks the person up by CPR in Students_Before_Criteria, limited to rows whose RecordType
    ''' equals the enum member's name.
    ''' </summary>
    Public Function CreatePasswordFromStudents_Before_Criteria_Table(ByVal CPR$, ByVal UserType As ELDANOR.Common.UserTypes, Optional ResetPassword As Boolean = False) As String

        Return CreatePasswordFromTable("Students_Before_Criteria", CPR, UserType, ResetPassword)

    End Function

    ''' <summary>
    ''' Looks the user up by StudieNr in Students and always treats the user as a student.
    ''' </summary>
    Public Function CreatePasswordFromStudentsTable(ByVal UserName$, Optional ResetPassword As Boolean = False) As String

        Return CreatePasswordFromTable("Students", UserName, ELDANOR.Common.UserTypes.Student, ResetPassword)

    End Function

    ''' <summary>
    ''' Reads the user's row for their primary template from the given table and hands the values to
    ''' GeneratePassword. A private connection is used and closed in Finally.
    ''' </summary>
    Private Function CreatePasswordFromTable(ByVal TableName$, ByVal ObjectID$, ByVal UserType As ELDANOR.Common.UserTypes, ByVal ResetPassword As Boolean) As String

        Dim SQLString$ = ""

        Dim SQLDBConnectionX As SqlClient.SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim Command1 As SqlClient.SqlCommand
        Dim Reader1 As SqlClient.SqlDataReader

        Dim UserName$ = ""
        Dim Password$ = ""
        Dim FirstName$ = ""
        Dim LastName$ = ""
        Dim CPR$ = ""
        Dim IDFromAdministrativeSystem$ = ""
        Dim PrimaryTemplate$ = ""
        Dim InitialPassword$ = ""

        Dim Birthday$ = ""

        Try

            ' Only the two table names below build a query. Any other name leaves SQLString empty,
            ' and ExecuteReader then throws InvalidOperationException, after which Finally still
            ' closes the connection.
            Select Case TableName
                Case "Students"
                    SQLString = "
Select Top 1 PrimaryTemplate, Fornavne As FirstName, IsNull(Efternavn, '') As SurName, StudieNr As Username, CPR, IsNull(InitialPassword, '') As InitialPassword, IsNull(IDFromAdministrativeSystem, '') As IDFromAdministrativeSystem, Birthday 
From Students
Where 
(StudieNr = '" & ObjectID.Replace("'", "''") & "') 
And (TemplateNumber = PrimaryTemplateNumber)
Order By PrimaryTemplate
"
                ' TemplateNumber = PrimaryTemplateNumber keeps only the row for the person's
                ' primary template. If several rows qualify, Top 1 with Order By PrimaryTemplate
                ' takes the first template name in sort order.
                Case "Students_Before_Criteria"
                    SQLString = "
Select Top 1 PrimaryTemplate, Fornavne As FirstName, IsNull(Efternavn, '') As SurName, StudieNr As Username, CPR, IsNull(InitialPassword, '') As InitialPassword, IsNull(IDFromAdministrativeSystem, '') As IDFromAdministrativeSystem, Birthday 
From Students_Before_Criteria
Where 
(CPR = '" & ObjectID.Replace("'", "''") & "') 
And (TemplateNumber = PrimaryTemplateNumber)
And (RecordType = '" & UserType.ToString & "')
Order By PrimaryTemplate
"
            End Select

            Command1 = New SqlClient.SqlCommand(SQLString, SQLDBConnectionX)
            Command1.CommandTimeout = CommandTimeOut
            Reader1 = Command1.ExecuteReader

            ' No row for the primary template throws, naming the table in the message.
            If Not Reader1.HasRows Then
                Reader1.Close()
                Throw New Exception("No record exists in " & TableName & " table where PrimaryTemplate = Template for this user.")
            End If

            Reader1.Read()
            FirstName = Reader1("FirstName")
            LastName = Reader1("SurName")
            UserName = Reader1("Username")
            CPR = Reader1("CPR")
            If Not Reader1("Birthday") Is DBNull.Value Then Birthday = Reader1("Birthday")
            PrimaryTemplate = Reader1("PrimaryTemplate")
            InitialPassword = Reader1("InitialPassword")
            IDFromAdministrativeSystem = Reader1("IDFromAdministrativeSystem")
            Reader1.Close()

            ' IsNull in the query turns missing surname, initial password and ID into "".
            ' GeneratePassword later turns an empty initial password into DBNull.
            Password = GeneratePassword(UserName, FirstName, LastName, CPR, Birthday, InitialPassword, PrimaryTemplate, IDFromAdministrativeSystem, ResetPassword)
        Finally
            SQLDBConnectionX.Close()
        End Try
        Return Password

    End Function

    ''' <summary>
    ''' Reads the password rule of the named template from ConfigurationTable. It then packs the
    ''' user's values into a one-row DataTable, so CreatePassword can pick a source column by name.
    ''' An unknown template throws. If several configuration rows share the template name, the first
    ''' one read is used.
    ''' </summary>
    Public Function GeneratePassword(ByVal UserName$, ByVal FirstName$, ByVal LastName$, ByVal CPR$, ByVal Birthday$, ByVal InitialPassword$, ByVal Template$, ByVal IDFromAdministrativeSystem$, ByVal ResetPassword As Boolean) As String

        Dim Command1 As SqlClient.SqlCommand
        Dim SQLDBConnectionX As SqlClient.SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim Reader1 As SqlClient.SqlDataReader

        Dim SQLString$ = ""
        Dim NewPassword$ = ""

        Try

            ' FQDNAddUser is read here so the random modes can store the new password for the
            ' user's domain.
            SQLString = "
Select PasswordPreTextBox, PasswordComboBox, PasswordPostTextBox, PasswordRandomCustom, PasswordRandomCustomLength, FQDNAddUser
From ConfigurationTable 
Where 
(Template = '" & Template.Replace("'", "''") & "')
"
            Command1 = New SqlClient.SqlCommand(SQLString, SQLDBConnectionX)
            Command1.CommandTimeout = CommandTimeOut
            Reader1 = Command1.ExecuteReader

            If Not Reader1.HasRows Then
                Reader1.Close()
                Throw New Exception("Template not found. Template = " & Template)
            End If

            ' Every column is String. InitialPassword explicitly allows DBNull because the random
            ' modes test it for DBNull.
            Dim Table As New DataTable

            Table.Columns.Add("FirstName", GetType(String))
            Table.Columns.Add("SurName", GetType(String))
            Table.Columns.Add("Username", GetType(String))
            Table.Columns.Add("CPR", GetType(String))
            Table.Columns.Add("Birthday", GetType(String))
            Table.Columns.Add("IDFromAdministrativeSystem", GetType(String))

            Dim InitialPasswordColumn As New System.Data.DataColumn
            InitialPasswordColumn.AllowDBNull = True
            InitialPasswordColumn.DataType = GetType(String)
            InitialPasswordColumn.ColumnName = "InitialPassword"
            Table.Columns.Add(InitialPasswordColumn)

            Dim NewRow As DataRow = Table.NewRow

            NewRow("FirstName") = FirstName
            NewRow("SurName") = LastName
            NewRow("Username") = UserName
            NewRow("CPR") = CPR
            ' An empty Birthday or InitialPassword is stored as DBNull. That is what makes the
            ' birthday mode throw and the random modes generate a new password.
            If Birthday = "" Or Birthday Is Nothing Then
                NewRow("Birthday") = DBNull.Value
            Else
                NewRow("Birthday") = Birthday
            End If
            If InitialPassword = "" Or InitialPassword Is Nothing Then
                NewRow("InitialPassword") = DBNull.Value
            Else
                NewRow("InitialPassword") = InitialPassword
            End If
            NewRow("IDFromAdministrativeSystem") = IDFromAdministrativeSystem

            Table.Rows.Add(NewRow)

            ' The reader is left on the single configuration row. CreatePassword reads its fields
            ' directly, and the reader is closed only after CreatePassword returns.
            Reader1.Read()

            NewPassword = CreatePassword(Reader1, Table, ResetPassword)
            Reader1.Close()

        Finally
            SQLDBConnectionX.Close()
        End Try
        Return NewPassword

    End Function

    ''' <summary>
    ''' Builds PasswordPreTextBox + source + PasswordPostTextBox, where PasswordComboBox, compared
    ''' in lower case, chooses the source. Example: pre "Ab", mode "FirstName", first name "Kim",
    ''' post "1" gives "AbKim1".
    ''' </summary>
    Private Function CreatePassword(ByRef ConfigurationTable As SqlClient.SqlDataReader,
                                    ByRef Table As DataTable,
                                    ByVal ResetPassword As Boolean) As String

        Dim SQLString$ = ""
        Dim NewPassword$ = ""

        Dim CustomLength$ = ""
        Dim CustomChars$ = ""

        Select Case LCase(ConfigurationTable("PasswordComboBox").ToString)

            ' An empty mode uses only the fixed pre and post text, so every user of the template
            ' gets the same password.
            Case ""
                NewPassword = ConfigurationTable("PasswordPreTextBox") & ConfigurationTable("PasswordPostTextBox")

            Case "username"
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("Username") & ConfigurationTable("PasswordPostTextBox")
            Case "firstname"
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("FirstName") & ConfigurationTable("PasswordPostTextBox")
            Case "surname"
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("SurName") & ConfigurationTable("PasswordPostTextBox")
            Case "birthday"
                ' A missing birthday throws rather than producing a password made of the pre and
                ' post text alone.
                If Table.Rows(0)("Birthday") Is DBNull.Value Then Throw New Exception("Birthday is blank")
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("Birthday") & ConfigurationTable("PasswordPostTextBox")
            Case "cpr-løbenummer"
                ' Mid takes characters 7 to 10 of CPR. "ABCDEFGHIJ" gives "GHIJ". A CPR shorter
                ' than 7 characters gives "", and one of 8 gives two characters.
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Mid(Table.Rows(0)("CPR"), 7, 4) & ConfigurationTable("PasswordPostTextBox")
            Case "cpr"
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("CPR") & ConfigurationTable("PasswordPostTextBox")
            ' The first call creates and saves a password. Later calls return the saved value
            ' unchanged until the stored initial password is cleared.
            Case "random"
                If Table.Rows(0)("InitialPassword") Is DBNull.Value Then
                    ' Membership.GeneratePassword(8, 1) gives 8 characters with at least one
                    ' non-alphanumeric character. The case-sensitive Replace calls then turn "I"
                    ' and "O" into "K" and "l" into "k", so the length stays 8.
                    NewPassword = ConfigurationTable("PasswordPreTextBox") &
                        Replace(
                            Replace(
                                Replace(
                                    Membership.GeneratePassword(8, 1), "I", "K"), "l", "k"), "O", "K") &
                        ConfigurationTable("PasswordPostTextBox")

                    ' The whole string, including pre and post text, is saved, which is why the
                    ' Else branch returns the stored value without wrapping it again.
                    SaveInitialPassword(Table.Rows(0)("Username"), ConfigurationTable("FQDNAddUser"), NewPassword)
                Else
                    ' The saved password already holds the pre and post text.
                    NewPassword = Table.Rows(0)("InitialPassword")
                End If
            ' Same create-once rule as "random", but the length and character set come from the
            ' template's PasswordRandomCustomLength and PasswordRandomCustom.
            Case "random custom"

                If Table.Rows(0)("InitialPassword") Is DBNull.Value Then

                    CustomChars = ConfigurationTable("PasswordRandomCustom")
                    CustomLength = ConfigurationTable("PasswordRandomCustomLength")

                    NewPassword = ConfigurationTable("PasswordPreTextBox") &
                        GenerateCustomPassword(CustomLength, CustomChars) &
                        ConfigurationTable("PasswordPostTextBox")

                    SaveInitialPassword(Table.Rows(0)("Username"), ConfigurationTable("FQDNAddUser"), NewPassword)
                Else

                    NewPassword = Table.Rows(0)("InitialPassword")

                End If

            ' Unlike "random custom", a new password is made and saved whenever ResetPassword is
            ' True. Otherwise the saved one is reused.
            Case "random custom - every time"

                ' The stored password is used only when ResetPassword is False and a value is
                ' saved. GenerateSMS passes False, so messages show the saved password.
                If ResetPassword Or Table.Rows(0)("InitialPassword") Is DBNull.Value Then

                    CustomChars = ConfigurationTable("PasswordRandomCustom")
                    CustomLength = ConfigurationTable("PasswordRandomCustomLength")

                    NewPassword = ConfigurationTable("PasswordPreTextBox") &
                        GenerateCustomPassword(CustomLength, CustomChars) &
                        ConfigurationTable("PasswordPostTextBox")

                    SaveInitialPassword(Table.Rows(0)("Username"), ConfigurationTable("FQDNAddUser"), NewPassword)
                Else

                    NewPassword = Table.Rows(0)("InitialPassword")

                End If

            ' This mode needs a stored, non-empty initial password and throws otherwise. Unlike
            ' the random modes, the stored value is wrapped in the pre and post text.
            Case "uni-c initial password"
                If Table.Rows(0)("InitialPassword") IsNot (DBNull.Value) Then
                    If Table.Rows(0)("InitialPassword") <> "" Then
                        NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("InitialPassword") & ConfigurationTable("PasswordPostTextBox")
                    Else
                        Throw New Exception("No InitialPassword registered")
                    End If
                Else
                    Throw New Exception("No InitialPassword registered")
                End If

            Case "idfromadministrativesystem"
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("IDFromAdministrativeSystem") & ConfigurationTable("PasswordPostTextBox")

            Case "initialpassword"
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)("initialpassword") & ConfigurationTable("PasswordPostTextBox")

            ' Every column of the one-row table has its own case above, so a value that reaches
            ' here names no column, and the row indexer throws ArgumentException.
            Case Else
                NewPassword = ConfigurationTable("PasswordPreTextBox") & Table.Rows(0)(ConfigurationTable("PasswordComboBox")) & ConfigurationTable("PasswordPostTextBox")

        End Select

        Return NewPassword

    End Function

End Class

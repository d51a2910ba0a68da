' Copies guest and multiple-user rows into either the ImportFromDB staging tables or the live
' Students and activity tables, deletes expired source rows after a configured grace period, and
' maintains the status check records that confirm a run's state. The copy methods build
' insert-select statements against the table set chosen by a flag. Each runs on a caller-supplied
' connection or, when none is given, on the class's SQLDBConnection, with the class's
' CommandTimeOut. Users starting by tomorrow are inserted as 'Add' before activity rows and future
' users ('Future') are written. The check-record methods work in a cycle: MakeCheckRecord resets a
' run-status table to one 'Failure' row, UpdateCheckRecord moves a status from one value to
' another, and CheckDatabaseStatus throws when the expected status is absent.
Imports ELDANOR
Imports ELDANOR.Common
Imports System.Runtime

Partial Public Class UserManagement

#Region "Copy Users from GuestUsers and MultipleUsers tables"
   ''' <summary>
   ''' Writes current and future guest users, plus their activities, into the target table set.
   ''' Passing True writes only the user rows into ImportFromDB. Passing False also writes distinct
   ''' templates into Table_Aktivitet and Table_Aktivitet_Web. LocalSQLDBConnection is only read;
   ''' when it is Nothing, every statement runs on SQLDBConnection.
   ''' </summary>
   Public Sub CopyGuestUsersToTables(CopyToImportFromDB As Boolean, Optional ByRef LocalSQLDBConnection As SqlClient.SqlConnection = Nothing)
      Dim SqlCommandString As String = ""
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim MoveToTableName As String = ""
      Dim MoveToTableName_Aktivitet As String = ""
      Dim MoveToTableName_Aktivitet_Web As String = ""
      ' The same three names are used by every statement below, so the user insert and the
      ' duplicate check always look at the same table.
      If CopyToImportFromDB Then
         MoveToTableName = "ImportFromDB"
         MoveToTableName_Aktivitet = "ImportFromDB_Aktivitet"
         MoveToTableName_Aktivitet_Web = "ImportFromDB_Aktivitet_Web"
      Else
         MoveToTableName = "Students"
         MoveToTableName_Aktivitet = "Table_Aktivitet"
         MoveToTableName_Aktivitet_Web = "Table_Aktivitet_Web"
      End If

      ' Inserts guests who are active now or start tomorrow, with Action 'Add'. Today's midnight
      ' is rebuilt from DATENAME parts and parsed with style 105 (dd-mm-yyyy), so time of day is
      ' dropped. For example, on 10 March at 15:00 the start limit is 11 March 00:00. A guest
      ' starting on 11 March qualifies, and one ending on 10 March still qualifies. A null EndDato
      ' means no end. UserName fills StudieNr, CPR and IDFromAdministrativeSystem. Names already
      ' present as StudieNr in the target are skipped, so a rerun adds no duplicates. MobilePhone
      ' takes one matching ActivitiesSMSPhoneNumbers row, or null if there is none.
      SqlCommandString = "
Insert Into " & MoveToTableName & " (Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, StudieNr, Fornavne, Efternavn, FullName, CPR, Aktivitet, Kort_Betegnelse, StartDato, SlutDato, Aktiviteter_StartDato, Aktiviteter_SlutDato, InitialPassword, AdminSystem, UserType, RecordType, IDFromAdministrativeSystem, CompanyName, PrivateMail, WorkPhoneNumber, Guardian1Name, Remarks, UserDomain, MobilePhone)
Select Template, Template As PrimaryTemplate, ConfigurationTable.Number As TemplateNumber, ConfigurationTable.Number As PrimaryTemplateNumber, 'Add' As Action, UserName As StudieNr, FirstName As Fornavne, LastName As Efternavn, FirstName + ' ' + LastName, UserName As CPR, Template As Aktivitet, Template As Kort_Betegnelse
, Format(StartDato, 'dd-MM-yyyy') As StartDato, Format(EndDato, 'dd-MM-yyyy') As SlutDato, Format(StartDato, 'dd-MM-yyyy') As Aktiviteter_StartDato, Format(EndDato, 'dd-MM-yyyy') As Aktiviteter_SlutDato
, InitialPassword, 'Guest Users' As AdminSystem, 'Guest Users' As UserType, 'Guest Users' As RecordType, UserName As IDFromAdministrativeSystem, CompanyName, MailAddress, PhoneNumber, ContactPerson, Remarks, ConfigurationTable.FQDNAddUser
, (Select TOP 1 PhoneNumber From ActivitiesSMSPhoneNumbers where UserName = GuestUsers.UserName) As MobilePhone
From GuestUsers, ConfigurationTable
Where
(GuestUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(UserName Not In (Select Distinct StudieNr From " & MoveToTableName & " Where (StudieNr = UserName))) And 
(GuestUsers.StartDato <= DateAdd(Day, 1, Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) And
((GuestUsers.EndDato >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (GuestUsers.EndDato Is Null))
And (UserName <> '')
"
      ' The If picks the caller's connection when given. ExecuteNonQuery requires that connection
      ' to be open already; nothing here opens or closes it.
      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()

      ' Activity rows are written only for the live tables. ImportFromDB_Aktivitet and
      ' ImportFromDB_Aktivitet_Web are chosen above but never written by this method.
      If Not CopyToImportFromDB Then
         ' Adds one activity per distinct Template among guests whose end date has not passed.
         ' There is no start-date filter, so templates used only by future guests are created here
         ' too. Templates already present as AKTIVITET are skipped. The template also fills
         ' Kort_Betegnelse, Betegnelse and ADRunTemplate, ActivityDomain comes from the
         ' configuration row's FQDNAddUser, and Semester is empty.
         SqlCommandString = "
Insert Into " & MoveToTableName_Aktivitet & " (AKTIVITET, Kort_Betegnelse, Semester, Betegnelse, Template, ActivityDomain, ADRunTemplate)
Select Distinct Template As Aktivitet, Template As Kort_Betegnelse, '' As Semester, Template As Betegnelse, Template, ConfigurationTable.FQDNAddUser As ActivityDomain, Template As ADRunTemplate
From GuestUsers, ConfigurationTable
Where (GuestUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(Template Not In (Select Distinct AKTIVITET From " & MoveToTableName_Aktivitet & " Where (AKTIVITET = Template))) And
((GuestUsers.EndDato >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (GuestUsers.EndDato Is Null))
And (UserName <> '')
"
         SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
         SQLDBCommand.CommandTimeout = CommandTimeOut
         SQLDBCommand.ExecuteNonQuery()

         ' Mirrors the activity insert for the web table: each new template gets one row with an
         ' empty AccessGroup. Templates already present as AKTIVITET are skipped.
         SqlCommandString = "
Insert Into " & MoveToTableName_Aktivitet_Web & " (AKTIVITET, Kort_Betegnelse, Betegnelse, AccessGroup)
Select Distinct Template As Aktivitet, Template As Kort_Betegnelse, Template As Betegnelse, '' As AccessGroup
From GuestUsers, ConfigurationTable
Where (GuestUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(Template Not In (Select Distinct AKTIVITET From " & MoveToTableName_Aktivitet_Web & " Where (AKTIVITET = Template))) And
((GuestUsers.EndDato >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (GuestUsers.EndDato Is Null))
And (UserName <> '')
"
         SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
         SQLDBCommand.CommandTimeout = CommandTimeOut
         SQLDBCommand.ExecuteNonQuery()
      End If

      ' Inserts guests starting tomorrow or later with Action 'Future'. A guest starting exactly
      ' at tomorrow's midnight matches both this filter and the 'Add' filter. Because the 'Add'
      ' insert ran first and the StudieNr check excludes that user here, the user keeps 'Add'.
      ' Running this statement before the first insert would mark that user 'Future' instead.
      SqlCommandString = "
Insert Into " & MoveToTableName & " (Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, StudieNr, Fornavne, Efternavn, FullName, CPR, Aktivitet, Kort_Betegnelse, StartDato, SlutDato, Aktiviteter_StartDato, Aktiviteter_SlutDato, InitialPassword, AdminSystem, UserType, RecordType, IDFromAdministrativeSystem, CompanyName, PrivateMail, WorkPhoneNumber, Guardian1Name, Remarks, UserDomain, MobilePhone)
Select Template, Template As PrimaryTemplate, ConfigurationTable.Number As TemplateNumber, ConfigurationTable.Number As PrimaryTemplateNumber, 'Future' As Action, UserName As StudieNr, FirstName As Fornavne, LastName As Efternavn, FirstName + ' ' + LastName, UserName As CPR, Template As Aktivitet, Template As Kort_Betegnelse
, Format(StartDato, 'dd-MM-yyyy') As StartDato, Format(EndDato, 'dd-MM-yyyy') As SlutDato, Format(StartDato, 'dd-MM-yyyy') As Aktiviteter_StartDato, Format(EndDato, 'dd-MM-yyyy') As Aktiviteter_SlutDato
, InitialPassword, 'Guest Users' As AdminSystem, 'Guest Users' As UserType, 'Guest Users' As RecordType, UserName As IDFromAdministrativeSystem, CompanyName, MailAddress, PhoneNumber, ContactPerson, Remarks, ConfigurationTable.FQDNAddUser
, (Select TOP 1 PhoneNumber From ActivitiesSMSPhoneNumbers where UserName = GuestUsers.UserName) As MobilePhone
From GuestUsers, ConfigurationTable
Where
(GuestUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(UserName Not In (Select Distinct StudieNr From " & MoveToTableName & " Where (StudieNr = UserName))) And
(GuestUsers.StartDato >= DateAdd(Day, 1, Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) And
((GuestUsers.EndDato>= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (GuestUsers.EndDato Is Null))
And (UserName <> '')
"
      ' Last statement of the method. Nothing here wraps the statements in a transaction, so a
      ' failure here leaves the earlier inserts in place.
      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()

   End Sub

   ''' <summary>
   ''' Same flow as CopyGuestUsersToTables, but the source is the MultipleUsers table. The activity
   ''' comes from GroupName instead of Template, and UserName also stands in for the first name and
   ''' full name. No company, mail, phone or remarks columns are copied.
   ''' </summary>
   Public Sub CopyMultipleUsersToTables(CopyToImportFromDB As Boolean, Optional ByRef LocalSQLDBConnection As SqlClient.SqlConnection = Nothing)
      Dim SqlCommandString As String = ""
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim MoveToTableName As String = ""
      Dim MoveToTableName_Aktivitet As String = ""
      Dim MoveToTableName_Aktivitet_Web As String = ""
      If CopyToImportFromDB Then
         MoveToTableName = "ImportFromDB"
         MoveToTableName_Aktivitet = "ImportFromDB_Aktivitet"
         MoveToTableName_Aktivitet_Web = "ImportFromDB_Aktivitet_Web"
      Else
         MoveToTableName = "Students"
         MoveToTableName_Aktivitet = "Table_Aktivitet"
         MoveToTableName_Aktivitet_Web = "Table_Aktivitet_Web"
      End If

      ' 'Add' insert for multiple users, with the same date window: start by tomorrow's midnight,
      ' and end today or later or open-ended. Efternavn is written as an empty string. Aktivitet
      ' is GroupName while Kort_Betegnelse is Template, so one template can appear under several
      ' activities.
      SqlCommandString = "
Insert Into " & MoveToTableName & " (Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, StudieNr, Fornavne, Efternavn, FullName, CPR, Aktivitet, Kort_Betegnelse, StartDato, SlutDato, Aktiviteter_StartDato, Aktiviteter_SlutDato, InitialPassword, AdminSystem, UserType, RecordType, IDFromAdministrativeSystem, UserDomain)
Select Template, Template As PrimaryTemplate, ConfigurationTable.Number As TemplateNumber, ConfigurationTable.Number As PrimaryTemplateNumber, 'Add' As Action, UserName As StudieNr, UserName As Fornavne, '', UserName As FullName, UserName As CPR, GroupName As Aktivitet, Template As Kort_Betegnelse
, Format(StartDato, 'dd-MM-yyyy') As StartDato, Format(EndDato, 'dd-MM-yyyy') As SlutDato, Format(StartDato, 'dd-MM-yyyy') As Aktiviteter_StartDato, Format(EndDato, 'dd-MM-yyyy') As Aktiviteter_SlutDato
, InitialPassword, 'Multiple Users' As AdminSystem, 'Multiple Users' As UserType, 'Multiple Users' As RecordType, UserName As IDFromAdministrativeSystem, ConfigurationTable.FQDNAddUser
From MultipleUsers, ConfigurationTable
Where (MultipleUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(UserName Not In (Select Distinct StudieNr From " & MoveToTableName & " Where (StudieNr = UserName))) And
(MultipleUsers.StartDato <= DateAdd(Day, 1, Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) And 
((MultipleUsers.EndDato >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (MultipleUsers.EndDato Is Null)) 
And (UserName <> '')
"
      ' Runs on the caller's connection or on SQLDBConnection, with the shared CommandTimeOut.
      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()

      ' As for guests, activity rows go only into the live tables.
      If Not CopyToImportFromDB Then
         ' One activity row per distinct GroupName whose users have not yet ended. Existing
         ' AKTIVITET values are skipped. If one GroupName is used with two Templates, Distinct
         ' keeps both combinations, and both can be inserted in the same run because the existence
         ' check only sees rows that were there before.
         SqlCommandString = "
Insert Into " & MoveToTableName_Aktivitet & " (AKTIVITET, Kort_Betegnelse, Semester, Betegnelse, Template, ActivityDomain, ADRunTemplate)
Select Distinct GroupName As Aktivitet, Template As Kort_Betegnelse, '' As Semester, Template As Betegnelse, Template, ConfigurationTable.FQDNAddUser As ActivityDomain, Template As ADRunTemplate
From MultipleUsers, ConfigurationTable 
Where 
(MultipleUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(GroupName Not In (Select Distinct AKTIVITET From " & MoveToTableName_Aktivitet & " Where (AKTIVITET = GroupName))) And
((MultipleUsers.EndDato >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (MultipleUsers.EndDato Is Null))
And (UserName <> '')
"
         SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
         SQLDBCommand.CommandTimeout = CommandTimeOut
         SQLDBCommand.ExecuteNonQuery()

         ' Web activity rows keyed by GroupName, with an empty AccessGroup. Groups already present
         ' as AKTIVITET are skipped.
         SqlCommandString = "
Insert Into " & MoveToTableName_Aktivitet_Web & " (AKTIVITET, Kort_Betegnelse, Betegnelse, AccessGroup)
Select Distinct GroupName As Aktivitet, Template As Kort_Betegnelse, Template As Betegnelse, '' As AccessGroup
From MultipleUsers, ConfigurationTable
Where (MultipleUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(GroupName Not In (Select Distinct AKTIVITET From " & MoveToTableName_Aktivitet_Web & " Where (AKTIVITET = GroupName))) And
((MultipleUsers.EndDato >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (MultipleUsers.EndDato Is Null))
And (UserName <> '') 
"
         SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
         SQLDBCommand.CommandTimeout = CommandTimeOut
         SQLDBCommand.ExecuteNonQuery()
      End If

      ' 'Future' insert for multiple users. Users starting exactly at tomorrow's midnight were
      ' already added as 'Add' above, so the StudieNr check skips them here.
      SqlCommandString = "
Insert Into " & MoveToTableName & " (Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, StudieNr, Fornavne, Efternavn, FullName, CPR, Aktivitet, Kort_Betegnelse, StartDato, SlutDato, Aktiviteter_StartDato, Aktiviteter_SlutDato, InitialPassword, AdminSystem, UserType, RecordType, IDFromAdministrativeSystem, UserDomain)
Select Template, Template As PrimaryTemplate, ConfigurationTable.Number As TemplateNumber, ConfigurationTable.Number As PrimaryTemplateNumber, 'Future' As Action, UserName As StudieNr, UserName As Fornavne, '', UserName As FullName, UserName As CPR, GroupName As Aktivitet, Template As Kort_Betegnelse
, Format(StartDato, 'dd-MM-yyyy') As StartDato, Format(EndDato, 'dd-MM-yyyy') As SlutDato, Format(StartDato, 'dd-MM-yyyy') As Aktiviteter_StartDato, Format(EndDato, 'dd-MM-yyyy') As Aktiviteter_SlutDato
, InitialPassword, 'Multiple Users' As AdminSystem, 'Multiple Users' As UserType, 'Multiple Users' As RecordType, UserName As IDFromAdministrativeSystem, ConfigurationTable.FQDNAddUser
From MultipleUsers, ConfigurationTable
Where 
(MultipleUsers.ConfigurationTable_ID = ConfigurationTable.Number) And
(UserName Not In (Select Distinct StudieNr From " & MoveToTableName & " Where (StudieNr = UserName))) And
(MultipleUsers.StartDato >= DateAdd(Day, 1, Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) And
((MultipleUsers.EndDato >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) Or (MultipleUsers.EndDato Is Null))
And (UserName <> '')
"
      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()
   End Sub

   ''' <summary>
   ''' Removes guest rows once EndDato plus the configured DisableUsersNumericUpDown days lies
   ''' before today's midnight, with a missing value counting as 0. For example, EndDato 01-03 with
   ''' 7 days gives 08-03, so the row is kept through 8 March and deleted from 9 March on. A null
   ''' EndDato makes the sum null, and the row is never deleted. This method and the following
   ''' methods use only SQLDBConnection.
   ''' </summary>
   Public Sub DeleteGuestUsersFromDB()
      Dim SqlCommandString As String = ""
      Dim SQLDBCommand As SqlClient.SqlCommand

      SqlCommandString = "Delete GuestUsers Where (GuestUsers_ID In (Select GuestUsers.GuestUsers_ID from GuestUsers, ConfigurationTable Where (GuestUsers.ConfigurationTable_ID = ConfigurationTable.Number) And (DateAdd(day, IsNull(ConfigurationTable.DisableUsersNumericUpDown, 0), Convert(Datetime2, EndDato, 105)) < Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))))"
      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()
   End Sub

   ''' <summary>
   ''' Same grace-period rule as DeleteGuestUsersFromDB, applied to MultipleUsers through its own ID
   ''' column and configuration link.
   ''' </summary>
   Public Sub DeleteMultipleUsersFromDB()
      Dim SqlCommandString As String = ""
      Dim SQLDBCommand As SqlClient.SqlCommand

      SqlCommandString = "Delete MultipleUsers Where (MultipleUsers_ID In (Select MultipleUsers.MultipleUsers_ID from MultipleUsers, ConfigurationTable Where (MultipleUsers.ConfigurationTable_ID = ConfigurationTable.Number) And (DateAdd(day, IsNull(ConfigurationTable.DisableUsersNumericUpDown, 0), Convert(Datetime2, EndDato, 105)) < Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))))"
      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()
   End Sub

   ''' <summary>
   ''' Confirms that ImportFromDB holds the marker row whose Template and CPR are 'CheckRecord' and
   ''' whose AD_Result equals Check4. A Nothing argument is sent as an empty string. The function
   ''' returns True when a row is found and throws otherwise; it never returns False.
   ''' </summary>
   Public Function CheckDatabaseStatus(ByVal Check4 As String) As Boolean
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim SqlCommandString = "Select * From dbo.ImportFromDB Where (Template = 'CheckRecord') And (CPR = 'CheckRecord') And (AD_Result = @Check4)"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.Parameters.AddWithValue("@Check4", If(Check4, ""))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      ' Only HasRows is used; the row's columns are never read.
      Dim SqlDataReaderCheck As SqlClient.SqlDataReader = SQLDBCommand.ExecuteReader()

      ' The reader is closed before throwing and before returning. Leaving it open would block
      ' further commands on the same connection.
      If Not SqlDataReaderCheck.HasRows Then
         SqlDataReaderCheck.Close()
         Throw New Exception("Could not find CheckRecord record")
      End If

      SqlDataReaderCheck.Close()

      Return True
   End Function

   ''' <summary>
   ''' Moves the ImportFromDB marker row's AD_Result from Check4 to UpdateTo. If no row holds
   ''' Check4, nothing changes and no error is raised. A later CheckDatabaseStatus call with the
   ''' expected value is what detects that.
   ''' </summary>
   Public Sub UpdateCheckRecord(ByVal Check4 As String, ByVal UpdateTo As String)
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim SqlCommandString = "Update ImportFromDB Set AD_Result = @UpdateTo Where (Template = 'CheckRecord') And (CPR = 'CheckRecord') And (AD_Result = @Check4)"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.Parameters.AddWithValue("@UpdateTo", If(UpdateTo, ""))
      SQLDBCommand.Parameters.AddWithValue("@Check4", If(Check4, ""))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()
   End Sub

   ''' <summary>
   ''' Throws unless the Students table holds the marker row with AD_Result 'FinalSuccess'. The
   ''' expected value is fixed in the query, unlike the ImportFromDB check, which takes a parameter.
   ''' </summary>
   Public Sub CheckDatabaseStatusStudentsTable()
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim SqlCommandString = "Select * From dbo.Students Where (Template = 'CheckRecord') And (CPR = 'CheckRecord') And (AD_Result = 'FinalSuccess')"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.CommandTimeout = CommandTimeOut
      Dim SqlDataReaderCheck As SqlClient.SqlDataReader = SQLDBCommand.ExecuteReader()

      If Not SqlDataReaderCheck.HasRows Then
         SqlDataReaderCheck.Close()
         Throw New Exception("Error database data is not valid. Run GetStudents to correct this.")
      End If

      SqlDataReaderCheck.Close()
   End Sub

   ''' <summary>
   ''' Changes SkemaBegivenhed_ID from Check4 to UpdateTo in the table named by the caller. Every
   ''' row holding Check4 is changed, not only one. The table name is placed into the SQL text as
   ''' given, while both values are passed as parameters.
   ''' </summary>
   Public Sub UpdateCheckRecord_SkemaBrikker(ByVal Check4 As String, ByVal UpdateTo As String, ByVal TableName As String)
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim SqlCommandString = ""

      SqlCommandString = "Update " & TableName & " Set SkemaBegivenhed_ID = @UpdateTo Where (SkemaBegivenhed_ID = @Check4)"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.Parameters.AddWithValue("@UpdateTo", If(UpdateTo, ""))
      SQLDBCommand.Parameters.AddWithValue("@Check4", If(Check4, ""))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()
   End Sub

   ''' <summary>
   ''' Throws unless ImportFromDB_SkemaBrikker has at least one row whose SkemaBegivenhed_ID equals
   ''' Check4. It always reads that fixed table, whatever table UpdateCheckRecord_SkemaBrikker was
   ''' given.
   ''' </summary>
   Public Function CheckSkemaBrikkerDatabaseStatus(ByVal Check4 As String) As Boolean
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim SqlCommandString = "Select * From dbo.ImportFromDB_SkemaBrikker Where (SkemaBegivenhed_ID = @Check4)"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.Parameters.AddWithValue("@Check4", If(Check4, ""))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      Dim SqlDataReaderCheck As SqlClient.SqlDataReader = SQLDBCommand.ExecuteReader()

      If Not SqlDataReaderCheck.HasRows Then
         SqlDataReaderCheck.Close()
         Throw New Exception("Could not find check record.")
      End If

      SqlDataReaderCheck.Close()

      Return True
   End Function

   ''' <summary>
   ''' Per-program form of the status check. It maps the program to its run-status table, reads that
   ''' table's Status column and throws when no row matches Check4. The three GoogleApps programs
   ''' share GoogleApps_RunStatus, so one status serves all three.
   ''' </summary>
   Public Sub CheckDatabaseStatus(ByVal Check4 As String, ByVal ELDANORProgram As ELDANOR.Common.ELDANORPrograms)

      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim CheckTableName As String = ""
      Select Case ELDANORProgram
         Case Common.ELDANORPrograms.GoogleAppsDrives
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.GoogleAppsSites
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.GoogleAppsClassrooms
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.Moodle
            CheckTableName = "Moodle_RunStatus"
         Case Common.ELDANORPrograms.MoodleCohorts
            CheckTableName = "Moodle_CohortsRunStatus"
         Case Common.ELDANORPrograms.Canvas
            CheckTableName = "Canvas_RunStatus"
         Case Common.ELDANORPrograms.Office365SharePoint
            CheckTableName = "Office365SharePoint_RunStatus"
         Case Common.ELDANORPrograms.ELearningForce
            CheckTableName = "ELearningForce_RunStatus"
         Case Common.ELDANORPrograms.Office365OneNoteClassNotebook
            CheckTableName = "Office365OneNoteClassNotebook_RunStatus"
         Case Common.ELDANORPrograms.itslearning
            CheckTableName = "itslearning_RunStatus"
         Case Common.ELDANORPrograms.Office365Teams
            CheckTableName = "Office365Teams_RunStatus"
         Case Common.ELDANORPrograms.ADUser
            'Nothing
         Case Common.ELDANORPrograms.ADComputer
            'Nothing
         Case Common.ELDANORPrograms.adToken
            'Nothing
         Case Common.ELDANORPrograms.Kontrolbehandling
            'Nothing
         Case Common.ELDANORPrograms.KontrolbehandlingFuture
            'Nothing
         Case Common.ELDANORPrograms.SkemaBrikkerReset
            'Nothing
         Case Common.ELDANORPrograms.adPassword
            'Nothing
      End Select

      ' The chosen table name goes into the SQL text directly, while the status value is passed as
      ' a parameter.
      Dim SqlCommandString = "Select * From " & CheckTableName & " Where (Status = @Check4)"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.Parameters.AddWithValue("@Check4", If(Check4, ""))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      Dim SqlDataReaderCheck As SqlClient.SqlDataReader = SQLDBCommand.ExecuteReader()

      ' Any number of matching rows passes the check; only a complete absence throws.
      If Not SqlDataReaderCheck.HasRows Then
         SqlDataReaderCheck.Close()
         Throw New Exception("Could not find CheckRecord record")
      End If

      SqlDataReaderCheck.Close()
   End Sub

   ''' <summary>
   ''' Per-program form of UpdateCheckRecord. It uses the same program-to-table mapping as
   ''' CheckDatabaseStatus and changes every row whose Status is Check4 to UpdateTo. With the single
   ''' row MakeCheckRecord creates, a call with Check4 'Failure' is what moves that row on.
   ''' </summary>
   Public Sub UpdateCheckRecord(ByVal Check4 As String, ByVal UpdateTo As String, ByVal ELDANORProgram As ELDANOR.Common.ELDANORPrograms)

      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim CheckTableName As String = ""
      Select Case ELDANORProgram
         Case Common.ELDANORPrograms.GoogleAppsDrives
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.GoogleAppsSites
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.GoogleAppsClassrooms
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.Moodle
            CheckTableName = "Moodle_RunStatus"
         Case Common.ELDANORPrograms.MoodleCohorts
            CheckTableName = "Moodle_CohortsRunStatus"
         Case Common.ELDANORPrograms.Canvas
            CheckTableName = "Canvas_RunStatus"
         Case Common.ELDANORPrograms.Office365SharePoint
            CheckTableName = "Office365SharePoint_RunStatus"
         Case Common.ELDANORPrograms.ELearningForce
            CheckTableName = "ELearningForce_RunStatus"
         Case Common.ELDANORPrograms.Office365OneNoteClassNotebook
            CheckTableName = "Office365OneNoteClassNotebook_RunStatus"
         Case Common.ELDANORPrograms.itslearning
            CheckTableName = "itslearning_RunStatus"
         Case Common.ELDANORPrograms.Office365Teams
            CheckTableName = "Office365Teams_RunStatus"
         Case Common.ELDANORPrograms.ADUser
            'Nothing
         Case Common.ELDANORPrograms.ADComputer
            'Nothing
         Case Common.ELDANORPrograms.adToken
            'Nothing
         Case Common.ELDANORPrograms.Kontrolbehandling
            'Nothing
         Case Common.ELDANORPrograms.KontrolbehandlingFuture
            'Nothing
         Case Common.ELDANORPrograms.SkemaBrikkerReset
            'Nothing
         Case Common.ELDANORPrograms.adPassword
            'Nothing
      End Select

      ' If no row has Status Check4, no row is updated and no error is raised.
      Dim SqlCommandString = "Update " & CheckTableName & " Set Status = @UpdateTo Where (Status = @Check4)"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.Parameters.AddWithValue("@UpdateTo", If(UpdateTo, ""))
      SQLDBCommand.Parameters.AddWithValue("@Check4", If(Check4, ""))
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()
   End Sub

   ''' <summary>
   ''' Resets a program's run-status table so it holds exactly one row with Status 'Failure'. A run
   ''' therefore reads as failed until UpdateCheckRecord moves the status on. Because the GoogleApps
   ''' programs share one table, resetting one of them also resets the status the other two see.
   ''' </summary>
   Public Sub MakeCheckRecord(ELDANORProgram As Common.ELDANORPrograms)
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim CheckTableName As String = ""
      Select Case ELDANORProgram
         Case Common.ELDANORPrograms.GoogleAppsDrives
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.GoogleAppsSites
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.GoogleAppsClassrooms
            CheckTableName = "GoogleApps_RunStatus"
         Case Common.ELDANORPrograms.Moodle
            CheckTableName = "Moodle_RunStatus"
         Case Common.ELDANORPrograms.MoodleCohorts
            CheckTableName = "Moodle_CohortsRunStatus"
         Case Common.ELDANORPrograms.Canvas
            CheckTableName = "Canvas_RunStatus"
         Case Common.ELDANORPrograms.Office365SharePoint
            CheckTableName = "Office365SharePoint_RunStatus"
         Case Common.ELDANORPrograms.ELearningForce
            CheckTableName = "ELearningForce_RunStatus"
         Case Common.ELDANORPrograms.Office365OneNoteClassNotebook
            CheckTableName = "Office365OneNoteClassNotebook_RunStatus"
         Case Common.ELDANORPrograms.itslearning
            CheckTableName = "itslearning_RunStatus"
         Case Common.ELDANORPrograms.Office365Teams
            CheckTableName = "Office365Teams_RunStatus"
         Case Common.ELDANORPrograms.ADUser
            'Nothing
         Case Common.ELDANORPrograms.ADComputer
            'Nothing
         Case Common.ELDANORPrograms.adToken
            'Nothing
         Case Common.ELDANORPrograms.Kontrolbehandling
            'Nothing
         Case Common.ELDANORPrograms.KontrolbehandlingFuture
            'Nothing
         Case Common.ELDANORPrograms.SkemaBrikkerReset
            'Nothing
         Case Common.ELDANORPrograms.adPassword
            'Nothing
      End Select

      ' Both statements travel in one batch, so the delete always precedes the insert and the
      ' table never keeps older rows. The batch is not wrapped in a transaction.
      Dim SqlCommandString = "
Delete " & CheckTableName & "
Insert Into " & CheckTableName & " (Status) Values ('Failure')
"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()

   End Sub

   ''' <summary>
   ''' Prunes a program's remove-log table. Unlike the run-status tables, each GoogleApps program
   ''' has its own log table here.
   ''' </summary>
   Public Sub CleanUpRemoveLog(ELDANORProgram As Common.ELDANORPrograms)
      Dim SQLDBCommand As SqlClient.SqlCommand
      Dim CheckTableName As String = ""
      Select Case ELDANORProgram
         Case Common.ELDANORPrograms.GoogleAppsDrives
            CheckTableName = "GoogleApps_DriveRemoveLog"
         Case Common.ELDANORPrograms.GoogleAppsSites
            CheckTableName = "GoogleApps_SitesRemoveLog"
         Case Common.ELDANORPrograms.GoogleAppsClassrooms
            CheckTableName = "GoogleApps_ClassroomRemoveLog"
         Case Common.ELDANORPrograms.Moodle
            CheckTableName = "Moodle_RemoveLog"
         Case Common.ELDANORPrograms.MoodleCohorts
            CheckTableName = "Moodle_CohortsRemoveLog"
         Case Common.ELDANORPrograms.Canvas
            CheckTableName = "Canvas_RemoveLog"
         Case Common.ELDANORPrograms.Office365SharePoint
            CheckTableName = "Office365SharePoint_RemoveLog"
         Case Common.ELDANORPrograms.ELearningForce
            CheckTableName = "ELearningForce_RemoveLog"
         Case Common.ELDANORPrograms.Office365OneNoteClassNotebook
            CheckTableName = "Office365OneNoteClassNotebook_RemoveLog"
         Case Common.ELDANORPrograms.itslearning
            CheckTableName = "itslearning_RemoveLog"
         Case Common.ELDANORPrograms.Office365Teams
            CheckTableName = "Office365Teams_RemoveLog"
         Case Common.ELDANORPrograms.ADUser
            'Nothing
         Case Common.ELDANORPrograms.ADComputer
            'Nothing
         Case Common.ELDANORPrograms.adToken
            'Nothing
         Case Common.ELDANORPrograms.Kontrolbehandling
            'Nothing
         Case Common.ELDANORPrograms.KontrolbehandlingFuture
            'Nothing
         Case Common.ELDANORPrograms.SkemaBrikkerReset
            'Nothing
         Case Common.ELDANORPrograms.adPassword
            'Nothing
      End Select

      ' GetDate() - 180 subtracts 180 days and keeps the current time of day, unlike the
      ' midnight-based limits above. For example, a run at 10 March 14:00 deletes rows whose
      ' WhenRemoved is earlier than 14:00 on the date 180 days before. Rows with a null
      ' WhenRemoved are never deleted.
      Dim SqlCommandString = "
Delete " & CheckTableName & " Where (WhenRemoved < GetDate() - 180)
"

      SQLDBCommand = New SqlClient.SqlCommand(SqlCommandString, SQLDBConnection)
      SQLDBCommand.CommandTimeout = CommandTimeOut
      SQLDBCommand.ExecuteNonQuery()
   End Sub

#End Region
End Class

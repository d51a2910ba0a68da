' Helpers for a group of batch programs that share one SQL connection (SQLDBConnection) and one
' command timeout (CommandTimeOut). The file reads user records, merging several rows per user
' name into one object. It records the process IDs of spawned external programs in a PIDs table
' and in a caller-held list, then ends those processes and removes their rows. It also checks a
' failsafe flag and whether this machine is listed for a service, runs stored custom SQL commands,
' clears temp folders, and builds PowerShell script text. Each kill step calls PIDs_Delete, which
' updates the table and the list together.
Imports ELDANOR.Common
Imports ELDANOR.Data.Models
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports System.DirectoryServices.ActiveDirectory

Partial Public Class UserManagement
#Region "Variables"

#End Region

#Region "Functions"


#Region "StudentsTable"



    ''' <summary>
    ''' Returns one StudentsTable_Info per distinct user name, sorted by name, from Students rows
    ''' whose Action is 'Add' and whose RecordType is the name of UserType. An empty UserName
    ''' returns all matching users; a non-empty one returns at most that user. When no rows match,
    ''' the list is empty.
    ''' </summary>
    Public Function GetAllUsersInformationFromStudentsTable(UserType As UserTypes, SystemType As ELDANORPrograms, Optional UserName As String = "") As List(Of StudentsTable_Info)
        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim OldUserName As String = ""
        Dim TempUserName As String = ""
        Dim UserInfo As StudentsTable_Info = Nothing
        Dim ALLUsersInfoInStudentsTable As New List(Of StudentsTable_Info)

        ' IsNull turns every NULL column into '' so the loop below can test for "" without meeting
        ' DBNull. Distinct only drops rows that are identical in every column, so one user can
        ' still return several rows that differ in some field.
        SQLStr = "
Select Distinct StudieNr As UserName, IsNull(Fornavne, '') As FirstName, IsNull(Efternavn, '') As LastName
, IsNull(City, '') As City, IsNull(PostNummer, '') As PostalCode, IsNull(Sted, '') As Area, IsNull(Adresse, '') As Street
, IsNull(PhoneNumber, '') As PhoneNumber, IsNull(MobilePhone, '') As MobilePhone, IsNull(InternalPhone, '') As InternalPhone
, IsNull(BirthDay, '') As BirthDay
, IsNull(AlternateEmail, '') As AlternateEmail, IsNull(PrivateMail, '') As PrivateMail, IsNull(WorkMail, '') As WorkMail

From Students

Where
(Action = 'Add')
And (RecordType = '" & UserType.ToString & "') 
"

        ' The user name is sent as a parameter; the parameter is added further down under the same
        ' condition.
        If UserName <> "" Then SQLStr = SQLStr & "And (StudieNr = @UserName) " & vbCrLf

        ' Keeps only users found in the teacher or learner table for the chosen system. A system
        ' or user type not listed here adds no membership filter, so every Students row of that
        ' type is returned.
        Select Case SystemType

            Case ELDANORPrograms.Fronter

                Select Case UserType

                    Case UserTypes.Employee
                        SQLStr = SQLStr & "And (StudieNr In (Select UserName From Fronter_Teachers)) " & vbCrLf
                    Case UserTypes.Student
                        SQLStr = SQLStr & "And (StudieNr In (Select UserName From Fronter_Learners)) " & vbCrLf

                End Select
            Case ELDANORPrograms.Moodle

                Select Case UserType

                    Case UserTypes.Employee
                        SQLStr = SQLStr & "And (StudieNr In (Select UserName From Moodle_Teachers)) " & vbCrLf
                    Case UserTypes.Student
                        SQLStr = SQLStr & "And (StudieNr In (Select UserName From Moodle_Learners)) " & vbCrLf

                End Select

            Case ELDANORPrograms.ItsLearning
                Select Case UserType

                    Case UserTypes.Employee
                        SQLStr = SQLStr & "And (StudieNr In (Select UserName From itslearning_Teachers)) " & vbCrLf
                    Case UserTypes.Student
                        SQLStr = SQLStr & "And (StudieNr In (Select UserName From itslearning_Learners)) " & vbCrLf

                End Select
        End Select


        ' The loop relies on this ordering, because it starts a new object only when the name
        ' differs from the previous row's name.
        SQLStr = SQLStr & "Order By StudieNr " & vbCrLf

        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        If UserName <> "" Then Command.Parameters.AddWithValue("@UserName", UserName)
        reader = Command.ExecuteReader()

        OldUserName = ""
        TempUserName = ""
        UserInfo = Nothing

        ' Rows arrive grouped by user name. A change of name closes the current object and starts
        ' a new one. Rows with the same name are merged into that one object.
        While reader.Read()

            TempUserName = ""
            TempUserName = reader("UserName")

            ' A row with an empty user name starts no new object, and its values fill gaps in the
            ' object currently being built.
            If (TempUserName <> OldUserName And TempUserName <> "") Then

                ' The first group has no earlier object to store, so storing starts only once
                ' OldUserName has been set.
                If OldUserName <> "" Then
                    ALLUsersInfoInStudentsTable.Add(UserInfo)
                End If

                UserInfo = New StudentsTable_Info
                UserInfo.UserName = TempUserName
                OldUserName = TempUserName

            End If


            'FirstName
            If UserInfo.FirstName = "" And reader("FirstName") <> "" Then UserInfo.FirstName = reader("FirstName").ToString.Trim

            'LastName
            If UserInfo.LastName = "" And reader("LastName") <> "" Then UserInfo.LastName = reader("LastName").ToString.Trim

            'City
            If UserInfo.City = "" And reader("City") <> "" Then UserInfo.City = reader("City").ToString.Trim

            'PostalCode
            If UserInfo.PostalCode = "" And reader("PostalCode") <> "" Then UserInfo.PostalCode = reader("PostalCode").ToString.Trim

            'Area
            If UserInfo.Area = "" And reader("Area") <> "" Then UserInfo.Area = reader("Area").ToString.Trim

            'Street
            If UserInfo.Street = "" And reader("Street") <> "" Then UserInfo.Street = reader("Street").ToString.Trim

            'PhoneNumber
            If UserInfo.PhoneNumber = "" And reader("PhoneNumber") <> "" Then UserInfo.PhoneNumber = reader("PhoneNumber").ToString.Trim

            'MobilePhone
            If UserInfo.MobilePhone = "" And reader("MobilePhone") <> "" Then UserInfo.MobilePhone = reader("MobilePhone").ToString.Trim

            'InternalPhone
            If UserInfo.InternalPhone = "" And reader("InternalPhone") <> "" Then UserInfo.InternalPhone = reader("InternalPhone").ToString.Trim
            'AlternateEmail
            If UserInfo.AlternateEmail = "" And reader("AlternateEmail") <> "" Then UserInfo.AlternateEmail = reader("AlternateEmail").ToString.Trim
            'PrivateMail
            If UserInfo.PrivateMail = "" And reader("PrivateMail") <> "" Then UserInfo.PrivateMail = reader("PrivateMail").ToString.Trim
            'WorkMail
            If UserInfo.WorkMail = "" And reader("WorkMail") <> "" Then UserInfo.WorkMail = reader("WorkMail").ToString.Trim
            ' For each field, the first row of a user with a non-empty value wins, and later rows
            ' only fill fields that are still empty. Example: rows ('s1', FirstName '') and ('s1',
            ' FirstName 'Ann') give FirstName 'Ann'. The test uses the untrimmed value, so a value
            ' of spaces stores "" and a later row can still fill it. BirthDay is compared with the
            ' default date instead, and its text is converted by ConvertStringToDate.
            If UserInfo.BirthDay = Nothing And reader("BirthDay") <> "" Then UserInfo.BirthDay = ConvertStringToDate(reader("BirthDay"))

        End While
        ' The loop stores a user only when the next name appears, so the last group is stored
        ' here.
        If OldUserName <> "" Then
            ALLUsersInfoInStudentsTable.Add(UserInfo)
        End If

        reader.Close()

        Return ALLUsersInfoInStudentsTable

    End Function
#End Region

#Region "PIDs Table"
    ''' <summary>
    ''' Records a started external process in the PIDs table and appends it, with its new row ID, to
    ''' the caller's list. The list then holds the ID that PIDs_Delete later needs.
    ''' </summary>
    Public Sub PIDs_Insert(PID As Integer, ELDANORProgram As ELDANORPrograms, ExternalProgram As ExternalPrograms, ByRef PIDsList As List(Of ProcessInstance))
        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim NewID As Integer = 0

        ' The insert and SCOPE_IDENTITY run in one batch, so the ID returned is the one made by
        ' this insert. The enum values are concatenated the same way PIDs_Select concatenates
        ' them, so the stored and searched values match.
        SQLStr = "
Insert Into PIDs (PID, ELDANORProgram, ExternalProgram) Values (" & PID & ", " & ELDANORProgram & ", " & ExternalProgram & ")
SELECT SCOPE_IDENTITY() As ID
"
        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        reader = Command.ExecuteReader()

        ' If the batch returns no row, the list is left unchanged.
        If reader.HasRows Then

            reader.Read()
            NewID = reader("ID")

            reader.Close()

            ' ExternalProgram is written to the table but is not kept in the list item.
            PIDsList.Add(New ProcessInstance With {.ID = NewID, .PID = PID, .ELDANORProgram = ELDANORProgram})

        End If
    End Sub

    ''' <summary>
    ''' Deletes the table row with this ID and removes the matching item from the list, so the table
    ''' and the list stay in step.
    ''' </summary>
    Public Sub PIDs_Delete(ID As Integer, ByRef PIDsList As List(Of ProcessInstance))
        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim RowsAffected As Integer = 0

        SQLStr = SQLStr & "Delete PIDs Where (ID = " & ID & ")" & vbCrLf
        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        RowsAffected = Command.ExecuteNonQuery

        ' If no item has this ID, Find returns Nothing and Remove leaves the list as it is.
        PIDsList.Remove(PIDsList.Find(Function(Data As ProcessInstance) Data.ID = ID))

    End Sub

    ''' <summary>
    ''' Loads every recorded process for one program pair, for example to end processes left over
    ''' from an earlier run.
    ''' </summary>
    Public Function PIDs_Select(ELDANORProgram As ELDANORPrograms, ExternalProgram As ExternalPrograms) As List(Of ProcessInstance)
        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim ProcessInstances As New List(Of ProcessInstance)

        ' Select * is read by column name below; only ID, PID and ELDANORProgram are used.
        SQLStr = SQLStr & "Select * From PIDs Where (ELDANORProgram = " & ELDANORProgram & ") And (ExternalProgram = " & ExternalProgram & ")" & vbCrLf

        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        reader = Command.ExecuteReader

        While reader.Read
            Dim ProcessInstance As New ProcessInstance

            ProcessInstance.ID = reader("ID")
            ProcessInstance.PID = reader("PID")
            ProcessInstance.ELDANORProgram = reader("ELDANORProgram")

            ProcessInstances.Add(ProcessInstance)
        End While

        reader.Close()

        Return ProcessInstances

    End Function

    ''' <summary>
    ''' Ends one recorded process. It only does so if a live process with that PID exists and its
    ''' name starts with the prefix for the external program.
    ''' </summary>
    Private Sub PIDs_KillProcess(PID As Integer, ExternalProgram As ExternalPrograms)
        Dim Program As String = ""

        ' PID = Nothing is true for 0, which marks an entry with no process.
        If PID = Nothing Then Exit Sub


        ' The prefix is compared with the lower-cased process name, so the names here stay lower
        ' case.
        Select Case ExternalProgram
            Case ExternalPrograms.iMacros
                Program = "imacros"
            Case ExternalPrograms.Excel
                Program = "excel"
        End Select


        ' Searches all processes on the machine by ID instead of Process.GetProcessById, so a PID
        ' that no longer exists gives Nothing instead of an exception.
        Dim TaskProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses.FirstOrDefault(Function(P) P.Id = PID)

        If TaskProcess IsNot Nothing Then
            If TaskProcess.HasExited = False Then
                ' Kill can still fail if the process ends after the HasExited check or access is
                ' denied. Such errors are ignored.
                ' The PID may since have been given to another program's process, which is left alone.
                Try
                    If TaskProcess.ProcessName.ToLower.StartsWith(Program) Then TaskProcess.Kill()
                Catch ex As Exception
                End Try
            End If
            ' Releases the Process handle whether or not it was killed.
            TaskProcess.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Ends each listed process and removes its entry from both the table and the list, leaving the
    ''' list empty.
    ''' </summary>
    Public Sub PIDs_KillProcesses(ByRef PIDsList As List(Of ProcessInstance), ExternalProgram As ExternalPrograms)
        If PIDsList.Count > 0 Then
            ' The count is read once, and each pass takes item 0, because PIDs_Delete removes that
            ' item from the list. Example: with 3 entries, each of the three passes handles the
            ' item now at index 0. Indexing by i would skip entries and run past the shrinking
            ' list.
            For i = 0 To PIDsList.Count - 1
                PIDs_KillProcess(PIDsList(0).PID, ExternalProgram)
                PIDs_Delete(PIDsList(0).ID, PIDsList)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ends every process recorded for this program pair, whichever run recorded it, and clears
    ''' those rows.
    ''' </summary>
    Public Sub PIDs_KillAll(ELDANORProgram As ELDANORPrograms, ExternalProgram As ExternalPrograms)
        Dim PIDsList As List(Of ProcessInstance) = PIDs_Select(ELDANORProgram, ExternalProgram)
        PIDs_KillProcesses(PIDsList, ExternalProgram)
    End Sub


#End Region

    ''' <summary>
    ''' Force-ends all automation and spreadsheet processes, but only when a template of the two
    ''' configured student types exists and none of the other listed programs is running. The
    ''' calling program is excluded from the count, so it does not block its own cleanup.
    ''' </summary>
    Public Sub CheckForLectioTemplates(ELDANORProgram As ELDANORPrograms)
        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader
        Dim TemplatesOpen As Integer = 0

        ' Only whether such a row exists matters; the Template value itself is not read.
        SQLStr = "Select Top 1 Template from ConfigurationTable Where (GetUserLectio_ID Is Not Null) And ((TypeOfStudent = 'Lectio-student') Or (TypeOfStudent = 'Lectio-Teacher'))"

        Command = New SqlCommand(SQLStr, SQLDBConnection)
        reader = Command.ExecuteReader()

        ' Without a matching template row the method returns before any process check or kill.
        If reader.HasRows = False Then
            reader.Close()
            Exit Sub
        End If

        reader.Close()

        'GetStudents
        If CheckIfProgramIsRunning("GetStudents") = True And ELDANORProgram <> ELDANORPrograms.GetStudents Then TemplatesOpen = TemplatesOpen + 1

        'GetSkemabrikker
        If CheckIfProgramIsRunning("GetSkemabrikker") = True And ELDANORProgram <> ELDANORPrograms.GetSkemabrikker Then TemplatesOpen = TemplatesOpen + 1

        'GetGrades
        If CheckIfProgramIsRunning("GetGrades") = True And ELDANORProgram <> ELDANORPrograms.GetGrades Then TemplatesOpen = TemplatesOpen + 1

        'Lectio Upload
        If CheckIfProgramIsRunning("Lectio Upload") = True And ELDANORProgram <> ELDANORPrograms.LectioUpload Then TemplatesOpen = TemplatesOpen + 1

        'ExportUserInfoToAdminSystemsLectio
        If CheckIfProgramIsRunning("ExportUserInfoToAdminSystemsLectio") = True And ELDANORProgram <> ELDANORPrograms.ExportUserInfoToAdminSystemsLectio Then TemplatesOpen = TemplatesOpen + 1

        'PasswordSync
        If CheckIfProgramIsRunning("PasswordSync") = True And ELDANORProgram <> ELDANORPrograms.PasswordSync Then TemplatesOpen = TemplatesOpen + 1

        ' TemplatesOpen counts the other programs of this group that are running. Any count above
        ' zero leaves the shared processes alone, because those programs may still be using them.
        If TemplatesOpen = 0 Then
            ' taskkill /T /F ends the whole process tree by force for every matching image name.
            ' Window style 0 hides the console, and True waits for each command to finish.
            Shell("taskkill /IM imacros* /T /F", 0, True)
            Shell("taskkill /IM Excel* /T /F", 0, True)
        End If

    End Sub

    ''' <summary>
    ''' Deletes files in the user and machine temp folders and in two subfolders of the internet
    ''' cache. WaitForComplete decides whether each Shell call waits for its del command to finish.
    ''' </summary>
    Public Sub CleanUpTempFolders(WaitForComplete As Boolean)
        Dim SpecialFolderPath As String = ""
        Dim TempFolder As String = ""
        Dim TempFolderLM As String = ""
        Dim TempFolderIE_Content As String = ""
        Dim TempFolderIE_History As String = ""
        Dim DosCommand As String = ""

        ' The user and machine values of Temp are read separately, so both folders are cleared
        ' even when they differ.
        TempFolder = Environment.GetEnvironmentVariable("Temp", EnvironmentVariableTarget.User)
        TempFolderLM = Environment.GetEnvironmentVariable("Temp", EnvironmentVariableTarget.Machine)
        SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)

        ' An empty path is skipped. Without this check, the command would become del "\*.*" and
        ' act on the root of the current drive.
        If String.IsNullOrWhiteSpace(TempFolder) = False Then
            ' Chr(34) quotes the pattern so paths with spaces work. /s deletes matching files in
            ' subfolders too, and /q suppresses prompts; folders themselves are not removed.
            DosCommand = "cmd /c del " & Chr(34) & TempFolder & "\*.*" & Chr(34) & " /s /q"
            Shell(DosCommand, 0, WaitForComplete)
        End If

        If String.IsNullOrWhiteSpace(TempFolderLM) = False Then
            DosCommand = "cmd /c del " & Chr(34) & TempFolderLM & "\*.*" & Chr(34) & " /s /q"
            Shell(DosCommand, 0, WaitForComplete)
        End If

        If String.IsNullOrWhiteSpace(SpecialFolderPath) = False Then

            ' Both cache subfolders are built from the same InternetCache path.
            TempFolderIE_Content = "cmd /c del " & Chr(34) & SpecialFolderPath & "\Content.IE5\*.*" & Chr(34) & " /s /q"
            Shell(TempFolderIE_Content, 0, WaitForComplete)

            TempFolderIE_History = "cmd /c del " & Chr(34) & SpecialFolderPath & "\IE\*.*" & Chr(34) & " /s /q"
            Shell(TempFolderIE_History, 0, WaitForComplete)
        End If
    End Sub



#Region "Failsafe"
    ''' <summary>
    ''' Status 0 and 2 allow a run and 1 blocks it. Any other value, or an empty Failsafe table,
    ''' returns False. Only the first row is read. A program without a failsafe column may always run.
    ''' </summary>
    Public Function Failsafe_GetAllow2Run(ELDANORProgram As ELDANORPrograms) As Boolean

        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim ColumnName As String = ""
        Dim ReturnValue As Boolean = False

        ' Only GetStudents has a failsafe column; every other program keeps ColumnName empty.
        Select Case ELDANORProgram
            Case ELDANORPrograms.ExportUserInfoToAdminSystemsLectio
                'No failsafe
            Case ELDANORPrograms.GetStudents
                ColumnName = "GetStudentsAllow2Run"
        End Select
        ' A program without a failsafe column is not held back.
        If ColumnName = "" Then Return True

        ' The column name comes from the Select Case above, never from the caller.
        SQLStr = "Select " & ColumnName & " From Failsafe" & vbCrLf
        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        reader = Command.ExecuteReader()

        If reader.HasRows = True Then
            reader.Read()

            ' The column value is matched against the integers 0, 1 and 2; any other value leaves
            ' ReturnValue at False.
            Select Case reader(ColumnName)
                Case 0 'Allow
                    ReturnValue = True
                Case 1 'Don´t edit
                    ReturnValue = False
                Case 2 'First run after wip not passed
                    ReturnValue = True
            End Select
        Else
            ReturnValue = False
        End If

        reader.Close()

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Writes Status into the failsafe column of the program, for the statuses read by
    ''' Failsafe_GetAllow2Run.
    ''' </summary>
    Public Sub Failsafe_SetAllow2Run(ELDANORProgram As ELDANORPrograms, Status As Integer)

        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim ColumnName As String = ""

        Select Case ELDANORProgram
            Case ELDANORPrograms.GetStudents
                ColumnName = "GetStudentsAllow2Run"
        End Select
        ' A program without a failsafe column has nothing to set.
        If ColumnName = "" Then Exit Sub

        ' The Update has no Where clause, so every row of Failsafe gets the new status. The number
        ' is sent as a quoted literal, which SQL Server converts to the column type.
        SQLStr = "Update Failsafe Set " & ColumnName & " = '" & Status & "'" & vbCrLf
        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        Command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Appends one row to FailSafe_Log, with the program stored by its enum name.
    ''' </summary>
    Public Sub Failsafe_InsertLog(ELDANORProgram As ELDANORPrograms, ErrorText As String)

        Dim SQLStr As String = ""
        Dim Command As SqlCommand

        ' Doubling single quotes keeps the error text inside the SQL literal. For example, it's is
        ' sent as 'it''s'.
        SQLStr = "Insert Into FailSafe_Log (ELDANORProgram, ErrorText) Values ('" & ELDANORProgram.ToString & "', '" & ErrorText.Replace("'", "''") & "') " & vbCrLf
        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        Command.ExecuteNonQuery()

    End Sub

#End Region

#Region " Check4RunOnServer "

    ''' <summary>
    ''' Returns True only when this machine's name appears in the RunOnServer list of the named
    ''' service. On failure it logs a message and sets the shared SaveToSQLLog flag to False.
    ''' </summary>
    Public Function Check4RunOnServer(ServiceName As String) As Boolean
        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader
        Dim ComputerName As String = ""
        Dim FullComputerName As String = ""
        Dim FoundIt As Boolean = False
        Dim SplistString() As String

        Try
            ComputerName = Environment.MachineName
            ' Builds the fully qualified name from the computer's domain, so list entries can hold
            ' either the short name or the full name.
            FullComputerName = Environment.MachineName & "." & Domain.GetComputerDomain().Name

        Catch ex As Exception
            ' When the domain cannot be found, for example on a machine outside a domain, both
            ' names fall back to the short machine name.
            FullComputerName = Environment.MachineName
        End Try

        ' A Nothing service name is sent as "", which matches only a row whose Name is empty.
        SQLStr = "select * from Services Where (Name = @ServiceName)"
        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.Parameters.AddWithValue("@ServiceName", If(ServiceName, ""))
        reader = Command.ExecuteReader

        ' A service with no row counts the same as a service that lists other servers.
        If reader.HasRows = False Then
            reader.Close()
            Write2LogFile("No server setting found in database for this server.", "", False)
            ' SaveToSQLLog is set to False on both failure paths, before returning.
            SaveToSQLLog = False
            Return False
        End If

        reader.Read()

        ' RunOnServer holds names separated by semicolons; only the first row found for the
        ' service is used.
        SplistString = Split(reader("RunOnServer"), ";")
        reader.Close()

        ' Empty entries, such as the one after a trailing semicolon, are skipped. Example:
        ' "A;b.dom;" matches a machine named a, or a machine b in domain dom.
        For Each Server In SplistString
            If Server <> "" Then
                ' Both comparisons lower-case each side, so case does not matter.
                If ((Server.ToLower = ComputerName.ToLower)) Or (Server.ToLower = FullComputerName.ToLower) Then
                    FoundIt = True
                    Exit For
                End If
            End If

        Next

        ' FoundIt stays False when no entry matched either name.
        If FoundIt = False Then
            Write2LogFile("No server setting found in database for this server.", "", False)
            SaveToSQLLog = False
            Return False
        End If


        Return True


    End Function

#End Region

#Region "CustomSQLCommands"

    ''' <summary>
    ''' Runs the stored commands for one program and phase, ordered by Priority. A row with no XML
    ''' runs its SQLCommand text as is. A row with XML is handled by a program-specific branch.
    ''' </summary>
    Public Sub RunCustomSQLCommands(ProgramName As ELDANORPrograms, RunAfterAddonFile As Boolean)
        Dim SQLStr As String = ""
        Dim SQLCommand As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader
        Dim CustomProgramStuffXML As XmlDocument = Nothing
        Dim TempXMLNodes As XmlNodeList

        Dim Activity As String = ""
        Dim ActivityID As String = ""
        Dim ShortDescription As String = ""
        Dim Description As String = ""
        Dim DisplayName As String = ""
        Dim Action As String = ""



        ' The Boolean is concatenated as the text True or False and compared with the
        ' RunAfterAddonFile column.
        SQLStr = "Select * From CustomSQLCommands Where (ProgramName = '" & ProgramName.ToString & "') And (RunAfterAddonFile = '" & RunAfterAddonFile & "') Order By Priority" & vbCrLf
        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        reader = Command.ExecuteReader()

        Try
            ' Commands are run while this reader is still open on the same connection, which
            ' SqlClient allows only when that connection has multiple active result sets enabled.
            While reader.Read()
                CustomProgramStuffXML = Nothing
                ' SQLCommand is read before the XML branch, because the stored procedure call
                ' below receives it as an argument.
                SQLCommand = reader("SQLCommand")

                ' LoadXml throws on malformed XML; the Finally block still closes the reader.
                If reader("CustomProgramStuff") IsNot DBNull.Value Then
                    CustomProgramStuffXML = New XmlDocument()
                    CustomProgramStuffXML.LoadXml(reader("CustomProgramStuff"))
                End If


                ' An empty SQLCommand with no XML is skipped without logging.
                If CustomProgramStuffXML Is Nothing Then
                    If SQLCommand <> "" Then
                        Write2LogFile("Running custom SQL command = " & reader("Description"), "", False)
                        'Exec the SQLstatement
                        Command = New SqlCommand(SQLCommand, SQLDBConnection)
                        ' Command now holds the custom statement. The outer query has already been
                        ' run and its reader is still in use, so replacing Command does not affect
                        ' the loop.
                        Command.CommandType = CommandType.Text
                        Command.CommandTimeout = CommandTimeOut
                        Command.ExecuteNonQuery()
                    End If
                Else

                    ' Rows for other programs that carry XML are read and then ignored.
                    Select Case reader("ProgramName")
                        Case ELDANORPrograms.AddUsers2FronterGroups.ToString

                            ' The whole branch runs only when an AddUser2Group element exists
                            ' anywhere in the document.
                            TempXMLNodes = CustomProgramStuffXML.GetElementsByTagName("AddUser2Group")

                            If TempXMLNodes.Count > 0 Then
                                Write2LogFile("Running custom add users to group command = " & reader("Description"), "", False)

                                Activity = ""
                                ActivityID = ""
                                ShortDescription = ""
                                Description = ""
                                DisplayName = ""
                                ' Each row starts from empty values and the Add action, so values
                                ' from an earlier row are not carried over.
                                Action = "Add"

                                ' GetElementsByTagName searches the whole document and the first match
                                ' wins. Names match exactly, so "Description" does not pick up
                                ' ShortDescription. InnerXml keeps markup escaped, e.g. a&b in the
                                ' document arrives as a&amp;b. Missing elements stay empty and Action
                                ' defaults to Add.
                                TempXMLNodes = CustomProgramStuffXML.GetElementsByTagName("Activity")
                                If TempXMLNodes.Count > 0 Then
                                    Activity = TempXMLNodes.Item(0).InnerXml
                                End If

                                TempXMLNodes = CustomProgramStuffXML.GetElementsByTagName("ActivityID")
                                If TempXMLNodes.Count > 0 Then
                                    ActivityID = TempXMLNodes.Item(0).InnerXml
                                End If

                                TempXMLNodes = CustomProgramStuffXML.GetElementsByTagName("ShortDescription")
                                If TempXMLNodes.Count > 0 Then
                                    ShortDescription = TempXMLNodes.Item(0).InnerXml
                                End If

                                TempXMLNodes = CustomProgramStuffXML.GetElementsByTagName("Description")
                                If TempXMLNodes.Count > 0 Then
                                    Description = TempXMLNodes.Item(0).InnerXml
                                End If

                                TempXMLNodes = CustomProgramStuffXML.GetElementsByTagName("DisplayName")
                                If TempXMLNodes.Count > 0 Then
                                    DisplayName = TempXMLNodes.Item(0).InnerXml
                                End If

                                TempXMLNodes = CustomProgramStuffXML.GetElementsByTagName("Action")
                                If TempXMLNodes.Count > 0 Then
                                    Action = TempXMLNodes.Item(0).InnerXml
                                End If
                                ' Every value has its single quotes doubled before it goes into a
                                ' quoted argument. The procedure gets seven arguments in this
                                ' order, with the row's own SQLCommand text in sixth place.
                                SQLCommand = "Exec [SP_AddUser2Group] '" & Activity.Replace("'", "''") & "', '" & ActivityID.Replace("'", "''") & "', '" & ShortDescription.Replace("'", "''") & "', '" & Description.Replace("'", "''") & "', '" & DisplayName.Replace("'", "''") & "', '" & SQLCommand.Replace("'", "''") & "', '" & Action.Replace("'", "''") & "'"
                                Command = New SqlCommand(SQLCommand, SQLDBConnection)
                                Command.CommandType = CommandType.Text
                                Command.CommandTimeout = CommandTimeOut
                                Command.ExecuteNonQuery()
                            End If

                    End Select

                End If

            End While
        Finally
            ' Also closed when a command or the XML fails, so the shared connection stays usable.
            reader.Close()
        End Try

    End Sub

#End Region

#Region "GetTemplates"

    ''' <summary>
    ''' Runs the caller's query and returns, as strings, the values of one column chosen by program.
    ''' The query must return that column for the program passed in.
    ''' </summary>
    Public Function GetTemplates(SQLStr As String, ELDANORPrograms As ELDANORPrograms) As List(Of String)
        Dim Command As SqlCommand
        Dim reader As SqlDataReader
        Dim Templates As New List(Of String)
        Dim ColumnName As String = ""

        ' Each program stores its template key in a different column.
        Select Case ELDANORPrograms
            Case ELDANORPrograms.GetStudents
                ColumnName = "Template"
            Case ELDANORPrograms.GetSkemabrikker
                ColumnName = "SkemaBrikkerAdminServers_ID"
            Case ELDANORPrograms.GetGrades
                ColumnName = "ID"
            Case ELDANORPrograms.ExportUserInfoToAdminSystems
                ColumnName = "ExamsAdminServers_ID"
        End Select


        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        reader = Command.ExecuteReader()
        While reader.Read()
            ' Each value is converted to String as it is added; rows keep the query's order.
            Templates.Add(reader(ColumnName))
        End While
        reader.Close()

        Return Templates

    End Function

#End Region

#Region "SkemaBrikkerNewEntries"


    ''' <summary>
    ''' Returns True when SkemaBrikkerNewEntries exists and holds at least one marker row whose
    ''' SkemaBegivenhed_ID is 'CheckRecord = FinalSuccess'.
    ''' </summary>
    Public Function DoesAnyTimeTableBlocksExist() As Boolean
        Dim SQLStr As String = ""
        Dim Command As SqlCommand
        Dim reader As SqlDataReader = Nothing

        ' Checking the table first avoids a query error when the table has not been created.
        If DoesTableExist("SkemaBrikkerNewEntries") = False Then Return False

        ' Only whether rows exist is used; the selected value is not read.
        SQLStr = "Select Distinct SkemaBegivenhed_ID From SkemaBrikkerNewEntries Where (SkemaBegivenhed_ID = 'CheckRecord = FinalSuccess')"


        Command = New SqlCommand(SQLStr, SQLDBConnection)
        Command.CommandTimeout = CommandTimeOut
        reader = Command.ExecuteReader()

        If reader.HasRows = False Then
            reader.Close()
            Return False
        End If

        reader.Close()

        Return True

    End Function

#End Region

#End Region

#Region "Powershell's"
    ''' <summary>
    ''' Builds PowerShell script text that opens a remote session at the given server and imports
    ''' its commands. The script exits when no session is created.
    ''' </summary>
    Public Function BuildSkypeConnectionString(UserName As String, Password As String, Domain As String, URL As String) As String
        Dim PS_ConnectionCred As String = " -Credential $ConnectionCred"
        Dim SB As New StringBuilder

        If Domain <> "" Then Domain = Domain & "\"

        ' Single quotes are doubled, because that is how PowerShell escapes a quote inside a
        ' single-quoted string. A Nothing password becomes "".
        If UserName <> "" Then
            SB.Append(vbCrLf & "$password = ConvertTo-SecureString -String '" & If(Password, "").Replace("'", "''") & "' -AsPlainText -Force" & vbCrLf &
                      "$ConnectionCred = New-Object -typename System.Management.Automation.PSCredential -argumentlist '" & (Domain & UserName).Replace("'", "''") & "', $Password" & vbCrLf)
        Else
            ' Without a user name the script builds no credential and omits -Credential, so
            ' New-PSSession runs as the current identity.
            PS_ConnectionCred = ""
        End If

        If URL.ToLower.StartsWith("http://") = False And URL.ToLower.StartsWith("https://") = False Then URL = "Http://" & URL
        If URL.EndsWith("/") = False Then URL = URL & "/"

        ' Session creation is checked before the execution policy and the import, so a failed
        ' connection stops the script instead of importing from a null session.
        SB.Append(vbCrLf &
                  "$Session = New-PSSession -ConnectionUri " & URL & "ocspowershell -AllowRedirection" & PS_ConnectionCred & vbCrLf &
                  "If ($Session -eq $null){exit}" & vbCrLf &
                  "set-ExecutionPolicy remotesigned -Force" & vbCrLf &
                  "Import-PSSession $Session -AllowClobber -DisableNameChecking" & vbCrLf)


        Return SB.ToString

    End Function

    ''' <summary>
    ''' Removes hyphens, single quotes, dots, spaces and double quotes, so an object name can be
    ''' appended to $Success_ as a variable name. Example: "Ann-Marie O'Neil" becomes
    ''' "AnnMarieONeil".
    ''' </summary>
    Public Function GenerateExchangeSuccessString(ObjectName As String) As String
        ObjectName = ObjectName.Replace("-", "")
        ObjectName = ObjectName.Replace("'", "")
        ObjectName = ObjectName.Replace(".", "")
        ObjectName = ObjectName.Replace(" ", "")
        ObjectName = ObjectName.Replace(Chr(34), "")
        Return ObjectName
    End Function

    ''' <summary>
    ''' Wraps one PowerShell command so that any error it adds is raised as an exception and
    ''' reported with the object name, without stopping the script. When SetSuccess is True, the
    ''' wrapper also sets a per-object flag, $Success_&lt;name&gt;, that the script can test later.
    ''' </summary>
    Public Function MakeEchangeCommandString(Command As String, ObjectName As String, SetSuccess As Boolean) As String
        Dim ObjectNameReplaced As String = ObjectName
        ' Double quotes are stripped because the name is placed inside the double-quoted
        ' Write-Error message.
        ObjectNameReplaced = ObjectNameReplaced.Replace(Chr(34), "")

        ' $error.count is saved before the command and compared after it, so non-terminating
        ' errors are also thrown into Catch. The flag is set to 'True' before the Try and to
        ' 'False' in Catch. Both use the same GenerateExchangeSuccessString result, so "a.b" sets
        ' and resets $Success_ab.
        Dim ReturnValue As String = vbCrLf &
                                    If(SetSuccess = True, "$Success_" & GenerateExchangeSuccessString(ObjectName) & " = 'True'", "") &
                                    vbCrLf &
                                    "Try" & vbCrLf &
                                    "{" & vbCrLf &
                                    vbTab & "$ErrorCount = $error.count" & vbCrLf &
                                    "    " & Command & vbCrLf &
                                    vbTab & "If ($ErrorCount -lt $error.count)" & vbCrLf &
                                    vbTab & "{" & vbCrLf &
                                    vbTab & vbTab & "throw $error[0].Exception" & vbCrLf &
                                    vbTab & "}" & vbCrLf &
                                    vbCrLf &
                                    "}" & vbCrLf &
                                    "Catch" & vbCrLf &
                                    "{" & vbCrLf &
                                    "    Write-Error -Message " & Chr(34) & "Objectname = " & ObjectNameReplaced & " - $_" & Chr(34) & " -ErrorAction Continue" & vbCrLf &
                                    "    " & If(SetSuccess = True, "$Success_" & GenerateExchangeSuccessString(ObjectName) & " = 'False'", "") & vbCrLf &
                                    "}" & vbCrLf

        Return ReturnValue

    End Function

#End Region

End Class

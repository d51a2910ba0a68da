' Provides the shared setup and teardown for a program that works against one SQL Server database.
' This covers connection settings read from an ini file, a per-run text log, Windows event-log
' reporting and a job-log row written at exit. InitNew opens the log, reads UserManagement.ini,
' opens the shared SQLDBConnection and can run Update.exe when the stored schema version is older
' than DatabaseVersion. During the run, Write2LogFile gathers error text; CloseProgram closes the
' log file, reads it back into a JobLogs row together with that error text, and then closes the
' connection. Failures in setup and SQL helpers reach the caller, while failures in logging go
' only to the event log.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

Partial Public Class UserManagement
    ''' <summary>
    ''' Decides which checks InitNew makes: only this default value requires a server and database
    ''' name before connecting, runs the version-driven update and loads the SMS country settings.
    ''' </summary>
    Public Product As ELDANOR.Common.Product = ELDANOR.Common.Product.ELDANOR
    ''' <summary>
    ''' Minimum schema version, compared part by part with System.Version against
    ''' Table_DatabaseInformation, so it must stay in a form System.Version can parse, such as two
    ''' to four dot-separated numbers.
    ''' </summary>
    Public DatabaseVersion As String = "19.3.5"
    Public CountryCode As String = "45"
    Public LocalNumberLength As Integer = 8
    Public MaxSQLStrSize As Integer = 270000000
    Public MaxSQLRows As Integer = 15000
    Public FetchRowCount As Integer = 5000

    Public MaxSMSLength As Integer = 800

    Public SkemaBegivenhed_IDMaxLength As Integer = 300
    Public SkemaBegivenhed_ActivitiesMaxLength As Integer = 100
    Public SkemaBegivenhed_CoursesMaxLength As Integer = 100

    Public Grades_IDMaxLength As Integer = 300

    ''' <summary>
    ''' Its Source is set in the constructor, and every catch block here reports through it, so
    ''' errors still surface when the log file cannot be opened.
    ''' </summary>
    Public objEventLog As New EventLog
    ''' <summary>
    ''' Set when the instance is created, not when InitNew runs; WriteToJobLogs uses it as RunStart
    ''' and to compute ElapsedSeconds.
    ''' </summary>
    Public ProgramStartTime As Date = Now
    ''' <summary>
    ''' Together with UseLogFile, gates both the JobLogs insert and the cleanup of old rows at
    ''' CloseProgram.
    ''' </summary>
    Public SaveToSQLLog As Boolean = True
    Private Const MaximumRetries As Integer = 5
    Private Const SleepTime As Integer = 30
    ''' <summary>
    ''' Seconds, placed directly into the connection string by Connect2SQLServerNoErrorHandling.
    ''' </summary>
    Public ConnectionTimeOut As Integer = 15
    ''' <summary>
    ''' 30 * 60 = 1800 seconds, applied to batch, cleanup, job-log and row-check commands; the
    ''' version query and the column lookup keep the provider default.
    ''' </summary>
    Public CommandTimeOut As Integer = 30 * 60
    ''' <summary>
    ''' Turned off for web hosts in InitNew and when CreateLogFile fails; while it is off,
    ''' Write2LogFile still gathers error text but writes no file, and CloseProgram writes no
    ''' JobLogs row.
    ''' </summary>
    Public UseLogFile As Boolean = True
    ''' <summary>
    ''' Set to 1 by Write2LogFile whenever error text is recorded; nothing here resets it.
    ''' </summary>
    Private ErrorRunningProgram As Integer = 0
    ''' <summary>
    ''' Always ends with a backslash; after InitNew replaces it with Path2Files, the log, the ini
    ''' file and Update.exe are all looked up there.
    ''' </summary>
    Public Path As String = Application.StartupPath & "\"
    ''' <summary>
    ''' Executable name without folder or extension: for C:\App\Tool.exe with startup path C:\App,
    ''' Mid starts at 7 + 1 = 8, ".exe" is found at 12, and the length is 12 - 6 - 2 = 4, giving
    ''' "Tool".
    ''' </summary>
    Public ScriptName As String = Mid(Application.ExecutablePath, Len(Application.StartupPath & "\") + 1, InStr(LCase(Application.ExecutablePath), ".exe") - Len(Application.StartupPath) - 2) 'To set scriptname when running in design mode - VS
    ''' <summary>
    ''' Open from CreateLogFile until CloseLogFile and Nothing otherwise; while it is Nothing,
    ''' Write2LogFile skips writing.
    ''' </summary>
    Private LogFile As System.IO.StreamWriter

    ''' <summary>
    ''' Gathers one line per entry logged with SetError, in the form header, three tabs, text; if it
    ''' is non-empty at exit, the JobLogs row is marked as having errors.
    ''' </summary>
    Public GlobalProgramErrorMailBody As String = ""

    ''' <summary>
    ''' These four fields are filled by UserManagementINIFile; an empty user makes the connection
    ''' use Windows authentication instead of a user name and password.
    ''' </summary>
    Public StudentsServer As String = ""
    Public StudentsServerDataBaseName As String = ""
    Public StudentsServerUser As String = ""
    Public StudentsServerPassword As String = ""
    Public INIfileVersion As String = "0"
    ''' <summary>
    ''' Shared connection opened by InitNew; most helpers here run their commands on it and expect
    ''' it to be open.
    ''' </summary>
    Public SQLDBConnection As SqlClient.SqlConnection

    ''' <summary>
    ''' Gathers server info messages between SQLDBConnection_Add_InfoHandler, which clears it, and a
    ''' later read through SQLDBConnection_InfoHandler_Message.
    ''' </summary>
    Private SQLDBConnection_Messages As New StringBuilder

#Region "NoError Function"
    ''' <summary>
    ''' Added after GlobalProgramErrorMailBody in the OccuredErrors column, and alone it is enough
    ''' to mark the job-log row as having errors.
    ''' </summary>
    Public HasErrorStr As String = ""
#End Region

#Region "Modules"
    Public UserAgent As String = "Mozilla/5.0 (Windows NT 6.3; WOW64; Trident/7.0; rv:11.0)"
    Public sPicHash As String = "PICTURE_HASH_PLACEHOLDER"

    Public NotAllowedURLChars As String = "%[:;<>æøåÆØÅ/]%"

    Public EnCryptedKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    Public PageBreakStr As String = "<div class=""pagebreak"" ></div>"

    ''' <summary>
    ''' Correlated subqueries on ConfigurationTable.ActivitySettings_ID; IsNull turns a missing
    ''' setting into 0 days.
    ''' </summary>
    Public ActivitiesCreateBeforeStartStr As String = "IsNull((Select ActivitiesCreateBeforeStart From ActivitySettings Where (ConfigurationTable.ActivitySettings_ID = ActivitySettings.ID)), 0)"
    Public ActivitiesKeepAliveAfterEndStr As String = "IsNull((Select ActivitiesKeepAliveAfterEnd From ActivitySettings Where (ConfigurationTable.ActivitySettings_ID = ActivitySettings.ID)), 0)"
    ''' <summary>
    ''' WHERE fragment starting with And, tested against today's date at midnight. The start date
    ''' may be at most create-before days ahead, and a null start counts as year 3000, so it fails.
    ''' The end date must match the activity end or be today or later, and it must be null or no
    ''' more than keep-alive days in the past. Example: keep-alive 7 with an end 10 days ago is
    ''' excluded.
    ''' </summary>
    Public UsersOnActivityStr As String = "
And (Convert(Datetime2, IsNull(StartDato, '01-01-3000'), 105) <= DateAdd(Day, " & ActivitiesCreateBeforeStartStr & ", " & "Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)))
AND ((IsNull(SlutDato,'') = IsNull(Aktiviteter_SlutDato,'')) OR (Convert(Datetime2, SlutDato, 105) >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) 
And ((SlutDato Is Null) Or (Convert(Datetime2, SlutDato, 105) >= DateAdd(Day, -" & ActivitiesKeepAliveAfterEndStr & ", " & "Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)))) 
"

    <Obsolete("Use LMSIncludeStudentFieldsNew")>
    Public LMSIncludeStudentFields As String = "
PrimaryTemplate, Template, PrimaryTemplateNumber, TemplateNumber
, Aktivitet, ActivityDisplayName, Kort_Betegnelse, ActivityDescription, Aktivitet_LMS, Activity_LMS_AllowRoll
, SlutDato, Aktiviteter_StartDato, Aktiviteter_SlutDato
, Skolefag, Skolefag_Betegnelse, Skolefag_Kort_Betegnelse, CourseLevel, SkoleFag_LMS, Course_LMS_AllowRoll
"

    Public StudentPicturePathsArr As New List(Of PictureLibrary)
    Public EmployeePicturePathsArr As New List(Of PictureLibrary)

#End Region

    ''' <summary>
    ''' The four character sets leave out some letters and digits, such as l, I, O, 0 and 1.
    ''' </summary>
    Private Shared PASSWORD_CHARS_LCASE As String = "abcdefgijkmnopqrstwxyz"
    Private Shared PASSWORD_CHARS_UCASE As String = "ABCDEFGHJKLMNPQRSTWXYZ"
    Private Shared PASSWORD_CHARS_NUMERIC As String = "23456789"
    Private Shared PASSWORD_CHARS_SPECIAL As String = "*$-+?_&=!%{}/"

    Public Sub New()

        ' Web hosts get a fixed event source and skip the existence check and creation; other
        ' programs register "ELDANOR " plus their script name.
        If InStr(LCase(ScriptName), "webdev.webserver") <> 0 Or InStr(LCase(ScriptName), "w3wp") <> 0 Or InStr(LCase(ScriptName), "iisexpress") <> 0 Then
            objEventLog.Source = "ELDANOR UserManagement"
        Else
            ' Registers a source named after the executable in the Application log, so each
            ' program's entries can be told apart.
            If System.Diagnostics.EventLog.SourceExists("ELDANOR " + ScriptName) = False Then
                System.Diagnostics.EventLog.CreateEventSource("ELDANOR " + ScriptName, "Application")
            End If
            objEventLog.Source = "ELDANOR " + ScriptName
        End If
    End Sub

    Public Sub InitNew(Optional ByVal CheckIfDatabaseVersionIsUpToDate As Boolean = True, Optional ByVal Path2Files As String = "")
        ' Returns early only when the shared connection is already open for ELDANOR or
        ' ELDANORCloud. Any other Product value re-runs the whole setup on every call.
        If Product = ELDANOR.Common.Product.ELDANOR Then
            If SQLDBConnection IsNot Nothing Then
                If SQLDBConnection.State = ConnectionState.Open Then
                    Exit Sub
                End If
            End If
        End If
        If Product = ELDANOR.Common.Product.ELDANORCloud Then
            If SQLDBConnection IsNot Nothing Then
                If SQLDBConnection.State = ConnectionState.Open Then
                    Exit Sub
                End If
            End If
        End If
        ' A folder given without a trailing backslash gets one, for example "C:\Data" becomes
        ' "C:\Data\", so that file names can be appended directly.
        If Path2Files <> "" Then
            If Mid(Path2Files, Len(Path2Files), 1) <> "\" Then
                Path2Files = Path2Files & "\"
            End If
            Path = Path2Files
        End If
        If InStr(LCase(ScriptName), "webdev.webserver") <> 0 Or InStr(LCase(ScriptName), "w3wp") <> 0 Or InStr(LCase(ScriptName), "iisexpress") <> 0 Then
            UseLogFile = False
        End If

        ' The log file must exist before the first Write2LogFile call; otherwise that line is
        ' dropped.
        CreateLogFile()
        Write2LogFile("Program Starting", "", False)

        ' Must run before connecting, because it fills the server, database and credential fields
        ' the connection string is built from.
        UserManagementINIFile()
        If (Product = ELDANOR.Common.Product.ELDANOR) Then
            ' For other products an empty server or database name still fails, but later, inside
            ' Connect2SQLServerNoErrorHandling.
            If StudentsServer = "" Or StudentsServerDataBaseName = "" Then
                Throw New Exception("No SQL Server Or databasename specified")
            End If
        End If
        ' Replaces the shared connection; a connection left from an earlier call that is no longer
        ' open is not closed here.
        SQLDBConnection = Connect2SQLServerNoErrorHandling()
        If CheckIfDatabaseVersionIsUpToDate Then
            Check4DatabaseInformationTableNoErrorHandling()
        End If

        If Product = ELDANOR.Common.Product.ELDANOR Then
            GetSMSServerCountryCodeSettingsNoErrorHandling()
        End If
    End Sub


    ''' <summary>
    ''' Each call adds another subscription, so pair it with one Remove call, or every message will
    ''' be stored more than once.
    ''' </summary>
    Public Sub SQLDBConnection_Add_InfoHandler()
        SQLDBConnection_Messages.Clear()
        AddHandler SQLDBConnection.InfoMessage, AddressOf SQLDBConnection_InfoMessage
    End Sub

    Public Sub SQLDBConnection_Remove_InfoHandler()
        RemoveHandler SQLDBConnection.InfoMessage, AddressOf SQLDBConnection_InfoMessage
    End Sub

    ''' <summary>
    ''' One line per info message received since the handler was added.
    ''' </summary>
    Public Function SQLDBConnection_InfoHandler_Message() As String
        Return SQLDBConnection_Messages.ToString
    End Function

    Private Sub SQLDBConnection_InfoMessage(sender As Object, e As SqlInfoMessageEventArgs)
        SQLDBConnection_Messages.AppendLine(e.Message)
    End Sub

    Public Sub Check4DatabaseInformationTableNoErrorHandling()
        Dim Str As String = ""
        Dim Version As String = ""

        If DoesTableExist("Table_DatabaseInformation") = False Then
            ' The third Shell argument waits for the updater to exit, so the table is expected to
            ' exist when the query below runs.
            Shell("""" & Path & "Update.exe", vbNormalFocus, True)
        End If
        Str = "Select DatabaseVersion From Table_DatabaseInformation"
        Dim dbCommand As New SqlClient.SqlCommand(Str, SQLDBConnection)
        Dim RecReader As SqlClient.SqlDataReader = dbCommand.ExecuteReader
        ' Only the first row is read. An empty table or a NULL version leaves Version empty.
        If RecReader.Read() Then Version = RecReader("DatabaseVersion").ToString
        RecReader.Close()

        If Version = "" Or Version Is DBNull.Value Then
            Throw New Exception("DatabaseVersion exists but Is Not valid")
        End If

        If Product = ELDANOR.Common.Product.ELDANOR Then
            ' Compares versions part by part, so "19.3.4" and "19.2.12" are below "19.3.5" and start
            ' the updater. Only the ELDANOR product triggers an update here.
            If New System.Version(Version) < New System.Version(DatabaseVersion) Then
                Shell("""" & Path & "Update.exe", vbNormalFocus, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing the log file first releases and completes it, so that WriteToJobLogs can read the
    ''' whole run's log; the connection is closed only after the job-log row is written.
    ''' </summary>
    Public Sub CloseProgram()
        CloseLogFile()

        JobLogs()

        If Not (SQLDBConnection Is Nothing) Then
            If SQLDBConnection.State = ConnectionState.Open Then
                SQLDBConnection.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Insert runs before cleanup, and both need the shared connection to still be open.
    ''' </summary>
    Private Sub JobLogs()
        If SaveToSQLLog = True And UseLogFile = True Then
            If SQLDBConnection IsNot Nothing Then
                If SQLDBConnection.State = ConnectionState.Open Then
                    WriteToJobLogs()
                    CleanUpJobLogs()
                End If
            End If
        End If
    End Sub

    Private Sub CleanUpJobLogs()
        Dim Str As String = ""

        Try
            ' DateDiff counts day boundaries, so a row from 23:59 yesterday is already 1 day old;
            ' rows older than DaysBack are deleted.
            Str = "Delete JobLogs Where (DateDiff(dd, RunDate, GetDate()) > (Select DaysBack From JobLogsSettings))" & vbNewLine
            Dim cmd As New SqlCommand(Str, SQLDBConnection)
            cmd.CommandTimeout = CommandTimeOut
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod.Name & ") " & ScriptName & " Error" & vbNewLine & ex.Message & If(ex.InnerException IsNot Nothing, If(ex.InnerException.Message <> ex.Message, vbNewLine & "InnerException = " & ex.InnerException.Message, ""), ""), EventLogEntryType.Error)
        End Try
    End Sub

    Private Sub WriteToJobLogs()
        Dim Str As String = ""
        Dim Error_Occured As Boolean = False
        Dim Cur_Date As Date = Now
        Dim Dif_Time As TimeSpan = Cur_Date.Subtract(ProgramStartTime)
        Dim Log As String = ""
        Dim ErrorStr As Object = DBNull.Value

        Try
            ' If the log cannot be read, no row is written at all; the failure goes only to the
            ' event log.
            Dim objDSR As New IO.StreamReader(Path & ScriptName & ".Log", System.Text.Encoding.Default)
            Log = objDSR.ReadToEnd
            objDSR.Close()
        Catch ex As Exception
            objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod.Name & ") " & ScriptName & " Error" & vbNewLine & ex.Message & If(ex.InnerException IsNot Nothing, If(ex.InnerException.Message <> ex.Message, vbNewLine & "InnerException = " & ex.InnerException.Message, ""), ""), EventLogEntryType.Error)
            Exit Sub
        End Try

        Try
            ' Either error source alone marks the run as failed; when both are set, HasErrorStr is
            ' appended on a new line.
            If GlobalProgramErrorMailBody <> "" Or HasErrorStr <> "" Then
                Error_Occured = True
                ErrorStr = GlobalProgramErrorMailBody & If(HasErrorStr <> "", vbNewLine & HasErrorStr, "")
            End If
            Str = vbNewLine & "Insert Into JobLogs (ProgramName, RunDate, RunStart, RunEnd, ElapsedSeconds, Log, HasErrors, OccuredErrors) Values " & vbNewLine _
                              & "(@ProgramName, GetDate(), @RunStart, @RunEnd, @ElapsedSeconds, @Log, @HasErrors, @OccuredErrors) " & vbNewLine
            Dim cmd As New SqlCommand(Str, SQLDBConnection)
            cmd.Parameters.AddWithValue("@ProgramName", ScriptName)
            cmd.Parameters.AddWithValue("@RunStart", ConvertDateToSQLDefaultString(ProgramStartTime))
            cmd.Parameters.AddWithValue("@RunEnd", ConvertDateToSQLDefaultString(Cur_Date))
            ' Rounded up to whole seconds, so 12.1 seconds is stored as "13".
            cmd.Parameters.AddWithValue("@ElapsedSeconds", CStr(Math.Ceiling(Dif_Time.TotalSeconds)))
            cmd.Parameters.AddWithValue("@Log", Log)
            ' CStr of a Boolean gives "True" or "False".
            cmd.Parameters.AddWithValue("@HasErrors", CStr(Error_Occured))
            ' Stays DBNull when no error text was gathered, so the column is NULL for clean runs.
            cmd.Parameters.AddWithValue("@OccuredErrors", ErrorStr)
            cmd.CommandTimeout = CommandTimeOut
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod.Name & ") " & ScriptName & " Error" & vbNewLine & ex.Message & If(ex.InnerException IsNot Nothing, If(ex.InnerException.Message <> ex.Message, vbNewLine & "InnerException = " & ex.InnerException.Message, ""), ""), EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Expects SQLDBConnection to have been set by InitNew; unlike CloseProgram, it does not check
    ''' for Nothing.
    ''' </summary>
    Public Sub CloseSQLConnections()
        If SQLDBConnection.State = ConnectionState.Open Then
            SQLDBConnection.Close()
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the previous run's file, because append is False; on failure, file logging is
    ''' turned off for the rest of the run.
    ''' </summary>
    Public Sub CreateLogFile()
        If UseLogFile = False Then
            Exit Sub
        End If
        Try
            LogFile = New System.IO.StreamWriter(Path & ScriptName & ".Log", False, System.Text.Encoding.Default)
        Catch ex As Exception
            UseLogFile = False
            objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod.Name & ") " & ScriptName & " Error" & vbNewLine & ex.Message & If(ex.InnerException IsNot Nothing, If(ex.InnerException.Message <> ex.Message, vbNewLine & "InnerException = " & ex.InnerException.Message, ""), ""), EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Entry format is the current time, " - ", the header, then three tabs and the text, for
    ''' example "… - Import\t\t\tRow 5 skipped". An empty Str writes the header line only and
    ''' records no error. Each entry is flushed, so the file stays complete if the program stops
    ''' abruptly.
    ''' </summary>
    Public Sub Write2LogFile(ByVal StrHeader As String, ByVal Str As String, Optional ByVal SetError As Boolean = False)
        Try
            If UseLogFile = False Then
                ' Error text is still gathered with file logging off, which lets web hosts report
                ' errors.
                If SetError And Str <> "" Then
                    GlobalProgramErrorMailBody = GlobalProgramErrorMailBody & StrHeader & vbTab & vbTab & vbTab & Str & vbNewLine
                    ErrorRunningProgram = 1
                End If
                Exit Sub
            End If
            If LogFile Is Nothing Then
                Exit Sub
            End If
            LogFile.Write(Now() & " - " & StrHeader)
            If Str <> "" Then
                If StrHeader <> "" Then
                    LogFile.Write(vbTab & vbTab & vbTab)
                End If
                LogFile.WriteLine(Str)

                If SetError Then
                    GlobalProgramErrorMailBody = GlobalProgramErrorMailBody & StrHeader & vbTab & vbTab & vbTab & Str & vbNewLine
                    ErrorRunningProgram = 1
                End If
            Else
                LogFile.WriteLine()
            End If
            LogFile.Flush()
        Catch ex As Exception
            objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod.Name & ") " & ScriptName & " Error" & vbNewLine & ex.Message & If(ex.InnerException IsNot Nothing, If(ex.InnerException.Message <> ex.Message, vbNewLine & "InnerException = " & ex.InnerException.Message, ""), ""), EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub CloseLogFile()
        If UseLogFile = False Then
            Exit Sub
        End If
        If LogFile Is Nothing Then
            Exit Sub
        End If
        ' Written before the close, while LogFile is still set, so the finishing line lands in the
        ' file.
        Write2LogFile("Program Finished Running", "", False)
        Try
            LogFile.Close()
            LogFile.Dispose()
            LogFile = Nothing
        Catch ex As Exception
            objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod.Name & ") " & ScriptName & " Error" & vbNewLine & ex.Message & If(ex.InnerException IsNot Nothing, If(ex.InnerException.Message <> ex.Message, vbNewLine & "InnerException = " & ex.InnerException.Message, ""), ""), EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Splits each line at its first "=" and trims both sides, so "SQLServer = srv1" sets
    ''' StudentsServer to "srv1". Keys are case-insensitive, unknown keys and lines without "=" are
    ''' ignored, and a later duplicate key wins. A missing file raises an exception from
    ''' StreamReader.
    ''' </summary>
    Public Sub UserManagementINIFile()
        Dim strRead As String
        Dim StrVariable As String
        Dim StrValue As String
        Dim idbConnection As New StringBuilder
        Dim strINIInfo As New StringBuilder

        INIfileVersion = "0" 'Then there is no version in the file

        Dim objDSR As New IO.StreamReader(Path & "UserManagement.ini", System.Text.Encoding.Default)
        strRead = objDSR.ReadLine

        Do While strRead IsNot Nothing

            If strRead <> "" Then
                If strRead.Contains("=") Then

                    StrVariable = Trim(Mid(strRead, 1, InStr(strRead, "=") - 1))
                    StrValue = Trim(Mid(strRead, InStr(strRead, "=") + 1, Len(strRead) - InStr(strRead, "=")))
                    Select Case LCase(StrVariable)
                        Case "sqlserver"
                            StudentsServer = StrValue
                        Case "databasename"
                            StudentsServerDataBaseName = StrValue
                        Case "sqluser"
                            StudentsServerUser = StrValue
                        Case "sqlpassword"
                            StudentsServerPassword = StrValue
                        Case "version"
                            INIfileVersion = StrValue
                    End Select
                End If
            End If
            strRead = objDSR.ReadLine
            StrVariable = ""
        Loop
        objDSR.Close()
        ' Version 0 means the values were stored as plain text: the file is rewritten in the
        ' version 1 format, while the values already read stay plain text in memory for this run.
        ' Version 1 credentials are decrypted. Any other version uses the values as read.
        Select Case INIfileVersion
            Case "0"
                WriteIniFile(StudentsServer, StudentsServerDataBaseName, StudentsServerUser, StudentsServerPassword)
            Case "1"
                StudentsServerUser = DeCryptPasswordFromDBString(StudentsServerUser)
                StudentsServerPassword = DeCryptPasswordFromDBString(StudentsServerPassword)
        End Select
    End Sub

    ''' <summary>
    ''' Replaces the whole file; the user name and password each pass through CryptVBS with
    ''' EnCryptedKey and then EnCryptPasswordToDBString, and on the next read they are passed to
    ''' DeCryptPasswordFromDBString.
    ''' </summary>
    Public Sub WriteIniFile(ByVal Servername As String, ByVal Database As String, ByVal UserName As String, ByVal Password As String)
        UserName = EnCryptPasswordToDBString(CryptVBS(UserName, EnCryptedKey))
        Password = EnCryptPasswordToDBString(CryptVBS(Password, EnCryptedKey))

        Dim objWriter As New IO.StreamWriter(Path & "UserManagement.ini", False, System.Text.Encoding.Default)
        objWriter.WriteLine("SQLServer = " & Servername)
        objWriter.WriteLine("DatabaseName = " & Database)
        objWriter.WriteLine("SQLUser = " & UserName)
        objWriter.WriteLine("SQLPassword = " & Password)
        objWriter.WriteLine("Version = 1")
        objWriter.Close()
    End Sub

    ''' <summary>
    ''' Returns a new open connection on every call, and the caller must close it. For example,
    ''' server srv1, database School and no user give "Data
    ''' Source=tcp:srv1;Database=School;Connection
    ''' Timeout=15;MultipleActiveResultSets=True;Application Name="Tool";Trusted_Connection=Yes".
    ''' </summary>
    Public Function Connect2SQLServerNoErrorHandling(Optional ByVal CallerName As String = "") As SqlClient.SqlConnection

        Dim SQLConnect As New SqlClient.SqlConnection
        Dim ConnectStr As String = ""

        If StudentsServer = "" Then
            Throw New Exception("SQL Server not specified")
        End If
        If StudentsServerDataBaseName = "" Then
            Throw New Exception("Databasename not specified")
        End If
        ' The tcp: prefix selects TCP/IP. Multiple active result sets let several readers stay open on
        ' the shared connection. The application name identifies the caller's session on the
        ' server.
        ConnectStr = "Data Source=tcp:" & StudentsServer & ";Database=" & StudentsServerDataBaseName & ";Connection Timeout=" & ConnectionTimeOut & ";MultipleActiveResultSets=True;Application Name=""" & If(CallerName = "", ScriptName, CallerName) & """"
        ' With a user name set, SQL Server authentication is used; otherwise Windows integrated
        ' authentication is used.
        If StudentsServerUser <> "" Then
            ConnectStr = ConnectStr & ";UID=" & StudentsServerUser & ";PWD=" & StudentsServerPassword
        Else
            ConnectStr = ConnectStr & ";Trusted_Connection=Yes"
        End If
        SQLConnect.ConnectionString = ConnectStr
        SQLConnect.Open()
        Return SQLConnect
    End Function

    ''' <summary>
    ''' Runs the builder's text on its own new connection, so the shared connection is not touched.
    ''' An empty builder only opens and closes a connection. On failure the exception propagates and
    ''' the builder keeps its text, because Clear and "Insert stop" are reached only on success.
    ''' </summary>
    Public Sub PerformSQLNewConnectionNoErrorHandling(ByRef Str As StringBuilder)

        Dim RecordsAffected As Integer = 0
        Dim SQLConnect As SqlClient.SqlConnection
        Dim Com As SqlCommand

        SQLConnect = Connect2SQLServerNoErrorHandling()

        If Str.Length = 0 Then
            SQLConnect.Close()
            Exit Sub
        End If
        Try
            Write2LogFile("Insert start", "", False)
            ' Runs the whole batch on its own connection inside one transaction. XACT_ABORT makes any
            ' failing statement end the batch and roll the whole transaction back.
            Com = New SqlCommand("SET XACT_ABORT ON BEGIN TRANSACTION " & vbNewLine _
                                   & Str.ToString & vbNewLine & _
                                   " If (@@ERROR <> 0) Begin ROLLBACK TRANSACTION Return End COMMIT;", SQLConnect)
            Com.CommandTimeout = CommandTimeOut
            RecordsAffected = Com.ExecuteNonQuery()
        Finally
            SQLConnect.Close()
        End Try
        Str.Clear()
        Write2LogFile("Insert stop", "", False)
    End Sub

    Public Function DoesTableHaveRows(ByVal Tablename As String) As Boolean

        Dim Str As String = ""

        ' The table name is placed into the query text as given, so it must be a name the server
        ' can parse as it stands, for example a bracketed name.
        Str = "Select Top 1 * From " & Tablename
        Dim DoesTableHaveRowsCommand As New SqlClient.SqlCommand(Str, SQLDBConnection)
        DoesTableHaveRowsCommand.CommandTimeout = CommandTimeOut
        Dim ReturnRecordsReader As SqlDataReader = DoesTableHaveRowsCommand.ExecuteReader


        ' Only whether a first row exists is checked; no row data is read.
        If ReturnRecordsReader.HasRows Then
            ReturnRecordsReader.Close()
            Return True
        Else
            ReturnRecordsReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Column names are returned in their defined order. A Nothing name is sent as "" and, like an
    ''' unknown table, finds no rows and raises an exception. The match is on table name only, so a
    ''' name used in two schemas returns the columns of both.
    ''' </summary>
    Public Function GetTableFieldNames(ByVal TableName As String) As String()
        Dim Str As String = ""

        Str = "
select column_name
from INFORMATION_SCHEMA.COLUMNS
where table_name = @TableName 
order by ordinal_position 
"
        Dim Cmd As New SqlClient.SqlCommand(Str, SQLDBConnection)
        Cmd.Parameters.AddWithValue("@TableName", If(TableName, ""))
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter(Cmd)
        da.Fill(ds)
        If ds.Tables(0).Rows.Count = 0 Then
            Throw New Exception("Error getting table columns from " & TableName)
        End If

        Dim ArrColumns(ds.Tables(0).Rows.Count - 1) As String
        Dim x As Integer = 0
        For Each Item As DataRow In ds.Tables(0).Rows
            ArrColumns(x) = Item.Item("column_name")
            x = x + 1
        Next

        Return ArrColumns
    End Function

    ''' <summary>
    ''' The list holds the column objects of the table returned by GetTable, in the same order.
    ''' </summary>
    Public Function GetTableFields(ByVal TableName As String, Optional ByVal ExcludedColumns As String() = Nothing) As List(Of DataColumn)
        Dim dt As DataTable = GetTable(TableName, ExcludedColumns)

        Dim Columns As New List(Of DataColumn)

        For Each column As DataColumn In dt.Columns
            Columns.Add(column)
        Next

        Return Columns
    End Function
End Class

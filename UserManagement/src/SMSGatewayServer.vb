' Handles the SMS gateway server's database work: opening the connection at startup, checking the
' schema version and running an updater, testing whether schema objects exist, loading gateway
' settings, and writing and updating the SMS send and receive logs. Init must run first, because
' it opens the shared SQLDBConnection that the existence checks, Check4DatabaseInformationTable
' and GetGateways use. The log methods do not use that connection; each opens its own through
' UserManagement and closes it in a Finally block. WriteSMS2Log returns the new log row's ID,
' which UpdateSMS2Log, the two-argument UpdateSMS2LogStatus and GetSMSLogStatus take as their key,
' while the SMS_ID variants match rows by SMS_ID and Gateway_ID.
Imports ELDANOR.Common.SMS.ModemTypes
Imports ELDANOR.Data.Models.Sms

'*************************************************************************************
Public Class SMSGatewayServer

    '1.0.0.0    First Version
    '1.0.1.0    Added IndexSources.xslt file
    '1.0.2.0    Added IndexStrukturSources.xslt file
    '1.0.3.0    UM.xWebFrom.vb: Speicherung Custom Werte On_Leave; Zündplättchen sichtbar
    '1.0.3      Update 1.0.3.0
    '1.0.4      Neue Custom Feld Typen (20 - 29) für die alle im Custom Feld "User defined function name (Label Name) die Functions UF und UFValue liefern. + Fix: IndexStrukturSources.XSLT
    '1.0.5      Complete new Custom Forms / Fields handling with coded forms. IF Performance issue with grid heigth and width
    '1.0.6      Some major changes. No backward compatability
    '1.0.7      Update for global resource/type access
    '1.0.8      Neue Stored Procedures: SP_GetUserST, SP_GetUserRow, SP_Logon neue Version
    '1.0.9      Neue untere Reihe bei Suchmaske+_ eingefuegt; Members.aspx: rtb_Cells_Grp +_ ue_eingefuegt"
    '1.0.6724.19059  TypeManagement.aspx.vb: Type_Layout_Edit.vm

    Public ReadOnly SMSGateWayServerDatabaseVersion As String = "1.0.9"

    ''' <summary>
    ''' Shared connection set by Init and closed by CloseSQLConnections; while it is open, a second
    ''' Init call returns at once.
    ''' </summary>
    Public SQLDBConnection As SqlClient.SqlConnection
    ''' <summary>
    ''' Created with the instance and used by every method here for the file path, the log file, the
    ''' INI settings and new connections.
    ''' </summary>
    Public UserManagement As New UserManagement

    '********************************************************************
    Public Sub Init(Optional CheckIfDatabaseVersionIsUpToDate As Boolean = True, Optional Path2Files As String = "")

        ' Re-entry guard: an open shared connection skips all setup, including log creation and
        ' the version check. A connection that is Nothing or closed goes through the full setup
        ' again.
        If Not SQLDBConnection Is Nothing Then
            If SQLDBConnection.State = ConnectionState.Open Then
                Exit Sub
            End If
        End If


        If Path2Files <> "" Then
            ' Mid with the string's length returns its last character, so "C:\App" becomes
            ' "C:\App\" and file names can be appended directly.
            If Mid(Path2Files, Len(Path2Files), 1) <> "\" Then
                Path2Files = Path2Files & "\"
            End If
            ' Only a non-empty argument replaces the path; otherwise UserManagement keeps the path
            ' it determined itself.
            UserManagement.Path = Path2Files
        Else
            'wenn nicht mit Path2Files bestimmt  ==> automatische Ermittlung via IIS
        End If

        'wenn ein Development Webserver läuft, UserManagement.LogFile=False setzen
        If InStr(LCase(UserManagement.ScriptName), "webdev.webserver", CompareMethod.Binary) <> 0 Or
                InStr(LCase(UserManagement.ScriptName), "w3wp", CompareMethod.Binary) <> 0 Or
                    InStr(LCase(UserManagement.ScriptName), "iisexpress", CompareMethod.Binary) <> 0 Then
            ' Any of the three host names turns logging off, not only the development server, and
            ' the flag is set before CreateLogFile is called.
            UserManagement.UseLogFile = False
        End If
        ' The log file is created before anything that can fail, so the Catch below can write the
        ' error to it.
        UserManagement.CreateLogFile()
        UserManagement.Write2LogFile("Program Starting", "")

        '----------------------------------------------------------
        Dim SavedPath As String = UserManagement.Path
        'Eingabeparameter pruefen
        If UserManagement.Path.ToLower.Contains("\exe") And Not UserManagement.Path.ToLower.Contains("d:\visual studio") Then
            ' For a path inside an "\exe" folder, the INI read, connect and version check run
            ' against the sibling bin folder, e.g. "C:\App\exe\" becomes "C:\App\exe\..\bin\". The
            ' Finally restores the saved path afterwards.
            UserManagement.Path = UserManagement.Path & "..\bin\"
        End If

        'Bralaro.INI holen
        Try
            ' The INI file is read before the connect call on the next line, inside the Try, so a
            ' missing or bad file also reaches the Catch.
            UserManagement.UserManagementINIFile()
            'DB connect
            SQLDBConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")

            ' Passing False skips the version check, so Update.exe is never started from Init.
            If CheckIfDatabaseVersionIsUpToDate Then
                Check4DatabaseInformationTable()
            End If

        Catch ex As Exception
            ' The message is logged, and the connections and the log file closed, before the same
            ' exception is rethrown to the caller, so a later Init starts afresh.
            UserManagement.Write2LogFile(ex.Message, ex.Message, True)
            UserManagement.CloseLogFile()
            CloseSQLConnections()
            Throw
        Finally
            ' Runs on success and on failure, so the "..\bin\" adjustment lasts only for the INI
            ' read, the connect call and the version check.
            UserManagement.Path = SavedPath
        End Try

    End Sub
    '********************************************************************
    Public Sub CloseSQLConnections()
        ' Each connection is closed only if it exists and is open, so calling this before Init or
        ' twice does nothing extra.
        If Not SQLDBConnection Is Nothing Then
            If SQLDBConnection.State = ConnectionState.Open Then
                SQLDBConnection.Close()
            End If
        End If
        ' UserManagement holds its own connection, separate from the one Init stores here, so both
        ' are closed.
        If Not UserManagement.SQLDBConnection Is Nothing Then
            If UserManagement.SQLDBConnection.State = ConnectionState.Open Then
                UserManagement.SQLDBConnection.Close()
            End If
        End If
    End Sub
    '********************************************************************
    Public Sub Check4DatabaseInformationTable()

        ' Needs the shared connection from Init. A missing version table starts Update.exe and
        ' waits for it; then the stored version is read and compared with
        ' SMSGateWayServerDatabaseVersion, and an older one starts Update.exe again.
        Dim SQLcommand As SqlClient.SqlCommand
        Dim SQLDataReader As SqlClient.SqlDataReader
        Dim TotalSQL As String = ""
        Dim DatabaseVersion As String = ""

        'gibt es die Datenbanktabelle
        If Not DoesTableExist("Table_DatabaseInformation") Then
            'Datenbank ist uralt  ==> Update muss laufen
            Shell("""" & Replace(UserManagement.Path, "\bin\", "\exe\", Compare:=CompareMethod.Text) & "Update.exe""", vbNormalFocus, True)
        End If

        ' The table is read even right after Update.exe ran, so if the updater did not create it,
        ' ExecuteReader throws and Init's Catch logs it.
        TotalSQL = "Select DatabaseVersion From Table_DatabaseInformation"
        SQLcommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLDataReader = SQLcommand.ExecuteReader()
        ' Only the first row of Table_DatabaseInformation is used as the version. An empty table or
        ' a NULL version leaves it empty.
        If SQLDataReader.Read() Then DatabaseVersion = SQLDataReader("DatabaseVersion").ToString

        ' The reader is closed before any further command, because the shared connection is also
        ' used by DoesTableExist and the other checks.
        SQLDataReader.Close()
        ' With no readable version, Init stops with this message rather than parsing an empty
        ' string.
        If DatabaseVersion = "" Or DatabaseVersion Is DBNull.Value Then Throw New Exception("DatabaseVersion exists but is not valid")
        ' Versions are compared part by part, so a stored "1.0.8" is below "1.0.9" and starts the
        ' update, and "1.0.10" is above it.
        If New System.Version(DatabaseVersion) < New System.Version(SMSGateWayServerDatabaseVersion) Then
            ' Shell with Wait True blocks until Update.exe exits. Path example:
            ' "C:\App\exe\..\bin\" becomes "C:\App\exe\..\exe\Update.exe".
            Shell("""" & Replace(UserManagement.Path, "\bin\", "\exe\", Compare:=CompareMethod.Text) & "Update.exe""", vbNormalFocus, True)
        End If

    End Sub
    '********************************************************************
    Public Function DoesTableExist(ByVal TableName As String) As Boolean
        ' OBJECT_ID with type 'U' yields NULL for any name that is not a user table, so no
        ' sys.objects row matches and the result is False. Names may be schema-qualified, e.g.
        ' "dbo.Gateways", and a Nothing name is sent as "" and gives False.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SQLDataReader As SqlClient.SqlDataReader
        'SQL String für 1 Gruppe zusammensetzen
        TotalSQL = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectName, 'U')" & vbCrLf
        SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@ObjectName", If(TableName, ""))
        SQLDataReader = SQLCommand.ExecuteReader()

        ' Only the presence of a row matters. The reader is closed on both branches so the shared
        ' connection is free for the next command.
        If Not SQLDataReader.HasRows Then
            SQLDataReader.Close()
            Return (False)
        Else
            SQLDataReader.Close()
            Return (True)
        End If

    End Function
    '********************************************************************
    Public Function DoesStoredProcedureExist(ByVal StoredProcedureName As String) As Boolean
        ' Same pattern as DoesTableExist, but type 'P' only matches stored procedures.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SQLDataReader As SqlClient.SqlDataReader

        'SQL String für 1 Gruppe zusammensetzen
        TotalSQL = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectName, 'P')" & vbCrLf
        SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@ObjectName", If(StoredProcedureName, ""))
        SQLDataReader = SQLCommand.ExecuteReader()

        If Not SQLDataReader.HasRows Then
            SQLDataReader.Close()
            Return (False)
        Else
            SQLDataReader.Close()
            Return (True)
        End If

    End Function
    '********************************************************************
    Public Function DoesTriggerExist(ByVal TriggerName As String) As Boolean
        ' Same pattern with type 'TR', so only triggers match.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SQLDataReader As SqlClient.SqlDataReader

        'SQL String für 1 Gruppe zusammensetzen
        TotalSQL = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectName, 'TR')" & vbCrLf
        SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@ObjectName", If(TriggerName, ""))
        SQLDataReader = SQLCommand.ExecuteReader()

        If Not SQLDataReader.HasRows Then
            SQLDataReader.Close()
            Return (False)
        Else
            SQLDataReader.Close()
            Return (True)
        End If

    End Function
    '********************************************************************
    Public Function DoesUserDefinedFunctionExist(ByVal FunctionName As String) As Boolean
        ' Type 'TF' matches only table-valued functions; scalar ('FN') and inline ('IF') functions
        ' of the same name return False.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SQLDataReader As SqlClient.SqlDataReader

        'SQL String für 1 Gruppe zusammensetzen
        TotalSQL = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectName, 'TF')" & vbCrLf
        SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@ObjectName", If(FunctionName, ""))
        SQLDataReader = SQLCommand.ExecuteReader()

        If Not SQLDataReader.HasRows Then
            SQLDataReader.Close()
            Return (False)
        Else
            SQLDataReader.Close()
            Return (True)
        End If

    End Function
    '********************************************************************
    Public Function DoesViewExist(ByVal ViewName As String) As Boolean
        ' Same pattern with type 'V', so only views match.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SQLDataReader As SqlClient.SqlDataReader

        'SQL String für 1 Gruppe zusammensetzen
        TotalSQL = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@ObjectName, 'V')" & vbCrLf
        SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@ObjectName", If(ViewName, ""))
        SQLDataReader = SQLCommand.ExecuteReader()

        If Not SQLDataReader.HasRows Then
            SQLDataReader.Close()
            Return (False)
        Else
            SQLDataReader.Close()
            Return (True)
        End If

    End Function
    '********************************************************************
    Public Function DoesIndexExist(ByVal IndexName As String, ByVal TableName As String) As Boolean
        ' Index names are unique only per table, so the table's object_id narrows the match. An
        ' unknown table makes OBJECT_ID return NULL, no row matches, and the result is False.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SQLDataReader As SqlClient.SqlDataReader

        'SQL String für 1 Gruppe zusammensetzen
        TotalSQL = "SELECT * FROM sys.indexes WHERE name=@IndexName AND object_id = OBJECT_ID(@TableName)" & vbCrLf
        SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@IndexName", If(IndexName, ""))
        SQLCommand.Parameters.AddWithValue("@TableName", If(TableName, ""))
        SQLDataReader = SQLCommand.ExecuteReader()

        If Not SQLDataReader.HasRows Then
            SQLDataReader.Close()
            Return (False)
        Else
            SQLDataReader.Close()
            Return (True)
        End If

    End Function
    '********************************************************************
    Public Function GetGateways() As List(Of ELDANOR.Data.Models.Sms.SMSGateway)

        ' Reads every Gateways row, ordered by ID, into SMSGateway objects on the shared
        ' connection. An empty table gives an empty list, never Nothing.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SQLDataAdapter As SqlClient.SqlDataAdapter
        Dim SQLDataSet As DataSet
        Dim Gateways2Return As New List(Of ELDANOR.Data.Models.Sms.SMSGateway)

        'SQL String für 1 Gruppe zusammensetzen
        TotalSQL = "Select * From Gateways Order By ID"
        SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQLDBConnection)
        SQLDataSet = New DataSet
        SQLDataAdapter = New SqlClient.SqlDataAdapter(SQLCommand)
        SQLDataAdapter.Fill(SQLDataSet)

        ' This early return gives the same empty list that the loop would leave with zero rows.
        If SQLDataSet.Tables(0).Rows.Count = 0 Then
            Return (Gateways2Return)
        End If

        For Each SQLDataRow As DataRow In SQLDataSet.Tables(0).Rows
            Dim Gateway As New ELDANOR.Data.Models.Sms.SMSGateway
            Gateway.ID = CType(SQLDataRow("ID"), Integer)
            Gateway.URL = SQLDataRow("URL")

            If Not Gateway.URL.ToLower.Contains("http://") And Not Gateway.URL.ToLower.Contains("https://") Then
                Gateway.URL = "HTTP://" & Gateway.URL
            End If

            Gateway.UserName = SQLDataRow("UserName")
            Gateway.Password = SQLDataRow("Password")
            ' The stored integer is cast straight to the ModemTypes enum, so it must be one of
            ' that enum's values for later code to match it.
            Gateway.ModemType = CType(SQLDataRow("ModemType"), ELDANOR.Common.SMS.ModemTypes)
            Gateway.HostName = Gateway.URL.ToLower.Replace("http://", "").Replace("https://", "")
            Gateways2Return.Add(Gateway)

        Next

        Return (Gateways2Return)

    End Function
    '********************************************************************
    Public Function UpdateSMSLog_Success(ByVal SMS_ID As Integer, ByVal WhenSent As DateTime, ByVal Gateway_ID As Integer) As Integer

        ' Marks matching log rows as sent (Status 0 with WhenSent) and returns a log ID, using its
        ' own connection rather than the shared one.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand

        ' Opened outside the Try, so if connecting fails there is nothing to close and the
        ' exception goes straight to the caller.
        Dim SQL_Connection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Dim ID_of_Log As Integer = 0

        Try
            'SQL Request zusammenbauen
            TotalSQL = vbCrLf & "Update SMSLog Set WhenSent = Convert(DateTime, '" & UserManagement.ConvertDateToSQL105String(WhenSent) & "', 105), Status = 0 Where (SMS_ID = " & SMS_ID & ") And (Gateway_ID = " & Gateway_ID & ")" & vbCrLf & vbCrLf &
                "Select ID From SMSLog Where (SMS_ID = " & SMS_ID & ") And (Gateway_ID = " & Gateway_ID & ")" & vbCrLf

            ' The batch runs the UPDATE and then the SELECT. The UPDATE returns no rows, so
            ' ExecuteScalar takes the first ID the SELECT returns. With no matching row it returns
            ' Nothing, which CType turns into 0.
            SQLCommand = New SqlClient.SqlCommand(TotalSQL, SQL_Connection)
            ID_of_Log = CType(SQLCommand.ExecuteScalar(), Integer)
        Finally
            ' Closing in Finally releases the connection even when the command throws, and the
            ' exception still reaches the caller.
            SQL_Connection.Close()
        End Try

        Return (ID_of_Log)

    End Function
    '********************************************************************
    Public Function UpdateSMS2LogStatus(ByVal SMS_ID As Long, ByVal Status As String, ByVal Gateway_ID As Integer) As Integer
        ' Sets the status text on rows matching SMS_ID and Gateway_ID and returns the first
        ' matching ID, or 0 when none match. Status is sent as a parameter, and Nothing becomes
        ' "".
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Dim ID_of_Log As Integer = 0

        'SQL Request zusammenbauen
        Try
            TotalSQL = vbCrLf & "Update SMSLog Set Status = @Status Where (SMS_ID = '" & SMS_ID & "') And (Gateway_ID = " & Gateway_ID & ")" & vbCrLf & vbCrLf &
                "Select ID From SMSLog Where (SMS_ID = " & SMS_ID & ") And (Gateway_ID = " & Gateway_ID & ")" & vbCrLf

            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SQLCommand.Parameters.AddWithValue("@Status", If(Status, ""))
            ID_of_Log = CType(SQLCommand.ExecuteScalar(), Integer)
        Finally
            Sqlconnection.Close()
        End Try

        Return (ID_of_Log)
    End Function
    '********************************************************************
    Public Sub UpdateSMS2LogStatus(ByVal ID As Long, ByVal Status As String)
        ' Overload keyed on the log row's own ID, as returned by WriteSMS2Log; it returns nothing.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Try
            'SQL Request zusammenbauen
            TotalSQL = "Update SMSLog Set Status = @Status Where (ID = '" & ID & "')"
            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SQLCommand.Parameters.AddWithValue("@Status", If(Status, ""))
            SQLCommand.ExecuteNonQuery()

        Finally
            Sqlconnection.Close()
        End Try

    End Sub
    '********************************************************************
    Public Sub UpdateSMS2Log(ByVal ModemType As ELDANOR.Common.SMS.ModemTypes, ByVal Gateway_ID As Integer, ByVal ID As Long, ByVal SMS_ID As Integer, ByVal WhenSent As DateTime)
        ' Rewrites modem type, SMS_ID, gateway and send time on one log row, selected by its ID.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Try
            'SQL Request zusammenbauen
            TotalSQL = "Update SMSLog Set ModemType = " & ModemType & ", SMS_ID = '" & SMS_ID & "', Gateway_ID = '" & Gateway_ID & "', WhenSent = Convert(Datetime, '" & UserManagement.ConvertDateToSQL105String(WhenSent) & "', 105) Where (ID = '" & ID & "')"
            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SQLCommand.ExecuteNonQuery()

        Finally
            Sqlconnection.Close()
        End Try

    End Sub
    '********************************************************************
    Public Function WriteSMS2Log(ByVal ModemType As ELDANOR.Common.SMS.ModemTypes, ByVal Gateway_ID As Integer, ByVal SMS_ID As String, ByVal SendToPhone As String, ByVal Message As String, ByVal Status As Integer) As Integer

        ' Creates a send-log row through SP_Write2SMSLogwithID and returns the ID from the first
        ' row the procedure returns. The enum and Status are concatenated into the text as
        ' numbers, while SMS_ID, phone and message go in as parameters.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SqlDataReader As SqlClient.SqlDataReader
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Dim ID_of_Log As Integer = 0

        'SQL Request zusammenbauen
        Try
            TotalSQL = "Exec SP_Write2SMSLogwithID " & ModemType & ", '" & Gateway_ID & "', @SMS_ID, @SendToPhone, @Message, " & Status

            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SQLCommand.Parameters.AddWithValue("@SMS_ID", If(SMS_ID, ""))
            SQLCommand.Parameters.AddWithValue("@SendToPhone", If(SendToPhone, ""))
            SQLCommand.Parameters.AddWithValue("@Message", Message)
            SqlDataReader = SQLCommand.ExecuteReader()

            ' A procedure that returns no row raises "No ID returned." after closing the reader;
            ' the Finally still closes the connection.
            If Not SqlDataReader.HasRows Then
                SqlDataReader.Close()
                Throw New Exception("No ID returned.")
            End If

            SqlDataReader.Read()
            ID_of_Log = CType(SqlDataReader("ID"), Integer)
            SqlDataReader.Close()
        Finally
            Sqlconnection.Close()
        End Try

        Return (ID_of_Log)

    End Function
    '********************************************************************
    Public Function WriteSMS2Log(ByVal ModemType As ELDANOR.Common.SMS.ModemTypes, ByVal SendToPhone As String, ByVal Message As String, ByVal Status As Integer) As Integer

        ' Same as the overload above, but calls SP_Write2SMSLog with no gateway or SMS_ID, leaving
        ' those log fields to the procedure.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SqlDataReader As SqlClient.SqlDataReader
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Dim ID_of_Log As Integer = 0

        'SQL Request zusammenbauen
        Try
            TotalSQL = "Exec SP_Write2SMSLog " & ModemType & ", @SendToPhone, @Message, " & Status

            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SQLCommand.Parameters.AddWithValue("@SendToPhone", If(SendToPhone, ""))
            SQLCommand.Parameters.AddWithValue("@Message", Message)
            SqlDataReader = SQLCommand.ExecuteReader()

            If Not SqlDataReader.HasRows Then
                SqlDataReader.Close()
                Throw New Exception("No ID returned.")
            End If

            SqlDataReader.Read()
            ID_of_Log = CType(SqlDataReader("ID"), Integer)
            SqlDataReader.Close()
        Finally
            Sqlconnection.Close()
        End Try

        Return (ID_of_Log)

    End Function
    '********************************************************************
    Public Sub Write2SMSReceiveLog(ByVal ModemType As ELDANOR.Common.SMS.ModemTypes, ByVal PhoneNumber As String, ByVal Message As String, ByVal Status As String, ByVal ReceivedFromGateway As DateTime)

        ' Inserts one received message into SMSReceiveLog. The gateway time goes in as a style-105
        ' date string, and nothing is returned.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")

        'SQL Request zusammenbauen
        Try
            TotalSQL = "Insert Into SMSReceiveLog (ModemType, PhoneNumber, Message, Status, ReceivedFromGateway) Values (" & ModemType & ", @PhoneNumber, @Message, @Status, Convert(Datetime, '" & UserManagement.ConvertDateToSQL105String(ReceivedFromGateway) & "', 105))"
            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SQLCommand.Parameters.AddWithValue("@PhoneNumber", If(PhoneNumber, ""))
            SQLCommand.Parameters.AddWithValue("@Message", Message)
            SQLCommand.Parameters.AddWithValue("@Status", If(Status, ""))
            SQLCommand.ExecuteNonQuery()
        Finally
            Sqlconnection.Close()
        End Try
    End Sub
    '********************************************************************
    Public Function GetSMSLogStatus(ByVal ID As Long) As Integer

        ' Reads the status of one log row by its ID. The value is held as a String and converted
        ' to Integer on return, so the stored status must be numeric text, e.g. "0" returns 0.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SqlDataReader As SqlClient.SqlDataReader
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Dim Status As String = ""

        'SQL Request zusammenbauen
        Try
            TotalSQL = "Select Status From SMSLog Where (ID = " & ID & ")"

            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SqlDataReader = SQLCommand.ExecuteReader()

            ' An unknown ID raises ELDANORException with code NotFound, so callers can tell it apart
            ' from other failures.
            If Not SqlDataReader.HasRows Then
                SqlDataReader.Close()
                Throw New ELDANOR.ELDANORException("ID not found in Database.", Nothing, ELDANOR.ELDANORExceptionCode.NotFound)
            End If

            SqlDataReader.Read()
            Status = SqlDataReader("Status")
            SqlDataReader.Close()
        Finally
            Sqlconnection.Close()
        End Try

        Return (Status)

    End Function
    '********************************************************************
    Public Function GetSMSLogStatusSMS_ID(ByVal SMS_ID As Long) As Integer

        ' Same lookup as GetSMSLogStatus but keyed on SMS_ID. With several matching rows the first
        ' row read is used, and a missing row raises a plain Exception rather than the
        ' NotFound-coded one.
        Dim TotalSQL As String = ""
        Dim SQLCommand As SqlClient.SqlCommand
        Dim SqlDataReader As SqlClient.SqlDataReader
        Dim Sqlconnection As SqlClient.SqlConnection = UserManagement.Connect2SQLServerNoErrorHandling("SMS Gateway Server")
        Dim Status As String = ""

        'SQL Request zusammenbauen
        Try
            TotalSQL = "Select Status From SMSLog Where (SMS_ID = " & SMS_ID & ")"

            SQLCommand = New SqlClient.SqlCommand(TotalSQL, Sqlconnection)
            SqlDataReader = SQLCommand.ExecuteReader()

            If Not SqlDataReader.HasRows Then
                SqlDataReader.Close()
                Throw New Exception("No record found in database.")
            End If

            SqlDataReader.Read()
            Status = SqlDataReader("Status")
            SqlDataReader.Close()
        Finally
            Sqlconnection.Close()
        End Try

        Return (Status)

    End Function

End Class
'***********************************************************************************************

' Builds PowerShell text for remote Exchange work, resolves Exchange server names, and converts
' Exchange settings between enum values and display text. It also reads settings and rows through
' the class's shared SQLDBConnection, builds empty string-typed DataTables, and turns .NET types
' into SQL column type text. The script pieces are meant to run in order.
' BuildExchangeConnectionString opens and imports a remote session, and the commands that
' MakeExchangeRetryString wraps then run against it. GetExchangeServer depends on the
' GetExchangeSetting overloads to turn text into settings and back again.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Text
Imports ELDANOR
Imports ELDANOR.Common
Imports ELDANOR.Data.Models
Imports System.ServiceModel


Partial Public Class UserManagement

    ''' <summary>
    ''' Wraps Command in a PowerShell Do/While loop that retries on any exception. Every failed try
    ''' below Retries sleeps 5 seconds. With the default of 50, up to 50 tries and 49 sleeps occur,
    ''' about 245 seconds, before Write-Error reports the object. That error uses -ErrorAction
    ''' Continue, so the rest of the script keeps running. When Check4Success is set, the whole loop
    ''' only runs if the script's $Success_ variable for this object is 'True'.
    ''' </summary>
    Public Function MakeExchangeRetryString(Command As String, ObjectName As String, Check4Success As Boolean, Optional Retries As Integer = 50) As String
        Dim X = ObjectName
        ' Double quotes are stripped because the name is put inside the double-quoted Write-Error
        ' message, where a quote would end the string early. The raw ObjectName still goes to
        ' GenerateExchangeSuccessString.
        X = X.Replace("""", "")
        Dim Res As String = vbNewLine & "#Wait for object to be found" & vbNewLine _
                            & If(Check4Success, "If ($Success_" & GenerateExchangeSuccessString(ObjectName) & " -eq 'True') {", "") & vbNewLine _
                            & "    $Retrycount = 1" & vbNewLine _
                            & "    $Stoploop = $false" & vbNewLine _
                            & "    Do" & vbNewLine _
                            & "    {" & vbNewLine & vbNewLine _
                            & "        Try" & vbNewLine _
                            & "        {" & vbNewLine _
                            & "            " & Command & vbNewLine _
                            & "            $Stoploop = $true" & vbNewLine _
                            & "        }" & vbNewLine _
                            & "        Catch" & vbNewLine _
                            & "        {" & vbNewLine _
                            & "            If ($Retrycount -eq " & Retries & ")" & vbNewLine _
                            & "            {" & vbNewLine _
                            & "                Write-Error -Message ""Objectname = " & X & " - $_"" -ErrorAction Continue" & vbNewLine _
                            & "                $Stoploop = $true" & vbNewLine _
                            & "            }" & vbNewLine _
                            & "            Else" & vbNewLine _
                            & "            {" & vbNewLine _
                            & "                Start-Sleep -Seconds 5" & vbNewLine _
                            & "                $Retrycount = $Retrycount + 1" & vbNewLine _
                            & "            }" & vbNewLine _
                            & "        }" & vbNewLine _
                            & "    }" & vbNewLine _
                            & "    While ($Stoploop -eq $false)" & vbNewLine & If(Check4Success, "}", "") & vbNewLine

        Return Res
    End Function

    ''' <summary>
    ''' Text overload: the text goes through GetExchangeSetting(String) first, so empty or unknown
    ''' text arrives as None.
    ''' </summary>
    Public Function GetExchangeServer(ExchangesSetting As String, ExchangeServerRoleType As ExchangeServerRoleType, Domain As String) As String
        Return GetExchangeServer(GetExchangeSetting(ExchangesSetting), ExchangeServerRoleType, Domain)
    End Function

    Public Function GetExchangeServer(ExchangesServerVersion As ExchangeSetting, ExchangeServerRoleType As ExchangeServerRoleType, Domain As String) As String
        Dim ExchangeServer As String = ""

        ' Collapses the External/Private/Remote mailbox variants to their base version, so the AD
        ' lookup only ever gets a plain version. Exchange_2003, Office_365 and None fall through
        ' unchanged.
        Select Case ExchangesServerVersion
            Case ExchangeSetting.Exchange_2007
                ExchangesServerVersion = ExchangeSetting.Exchange_2007
            Case ExchangeSetting.Exchange_2010, ExchangeSetting.Exchange_2010_External_Mail, ExchangeSetting.Exchange_2010_Private_Mail, ExchangeSetting.Exchange_2010_Remote_Mailbox
                ExchangesServerVersion = ExchangeSetting.Exchange_2010
            Case ExchangeSetting.Exchange_2013, ExchangeSetting.Exchange_2013_External_Mail, ExchangeSetting.Exchange_2013_Private_Mail, ExchangeSetting.Exchange_2013_Remote_Mailbox
                ExchangesServerVersion = ExchangeSetting.Exchange_2013
            Case ExchangeSetting.Exchange_2016, ExchangeSetting.Exchange_2016_External_Mail, ExchangeSetting.Exchange_2016_Private_Mail, ExchangeSetting.Exchange_2016_Remote_Mailbox
                ExchangesServerVersion = ExchangeSetting.Exchange_2016
        End Select

        Dim ADWEB As New Utilities.AD_WEB

        ' An empty result means no matching server was found. The caller then gets "" and must
        ' check for it before building a connection URI.
        ExchangeServer = ADWEB.GetExchangeServerNew(Domain, ExchangeServerRoleType, ExchangesServerVersion, SQLDBConnection)
        If ExchangeServer = "" Then
            If UseLogFile Then Write2LogFile("No " & GetExchangeSetting(ExchangesServerVersion) & " server found in domain = " & Domain, "", False)
            Return ""
        End If
        Write2LogFile("Using Exchange server = " & ExchangeServer, "", False)
        Return ExchangeServer
    End Function

    Public Function BuildExchangeConnectionString(UserName As String, Password As String, Domain As String, ExchangeDNS As String) As String
        'Function return string to make connection to Exchange server.
        Dim Cred As String = " -Credential $ConnectionCred"
        Dim Str As New StringBuilder
        ' Example: Domain "CORP" and UserName "admin" give the account 'CORP\admin'. With an empty
        ' Domain, no backslash is added and the bare user name is used.
        If Domain <> "" Then Domain &= "\"

        If UserName <> "" Then
            Str.Append(vbNewLine & "$password = ConvertTo-SecureString -String " & QuotePowerShellString(Password) & " -AsPlainText -Force" & vbNewLine &
                          "$ConnectionCred = New-Object -typename System.Management.Automation.PSCredential -argumentlist " & QuotePowerShellString(Domain & UserName) & ", $Password" & vbNewLine)
        Else
            Cred = ""
        End If
        ' PowerShell variable names ignore case, so $Password here is the same variable as
        ' $password set above.
        Str.Append(vbNewLine & "$Session = New-PSSession -ConfigurationName Microsoft.Exchange -ConnectionUri http://" & ExchangeDNS & "/powershell -AllowRedirection" & Cred & vbNewLine &
        "If ($Session -eq $null){exit}" & vbNewLine &
        "set-ExecutionPolicy remotesigned -Force" & vbNewLine &
        "Import-PSSession $Session -AllowClobber -DisableNameChecking" & vbNewLine)
        Return Str.ToString
    End Function

    ''' <summary>
    ''' Inside single-quoted PowerShell strings, the typographic single quotes count as quote marks
    ''' just like the apostrophe, so each one is doubled to stay literal. Example: O'Brien becomes
    ''' 'O''Brien'. Nothing becomes ''.
    ''' </summary>
    Private Function QuotePowerShellString(Value As String) As String
        'Returns the value as a single-quoted PowerShell literal.
        Dim Quoted As String = If(Value, "")
        Dim QuoteChars As String = "'" & ChrW(&H2018) & ChrW(&H2019) & ChrW(&H201A) & ChrW(&H201B)
        For Each QuoteChar As Char In QuoteChars
            Quoted = Quoted.Replace(CStr(QuoteChar), CStr(QuoteChar) & CStr(QuoteChar))
        Next
        Return "'" & Quoted & "'"
    End Function

    ''' <summary>
    ''' Matching ignores case but otherwise needs the exact text, including the " - " separator.
    ''' Empty or unknown text returns None, which the other overload turns back into "".
    ''' </summary>
    Public Function GetExchangeSetting(ByVal ExchangeVersion As String) As ExchangeSetting
        ' A Nothing argument throws on ToLower before any case is tested.
        Dim X As String = ExchangeVersion.ToLower
        Select Case X
            Case ""
                Return ExchangeSetting.None
            Case "exchange 2003"
                Return ExchangeSetting.Exchange_2003
            Case "exchange 2007"
                Return ExchangeSetting.Exchange_2007
            Case "exchange 2010"
                Return ExchangeSetting.Exchange_2010
            Case "exchange 2010 - external mail"
                Return ExchangeSetting.Exchange_2010_External_Mail
            Case "exchange 2010 - private mail"
                Return ExchangeSetting.Exchange_2010_Private_Mail
            Case "exchange 2010 - remote mailbox"
                Return ExchangeSetting.Exchange_2010_Remote_Mailbox
            Case "exchange 2013"
                Return ExchangeSetting.Exchange_2013
            Case "exchange 2013 - external mail"
                Return ExchangeSetting.Exchange_2013_External_Mail
            Case "exchange 2013 - private mail"
                Return ExchangeSetting.Exchange_2013_Private_Mail
            Case "exchange 2013 - remote mailbox"
                Return ExchangeSetting.Exchange_2013_Remote_Mailbox
            Case "office 365"
                Return ExchangeSetting.Office_365
            Case "exchange 2016"
                Return ExchangeSetting.Exchange_2016
            Case "exchange 2016 - external mail"
                Return ExchangeSetting.Exchange_2016_External_Mail
            Case "exchange 2016 - private mail"
                Return ExchangeSetting.Exchange_2016_Private_Mail
            Case "exchange 2016 - remote mailbox"
                Return ExchangeSetting.Exchange_2016_Remote_Mailbox
            Case Else
                Return ExchangeSetting.None
        End Select
    End Function

    ''' <summary>
    ''' Inverse of the text overload. Lowercasing each returned string gives exactly that overload's
    ''' case label, so the two round-trip. For example, Exchange_2013_Private_Mail gives "Exchange
    ''' 2013 - Private mail", which maps back to the same value. Values not listed give "".
    ''' </summary>
    Public Function GetExchangeSetting(ByVal ExchangeSetting As ExchangeSetting) As String
        Select Case ExchangeSetting
            Case ExchangeSetting.None
                Return ""
            Case ExchangeSetting.Exchange_2003
                Return "Exchange 2003"
            Case ExchangeSetting.Exchange_2007
                Return "Exchange 2007"
            Case ExchangeSetting.Exchange_2010
                Return "Exchange 2010"
            Case ExchangeSetting.Exchange_2010_External_Mail
                Return "Exchange 2010 - External mail"
            Case ExchangeSetting.Exchange_2010_Private_Mail
                Return "Exchange 2010 - Private mail"
            Case ExchangeSetting.Exchange_2010_Remote_Mailbox
                Return "Exchange 2010 - Remote mailbox"
            Case ExchangeSetting.Exchange_2013
                Return "Exchange 2013"
            Case ExchangeSetting.Exchange_2013_External_Mail
                Return "Exchange 2013 - External mail"
            Case ExchangeSetting.Exchange_2013_Private_Mail
                Return "Exchange 2013 - Private mail"
            Case ExchangeSetting.Exchange_2013_Remote_Mailbox
                Return "Exchange 2013 - Remote mailbox"
            Case ExchangeSetting.Office_365
                Return "Office 365"
            Case ExchangeSetting.Exchange_2016
                Return "Exchange 2016"
            Case ExchangeSetting.Exchange_2016_External_Mail
                Return "Exchange 2016 - External mail"
            Case ExchangeSetting.Exchange_2016_Private_Mail
                Return "Exchange 2016 - Private mail"
            Case ExchangeSetting.Exchange_2016_Remote_Mailbox
                Return "Exchange 2016 - Remote mailbox"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Exchange2003, Office365 and None return False.
    ''' </summary>
    Public Function IsExchange2007OrHigher(ExchangeSetting As ExchangeSetting) As Boolean
        ' Only the listed values return True, so a new Exchange version must be added here to
        ' count as 2007 or higher. Or evaluates every comparison, but the result is the same as
        ' OrElse.
        If ExchangeSetting = ExchangeSetting.Exchange_2007 Or ExchangeSetting = ExchangeSetting.Exchange_2010 Or ExchangeSetting = ExchangeSetting.Exchange_2010_External_Mail Or ExchangeSetting = ExchangeSetting.Exchange_2010_Private_Mail Or ExchangeSetting = ExchangeSetting.Exchange_2010_Remote_Mailbox Or
            ExchangeSetting = ExchangeSetting.Exchange_2013 Or ExchangeSetting = ExchangeSetting.Exchange_2013_External_Mail Or ExchangeSetting = ExchangeSetting.Exchange_2013_Private_Mail Or ExchangeSetting = ExchangeSetting.Exchange_2013_Remote_Mailbox Or
            ExchangeSetting = ExchangeSetting.Exchange_2016 Or ExchangeSetting = ExchangeSetting.Exchange_2016_External_Mail Or ExchangeSetting = ExchangeSetting.Exchange_2016_Private_Mail Or ExchangeSetting = ExchangeSetting.Exchange_2016_Remote_Mailbox Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Both ByRef flags are only ever set to True, never reset to False, so callers must set their
    ''' starting values first. Each column is compared to "yes" ignoring case. Only the first row of
    ''' the DISTINCT result is read. No row at all throws.
    ''' </summary>
    Public Sub GetSLISettings(ByRef UseSLI As Boolean, ByRef SLI_Employee_And_Student_Account As Boolean)
        Dim SqlCmd As SqlCommand
        Dim SqlRead As SqlDataReader
        Dim SQL As String = ""

        SQL = "Select Distinct UseSLI, SLI_Employee_And_Student_Account From Table_DatabaseInformation"
        SqlCmd = New SqlCommand(SQL, SQLDBConnection)
        SqlRead = SqlCmd.ExecuteReader()

        'Check if data was returned
        If Not SqlRead.HasRows Then
            SqlRead.Close()
            Throw New Exception("No SLI information")
        End If

        SqlRead.Read()
        If LCase(SqlRead.Item("UseSLI")) = "yes" Then UseSLI = True
        If LCase(SqlRead.Item("SLI_Employee_And_Student_Account")) = "yes" Then SLI_Employee_And_Student_Account = True
        SqlRead.Close()
    End Sub

    ''' <summary>
    ''' Returns an empty schema with no rows. It has one String column per field of TableName, in
    ''' the order GetTableFieldNames gives them. Names in ExcludedColumns are skipped, compared
    ''' ordinally and ignoring case. Nothing is treated as an empty list, so nothing is excluded.
    ''' </summary>
    Public Function GetDataTable(TableName As String, ExcludedColumns() As String) As DataTable
        Dim DataTabel As New DataTable
        If ExcludedColumns Is Nothing Then ExcludedColumns = {}

        Dim ColumnNames = GetTableFieldNames(TableName)

        For X = 0 To ColumnNames.Count - 1
            If Not ExcludedColumns.Contains(ColumnNames(X), StringComparer.OrdinalIgnoreCase) Then
                Dim NewColumn As New DataColumn
                NewColumn.ColumnName = ColumnNames(X)
                NewColumn.DataType = GetType(String)
                DataTabel.Columns.Add(NewColumn)
            End If
        Next


        Return DataTabel
    End Function

    ''' <summary>
    ''' Produces a column definition. FieldLength sets the NvarChar length, with 0 meaning 100. For
    ''' DateTime, 1 selects Date, 2 selects Time, and any other value selects DateTime2. Example:
    ''' String, NotNull True, FieldLength 0 and DefaultValue "N/A" give "NvarChar(100) Not Null
    ''' Default('N/A')". Select Case takes the first matching case.
    ''' </summary>
    Public Function ConvertDotNetTypeToSQLType(Type As Type, Optional NotNull As Boolean = False, Optional FieldLength As Integer = 0, Optional DefaultValue As String = "") As String
        Dim SQLType As String = ""

        ' This check must come before the unwrap below. After unwrapping, the type is no longer
        ' generic, and a Nullable(Of T) would keep a caller's Not Null.
        If Type.IsGenericType Then
            If Type.GetGenericTypeDefinition.Equals(GetType(System.Nullable(Of ))) Then
                NotNull = False
            End If
        End If

        If Nullable.GetUnderlyingType(Type) IsNot Nothing Then
            Type = Nullable.GetUnderlyingType(Type)
        End If

        Select Case Type
            Case GetType(Byte)
                SQLType = "Char(1)"
            Case GetType(Integer)
                SQLType = "Int"
            Case GetType(Int32)
                SQLType = "Int"
            Case GetType(String)
                ' Example: FieldLength 0 gives NvarChar(100), and FieldLength 50 gives
                ' NvarChar(50).
                SQLType = "NvarChar(" & If(FieldLength = 0, 100, FieldLength) & ")"
            Case GetType(Boolean)
                SQLType = "Bit"
            Case GetType(DateTime)
                Select Case FieldLength
                    Case 0
                        SQLType = "DateTime2"
                    Case 1 'DateDatatype
                        SQLType = "Date"
                    Case 2 'TimeDatatype
                        SQLType = "Time"
                    Case Else
                        SQLType = "DateTime2"
                End Select
            Case GetType(DateTime)
                SQLType = "Date"
            Case GetType(Decimal)
                SQLType = "DECIMAL(18,0)"
            Case GetType(Guid)
                SQLType = "UNIQUEIDENTIFIER"
            Case GetType(Single)
                SQLType = "FLOAT"
        End Select

        ' Any type not listed, such as Long or Double, throws instead of returning empty text.
        If SQLType = "" Then
            Throw New Exception("Type not recognized. Type = " & Type.Name)
        Else
            If NotNull Then
                SQLType &= " Not Null"
            End If

            If DefaultValue <> "" Then
                ' Single quotes are doubled so the default stays one T-SQL literal. Example:
                ' O'Brien becomes Default('O''Brien').
                SQLType &= " Default('" & DefaultValue.Replace("'", "''") & "')"
            End If
        End If

        Return SQLType
    End Function

    ''' <summary>
    ''' Bare type name only: no length, no nullability and no default. So String gives "NvarChar"
    ''' and Byte gives "Char". Nullable types are unwrapped, and unknown types throw.
    ''' </summary>
    Public Function ConvertDotNetTypeToSQLType(Type As Type) As String
        Dim SQLType As String = ""
        If Nullable.GetUnderlyingType(Type) IsNot Nothing Then
            Type = Nullable.GetUnderlyingType(Type)
        End If
        Select Case Type
            Case GetType(Byte)
                SQLType = "Char"
            Case GetType(Integer)
                SQLType = "Int"
            Case GetType(Int32)
                SQLType = "Int"
            Case GetType(String)
                SQLType = "NvarChar"
            Case GetType(Boolean)
                SQLType = "Bit"
            Case GetType(DateTime)
                SQLType = "DateTime2"
            Case GetType(DateTime)
                SQLType = "Date"
            Case GetType(Decimal)
                SQLType = "DECIMAL(18,0)"
            Case GetType(Guid)
                SQLType = "UNIQUEIDENTIFIER"
            Case GetType(Single)
                SQLType = "FLOAT"
        End Select
        If SQLType = "" Then
            Throw New Exception("Type not recognized. Type = " & Type.Name)
        End If
        Return SQLType
    End Function


    ''' <summary>
    ''' Has the shape of a RemoteCertificateValidationCallback. It returns True only when the SSL
    ''' handshake reported no policy errors at all.
    ''' </summary>
    Public Function CertificateCheck(obj As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, errors As System.Net.Security.SslPolicyErrors) As Boolean
        Return errors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Looks up one non-empty Column value for a person. In Students, UserName is matched against
    ''' StudieNr. In Students_Before_Criteria, it is matched against CPR. Rows are also filtered by
    ''' RecordType and an optional Template. Ordering by the column and taking Top 1 returns the
    ''' smallest value, or the largest when Ascending is False. No match throws rather than
    ''' returning "".
    ''' </summary>
    Public Function GetValueFromStudentsTable(UserName As String, Column As String, ObjectType As ObjectTypes, Optional Ascending As Boolean = True, Optional UseStudents_Before_Criteria As Boolean = False, Optional ByVal IDFromAdministrativeSystem As String = "", Optional Template As String = "") As String
        'This function retrieves the column value from Students or Students_Before_Criteria.
        Dim SqlCmd As SqlCommand
        Dim SqlRead As SqlDataReader
        Dim SQL As String = ""
        Dim ColumnValue As String = ""

        If UserName.Trim = "" Then Throw New Exception("Username can not be empty or blank")

        ' Must run before the "<Not Used>" shortcut below. For the before-criteria table, UserName
        ' holds the CPR key, so the StudieNr column is fetched instead of echoing the input back.
        If Column = "<Not Used>" And UseStudents_Before_Criteria = True Then Column = "StudieNr"


        If Column = "<Not Used>" Then Return UserName
        ' Skips the database when the caller already supplies the ID value.
        If Column = "IDFromAdministrativeSystem" And IDFromAdministrativeSystem <> "" Then Return IDFromAdministrativeSystem

        ' Template becomes an extra AND clause on the query. An empty Template adds no filter.
        If Template <> "" Then Template = "And (Template = '" & Template.Replace("'", "''") & "')"

        Dim ObjType As String = ""
        ' The enum name is used for computer and user accounts, and fixed labels are used for the
        ' other two. Any other ObjectTypes value leaves ObjType empty, so the query matches
        ' RecordType = ''.
        Select Case ObjectType
            Case ObjectTypes.ComputerAccount
                ObjType = ObjectType.ToString
            Case ObjectTypes.UserAccount
                ObjType = ObjectType.ToString
            Case ObjectTypes.MultipleUserAccounts
                ObjType = "Multiple Users"
            Case ObjectTypes.GuestAccounts
                ObjType = "Guest Users"
        End Select

        ' Example: Column "Email", UserName "s123", UserAccount and Ascending False give SELECT
        ' Top 1 Email From Students Where (IsNull(Email, '') <> '') And (StudieNr = 's123') And
        ' (RecordType = 'UserAccount') Order by Email Desc.
        SQL = vbNewLine & "SELECT Top 1 " & Column.Replace("'", "''") & " " & vbNewLine &
                "From " & If(UseStudents_Before_Criteria = False, "Students", "Students_Before_Criteria") & " " & vbNewLine &
                "Where " & vbNewLine &
                "(IsNull(" & Column.Replace("'", "''") & ", '') <> '') " & vbNewLine &
                "And (" & If(UseStudents_Before_Criteria = False, "StudieNr", "CPR") & " = '" & UserName.Replace("'", "''") & "') " & vbNewLine &
                "And (RecordType = '" & ObjType & "') " & vbNewLine &
                Template & vbNewLine &
                "Order by " & Column.Replace("'", "''") & If(Ascending = False, " Desc", "")

        SqlCmd = New SqlCommand(SQL, SQLDBConnection)
        SqlCmd.CommandTimeout = CommandTimeOut
        SqlRead = SqlCmd.ExecuteReader()

        'Check if data was returned
        If Not SqlRead.HasRows Then
            SqlRead.Close()
            ' The LogOK code is attached so callers can tell this no-row case apart from other
            ' failures.
            Throw New ELDANORException("No data found in " & If(UseStudents_Before_Criteria = False, "Students", "Students_Before_Criteria") & " table", ELDANORExceptionCode.LogOK)
        End If

        SqlRead.Read()
        ' Read by column name. The IsNull filter in the query guarantees a non-empty, non-null
        ' value here.
        ColumnValue = SqlRead.Item(Column)
        SqlRead.Close()

        Return ColumnValue
    End Function

    ''' <summary>
    ''' Maps a table name to its ID column name, ignoring case. For example, "MailAccounts" gives
    ''' "Mail_ID". Two tables share "Number" and two share "SkemaBrikkerAdminServers_ID". Any
    ''' unlisted table falls back to "ID", and a Nothing name throws on ToLower.
    ''' </summary>
    Public Function GetTableIDColumn(TableName As String) As String
        Select Case TableName.ToLower
            Case "configurationtable", "table_databaseinformation"
                Return "Number"
            Case "domainaccounts"
                Return "DomainAccounts_ID"
            Case "adattributes_howtoupdate_configurationtable"
                Return "ADAttributes_HowToUpdate_ConfigurationTable_ID"
            Case "skemabrikkeradminservers", "timetablemazeqrows"
                Return "SkemaBrikkerAdminServers_ID"
            Case "sygehus_systemtype"
                Return "SystemTypeID"
            Case "resetpasswordallowed"
                Return "ResetPasswordAllowed_ID"
            Case "resetpasswordfor"
                Return "ResetPasswordFor_ID"
            Case "resetpasswordcombined"
                Return "ResetPasswordCombined_ID"
            Case "disableenablefor"
                Return "DisableEnableFor_ID"
            Case "disableenableallowed"
                Return "DisableEnableAllowed_ID"
            Case "disableenablecombined"
                Return "DisableEnableCombined_ID"
            Case "activitieswebadgroups"
                Return "ActivitiesWebADGroups_ID"
            Case "skemabrikkerexchangesettings"
                Return "SkemaBrikkerExchangeSettings_ID"
            Case "examsadminservers"
                Return "ExamsAdminServers_ID"
            Case "moveuserdirs"
                Return "MoveUserDirsID"
            Case "mailaccounts"
                Return "Mail_ID"
            Case Else
                Return "ID"

        End Select
    End Function

End Class

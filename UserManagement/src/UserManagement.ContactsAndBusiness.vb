' Reads and prepares user contact and account data from a SQL Server database for SMS messaging,
' directory lookups and the import of employee records. Most methods open their own connection
' through Connect2SQLServerNoErrorHandling and close it before returning. GetDomainAccounts,
' GetSMSServerCountryCodeSettingsNoErrorHandling, Business_UpdateSystemAssignments and
' GetSystemsForUser instead run on the class-level SQLDBConnection, which must already be open.
' CountryCode and LocalNumberLength are shared class state:
' GetSMSServerCountryCodeSettingsNoErrorHandling loads them and SMSStripLocalCountryCode reads
' them. Business_Populate_Table inserts employee rows marked 'Del', and Business_Opdater_Action
' then switches the qualifying ones to 'Add', so the two must run in that order against the same
' table.
Imports ELDANOR.Common

Partial Public Class UserManagement

    ''' <summary>
    ''' Fills the &lt;Username&gt;, &lt;Password&gt; and &lt;Domain&gt; placeholders of a message
    ''' template and resolves &lt;NetBiosName&gt; through the directory when needed. It returns
    ''' either that text or the message of the first SMS that GenerateSMS builds from it.
    ''' </summary>
    Public Function GenerateGlobalSMS(ByVal Message As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String) As String
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim DomainSearchEntry As System.DirectoryServices.DirectoryEntry = Nothing
        Dim NetBiosName As String = ""
        Dim DomainUser As String = ""
        Dim DomainPassword As String = ""
        Dim ADWeb As New Utilities.AD_WEB

        ' Replace compares case-sensitively by default, so only these exact tags are filled, and
        ' every occurrence of each tag is replaced.
        Message = Replace(Message, "<Username>", Username)
        Message = Replace(Message, "<Password>", Password)
        Message = Replace(Message, "<Domain>", Domain)

        ' The database and directory are only touched when the template asks for the NetBIOS name
        ' and a domain is given. Otherwise any <NetBiosName> tag stays in the message as written.
        If InStr(Message, "<NetBiosName>") <> 0 And Domain <> "" Then
            SQLDBConnection = Connect2SQLServerNoErrorHandling("")
            ' Credentials for binding to the domain come from the DomainAccounts row for that
            ' domain. When several rows match, only the first one returned is used.
            SQLStr = "Select * from DomainAccounts Where (Domain = @Domain)"

            SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
            SQLCmd.CommandTimeout = CommandTimeOut
            SQLCmd.Parameters.AddWithValue("@Domain", Domain)
            SQLDataReader = SQLCmd.ExecuteReader()

            Try
                If SQLDataReader.HasRows = True Then
                    SQLDataReader.Read()
                    DomainUser = CStr(SQLDataReader("DomainUser"))
                    DomainPassword = CStr(SQLDataReader("DomainPassword"))
                    DomainSearchEntry = New System.DirectoryServices.DirectoryEntry("LDAP://" & Domain, Domain & "\" & DomainUser, DomainPassword)
                    ' Reading SchemaClassName forces the DirectoryEntry to bind, so wrong
                    ' credentials or an unreachable domain throw here. The Finally block still
                    ' closes the reader and connection before the exception leaves the method.
                    Dim Tmp As String = DomainSearchEntry.SchemaClassName.ToString
                End If
            Finally
                SQLDataReader.Close()
                SQLDBConnection.Close()
            End Try

            ' DomainSearchEntry stays Nothing when no account row was found. NetBiosName then
            ' stays empty, so <NetBiosName> is replaced with nothing.
            If Not DomainSearchEntry Is Nothing Then
                NetBiosName = ADWeb.GetNetBiosName(DomainSearchEntry.Path, DomainSearchEntry)
            End If

            Message = Replace(Message, "<NetBiosName>", NetBiosName)
        End If

        ' GenerateSMS gets the finished text and the single username. Its first result replaces
        ' the message only when it carries both a phone number and a non-empty message; with no
        ' result or a missing number, the caller gets the substituted template.
        Dim SMSes As List(Of SMS) = GenerateSMS("", Message, New String() {Username}, "", True)

        ' GENERATE STANDARD SMSES...
        If SMSes.Count <> 0 Then
            If SMSes(0).PhoneNumber <> "" And SMSes(0).Message <> "" Then
                Message = SMSes(0).Message
            End If
        End If

        Return Message
    End Function

    ''' <summary>
    ''' The domain argument is ignored, so this overload does exactly the same lookup as the
    ''' single-argument one.
    ''' </summary>
    <Obsolete("This method is deprecated, use GetPhoneNumber(UserName As String)  instead.")>
    Public Function GetPhoneNumber(UserName As String, domain As String) As String
        Return GetPhoneNumber(UserName)
    End Function

    ''' <summary>
    ''' Returns the first non-empty MobilePhone stored for the username in Students, or an empty
    ''' string when there is none. A null username is sent as an empty string.
    ''' </summary>
    Public Function GetPhoneNumber(UserName As String) As String
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim MobileNumber As String = ""

        SQLDBConnection = Connect2SQLServerNoErrorHandling("")

        ' The query has no Order By, so when a user has several rows with different numbers, the
        ' server decides which one Top 1 picks.
        Dim SQLStr As String = "Select Top 1 MobilePhone From Students Where (IsNull(MobilePhone, '') <> '') And (StudieNr = @UserName)"

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
        SQLDataReader = SQLCmd.ExecuteReader()

        If SQLDataReader.HasRows = True Then
            SQLDataReader.Read()

            MobileNumber = CStr(SQLDataReader("Mobilephone"))
        End If
        SQLDataReader.Close()
        SQLDBConnection.Close()

        Return MobileNumber
    End Function

    ''' <summary>
    ''' Collects a phone number, e-mail address and SMS opt-out flag for a user in one T-SQL batch.
    ''' When no source row exists for the user, it returns a ContactInfo with default values.
    ''' </summary>
    Public Function GetContactInfo(UserName As String) As ContactInfo
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim ContactInfo As New ContactInfo

        SQLDBConnection = Connect2SQLServerNoErrorHandling("")

        ' The batch reads each value from the user's primary-template Students row, taking the
        ' alphabetically lowest non-empty one, and adds each @@ROWCOUNT to @counter. When phone or
        ' e-mail is still empty, it reads ActivitiesSMSPhoneNumbers: a non-empty value there
        ' overwrites the Students value even if that was set, and DeniedSMS is taken from there
        ' unconditionally. Nulls are then reset to empty or False. A result row is produced only
        ' when @counter is above zero. Values are held as NvarChar(100), so longer ones are cut.
        SQLStr = vbNewLine & "DECLARE @MobileNumber NvarChar(100) = ''" & vbNewLine &
        "Declare @Email NvarChar(100) = ''" & vbNewLine &
        "Declare @DeniedSMS bit = 'False'" & vbNewLine &
        "Declare @UserName nVarChar(100) = '" & UserName.Replace("'", "''") & "'" & vbNewLine &
        "Declare @counter int = 0" & vbNewLine & vbNewLine &
        "Select top 1 @MobileNumber = MobilePhone FROM Students where (PrimaryTemplateNumber = TemplateNumber) And (StudieNr = @UserName) And (IsNull(MobilePhone, '') <> '') Order by MobilePhone" & vbNewLine &
        "Set @counter += @@ROWCOUNT" & vbNewLine & vbNewLine &
        "SELECT top 1 @Email = PrivateMail FROM Students where (PrimaryTemplateNumber = TemplateNumber) And (StudieNr = @UserName) And (IsNull(PrivateMail, '') <> '') Order by PrivateMail" & vbNewLine &
        "Set @counter += @@ROWCOUNT" & vbNewLine & vbNewLine &
        "SELECT top 1 @DeniedSMS = NeverReceiveSMS FROM Students where (PrimaryTemplateNumber = TemplateNumber) And (StudieNr = @UserName)" & vbNewLine &
        "Set @counter += @@ROWCOUNT" & vbNewLine & vbNewLine &
        "IF IsNull(@MobileNumber, '') = '' Or IsNull(@Email, '') = ''" & vbNewLine &
        "Begin" & vbNewLine &
        "    SELECT Top 1" & vbNewLine &
        "    @MobileNumber = (Case When PhoneNumber = '' Then @MobileNumber Else PhoneNumber End)" & vbNewLine &
        "    , @Email = (Case When Email = '' Then @Email Else Email End)" & vbNewLine &
        "    , @DeniedSMS = NeverReceiveSMS " & vbNewLine &
        "    FROM ActivitiesSMSPhoneNumbers" & vbNewLine &
        "    Where " & vbNewLine &
        "    (UserName = @UserName)" & vbNewLine & vbNewLine &
        "    Set @counter += @@ROWCOUNT" & vbNewLine &
        "End" & vbNewLine & vbNewLine &
        "If (@MobileNumber Is Null)" & vbNewLine &
        vbTab & "Set @MobileNumber = ''" & vbNewLine & vbNewLine &
        "If (@Email Is Null)" & vbNewLine &
        vbTab & "Set @Email = ''" & vbNewLine & vbNewLine &
        "If (@DeniedSMS Is Null)" & vbNewLine &
        vbTab & "Set @DeniedSMS = 'False'" & vbNewLine & vbNewLine &
        "If (@counter > 0)" & vbNewLine &
        "Begin" & vbNewLine &
        vbTab & "DECLARE @SQLStr NvarChar(4000) = 'Select ' + '''' + Replace(@MobileNumber, '''', '''''')  + '''' + ' As MobileNumber, ' + '''' + Replace(@Email, '''', '''''') + '''' + ' as Email, Convert(bit, ' + '''' + Convert(NvarChar, @DeniedSMS) + '''' + ') as DeniedSMS'" & vbNewLine &
        vbTab & "Exec (@SQLStr)" & vbNewLine &
        "End" & vbNewLine

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLDataReader = SQLCmd.ExecuteReader()

        ' HasRows is False when @counter stayed zero, and then the default ContactInfo created
        ' above is returned.
        If SQLDataReader.HasRows = True Then
            SQLDataReader.Read()
            ContactInfo = New ContactInfo With {
                .PhoneNumber = CStr(SQLDataReader("MobileNumber")),
                .Email = CStr(SQLDataReader("Email")),
                .DeniedSMS = CBool(SQLDataReader("DeniedSMS"))
            }
        End If

        SQLDataReader.Close()
        SQLDBConnection.Close()

        Return ContactInfo
    End Function

    ''' <summary>
    ''' Lists the distinct AdminSystem values of the user's Students rows in the given domain,
    ''' sorted. The list is empty when nothing matches, and null arguments are sent as empty
    ''' strings.
    ''' </summary>
    Public Function GetAdminSystems(Username As String, domain As String) As List(Of String)
        Dim SQLStr As New System.Text.StringBuilder
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim AdminSystems As List(Of String) = New List(Of String)

        SQLDBConnection = Connect2SQLServerNoErrorHandling("")

        SQLStr.AppendLine("SELECT DISTINCT AdminSystem FROM Students WHERE StudieNr = @Username AND UserDomain = @Domain ORDER BY AdminSystem")

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr.ToString, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLCmd.Parameters.AddWithValue("@Username", If(Username, ""))
        SQLCmd.Parameters.AddWithValue("@Domain", If(domain, ""))
        SQLDataReader = SQLCmd.ExecuteReader()

        While SQLDataReader.Read
            AdminSystems.Add(CStr(SQLDataReader("AdminSystem")))
        End While

        SQLDataReader.Close()
        SQLDBConnection.Close()

        Return AdminSystems
    End Function
    ''' <summary>
    ''' Loads every DomainAccounts row, ordered by Description, over the class-level connection.
    ''' That connection is left open afterwards.
    ''' </summary>
    Public Function GetDomainAccounts() As List(Of DomainAccount)
        Dim SQLStr As New System.Text.StringBuilder
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim DomainAccounts As List(Of DomainAccount) = New List(Of DomainAccount)

        SQLStr.AppendLine("SELECT * from DomainAccounts order by Description")

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr.ToString, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLDataReader = SQLCmd.ExecuteReader()

        While SQLDataReader.Read
            Dim DomainAccount As New DomainAccount

            DomainAccount.ID = CInt(SQLDataReader("DomainAccounts_ID"))
            DomainAccount.Description = CStr(SQLDataReader("description"))
            ' Domain is read with ToString and lower-cased, so a null domain becomes an empty
            ' string. CStr on a null in the other text columns throws InvalidCastException
            ' instead.
            DomainAccount.Domain = SQLDataReader("Domain").ToString.ToLower
            DomainAccount.Username = CStr(SQLDataReader("DomainUser"))
            DomainAccount.Password = CStr(SQLDataReader("DomainPassword"))
            DomainAccount.MailServer = CStr(SQLDataReader("MailServer"))
            DomainAccount.DisplayNameOnWeb = CStr(SQLDataReader("DisplayNameOnWeb"))
            DomainAccount.ShowOnWeb = CBool(SQLDataReader("ShowOnWeb"))

            DomainAccounts.Add(DomainAccount)
        End While

        SQLDataReader.Close()

        Return DomainAccounts
    End Function

    ''' <summary>
    ''' Finds the username and domain whose phone, mobile or internal number matches the given
    ''' number. UserName and Domain keep their incoming values when nothing matches.
    ''' </summary>
    Public Sub GetUsernameAndDomainFromMobilePhoneNumber(MobileNumber As String, ByRef UserName As String, ByRef Domain As String)
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        ' Four forms of the number are tried: as given, stripped of the local country code, and
        ' with "+" or "00" in front. With CountryCode "45" and LocalNumberLength 8, the input
        ' "4512345678" also yields "12345678", "+4512345678" and "004512345678".
        Dim Number As String = MobileNumber
        Dim Number2 As String = "+" & MobileNumber
        Dim Number3 As String = "00" & MobileNumber

        ' A null MobileNumber throws inside SMSStripLocalCountryCode before any query runs.
        Number = SMSStripLocalCountryCode(Number, False)

        SQLDBConnection = Connect2SQLServerNoErrorHandling("")

        ' Spaces are removed from the stored numbers before comparing. Only primary-template rows
        ' are searched, and Distinct collapses a user found through more than one of the three
        ' columns.
        SQLStr = vbNewLine &
        "SELECT Distinct StudieNr As Username, UserDomain " & vbNewLine &
        "FROM Students " & vbNewLine &
        "Where " & vbNewLine &
        "(PrimaryTemplateNumber = TemplateNumber)" & vbNewLine &
        "And ( " & vbNewLine &
        "(Replace(PhoneNumber, ' ', '') In (@MobileNumber, @Number, @Number2, @Number3)) " & vbNewLine &
        "Or (Replace(MobilePhone, ' ', '') In (@MobileNumber, @Number, @Number2, @Number3)) " & vbNewLine &
        "Or (Replace(InternalPhone, ' ', '') In (@MobileNumber, @Number, @Number2, @Number3)) " & vbNewLine &
        ") " & vbNewLine

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLCmd.Parameters.AddWithValue("@MobileNumber", If(MobileNumber, ""))
        SQLCmd.Parameters.AddWithValue("@Number", If(Number, ""))
        SQLCmd.Parameters.AddWithValue("@Number2", Number2)
        SQLCmd.Parameters.AddWithValue("@Number3", Number3)
        SQLDataReader = SQLCmd.ExecuteReader()

        ' Only the first row is read. When several users share the number, which one is returned
        ' is not defined, because the query has no Order By.
        If SQLDataReader.HasRows = True Then
            SQLDataReader.Read()

            UserName = CStr(SQLDataReader("UserName"))
            Domain = CStr(SQLDataReader("UserDomain"))
        End If

        SQLDataReader.Close()
        SQLDBConnection.Close()
    End Sub


    ''' <summary>
    ''' Normalises a sender number by removing spaces and any leading "+" or "00". If the rest has
    ''' exactly the length of CountryCode plus LocalNumberLength and starts with CountryCode, only
    ''' the local part is returned. If the length matches but the prefix differs, the space-stripped
    ''' input is returned with its "+" or "00" kept. For any other length, the unprefixed number is
    ''' returned, with "00" put back when it had a prefix and AddCountryCode is True.
    ''' </summary>
    Public Function SMSStripLocalCountryCode(SenderNumber As String, AddCountryCode As Boolean) As String
        Dim OkToStrip As Boolean = False
        Dim Number As String

        ' A null number throws here, since Replace is called on it.
        SenderNumber = SenderNumber.Replace(" ", "")

        Number = SenderNumber

        If Mid(Number, 1, 1) = "+" Then
            OkToStrip = True
            Number = Mid(Number, 2, Len(Number))
        Else
            If Mid(Number, 1, 2) = "00" Then
                Number = Mid(Number, 3, Len(Number))
                OkToStrip = True
            End If
        End If

        ' With CountryCode "45" and LocalNumberLength 8, "+45 1234 5678" becomes "4512345678". Its
        ' length of 10 equals 2 + 8 and it starts with "45", so "12345678" is returned.
        If Number.Length = CountryCode.Length + LocalNumberLength Then ' Indenlands kald...
            If Mid(Number, 1, CountryCode.Length) = CountryCode Then
                SenderNumber = Mid(Number, CountryCode.Length + 1, Len(Number))
            End If
        Else ' Udlandsk kald...
            ' With the same settings, "+4912345678901" returns "4912345678901", or
            ' "004912345678901" when AddCountryCode is True. A number that came in without a
            ' prefix is never given one.
            SenderNumber = Number
            If OkToStrip = True And AddCountryCode = True Then SenderNumber = "00" & SenderNumber
        End If

        Return SenderNumber
    End Function

    ''' <summary>
    ''' Loads LocalNumberLength and CountryCode from the first SMSServerSettings row over the
    ''' class-level connection. When the table, either column or any row is missing, the current
    ''' values are left as they are.
    ''' </summary>
    Public Sub GetSMSServerCountryCodeSettingsNoErrorHandling()
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDataReader As Data.SqlClient.SqlDataReader

        ' The schema checks come first, so a database without this table or these columns makes
        ' the call a no-op instead of failing on the reads below.
        If DoesTableExist("SMSServerSettings") = False Then Exit Sub
        If DoesColumnExistInTable("SMSServerSettings", "LocalNumberLength") = False Then Exit Sub
        If DoesColumnExistInTable("SMSServerSettings", "CountryCode") = False Then Exit Sub

        SQLStr = "Select * From SMSServerSettings"

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
        SQLDataReader = SQLCmd.ExecuteReader()

        If SQLDataReader.HasRows = False Then
            SQLDataReader.Close()
            Exit Sub
        End If
        SQLDataReader.Read()

        LocalNumberLength = CInt(SQLDataReader("LocalNumberLength"))
        CountryCode = CStr(SQLDataReader("CountryCode"))

        SQLDataReader.Close()
    End Sub

    ''' <summary>
    ''' Reports which of the HTMLCode and HTMLCodeDK columns of an ActivitiesWebMergeLists row are
    ''' filled. "1" stands for HTMLCode and "0" for HTMLCodeDK, in that order.
    ''' </summary>
    Public Function GetITRuleLanguages(ID As Integer) As Global.System.Array
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim Tmp As String = ""

        SQLDBConnection = Connect2SQLServerNoErrorHandling("")

        SQLStr = "Select * From ActivitiesWebMergeLists Where (ID = " & ID & ")"

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLDataReader = SQLCmd.ExecuteReader()

        If SQLDataReader.HasRows = False Then
            SQLDataReader.Close()
            SQLDBConnection.Close()

            ' A missing row falls back to an Integer array holding 1, the same value returned when
            ' both columns are empty.
            Return New Integer() {1}
        End If
        SQLDataReader.Read()

        If SQLDataReader("HTMLCode") <> "" Then Tmp = Tmp & "1,"
        If SQLDataReader("HTMLCodeDK") <> "" Then Tmp = Tmp & "0,"

        SQLDataReader.Close()
        SQLDBConnection.Close()

        If Tmp <> "" Then
            ' With both columns filled, Tmp is "1,0,", which becomes "1,0" and splits into {"1",
            ' "0"}. This path returns String elements while the fallbacks return Integer elements,
            ' so callers must handle both element types.
            Tmp = Left(Tmp, Len(Tmp) - 1) ' To remove the last , on the string
            Dim LanguageIDs() = Split(Tmp, ",")

            Return LanguageIDs
        End If

        Return New Integer() {1}
    End Function

    ''' <summary>
    ''' Fills ImportFromDB, or Students when CopyToImportFromDB is False, with one row per employee
    ''' built from SLI and the Sygehus tables, each marked Action 'Del'. A non-empty UserName limits
    ''' the run to that employee.
    ''' </summary>
    Public Sub Business_Populate_Table(CopyToImportFromDB As Boolean, Optional UserName As String = "")
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim TableName As String = "ImportFromDB"

        SQLDBConnection = Connect2SQLServerNoErrorHandling("")

        If CopyToImportFromDB = False Then TableName = "Students"

        ' For a single user the batch first deletes that user's rows, so a rerun replaces them
        ' rather than adding duplicates. The delete and the insert go to the server as one
        ' command.
        Try

            ' Er det en enkelt bruger...
            If UserName <> "" Then SQLStr = SQLStr & " Delete " & TableName & " Where (StudieNr = @UserName); " & vbNewLine

            ' Empty date strings become Null. The two group flags come from the extra-attribute
            ' row when its department equals the cross-reference department, and otherwise from
            ' the cross-reference row. Rows without a department, employee ID or primary template
            ' are skipped, and Manager is Null when no manager row joins.
            SQLStr = SQLStr & vbNewLine &
        "Insert Into " & TableName & " (Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, StudieNr, Fornavne, Efternavn, CPR, AfdelingsNavn, AfgangsDato, StartDato, SlutDato, Employee_Description, PhoneNumber, MobilePhone, InternalPhone " & vbNewLine &
        ", AdminSystem, UserType, RecordType, IDFromAdministrativeSystem, EnableMail, AddToDistributionGroup, AddToSecurityGroup " & vbNewLine &
        ", SecondaryDepartmentCode, CompanyName, Adresse, PostNummer, City, LocationPhoneNumber, SMSPasscode" & vbNewLine &
        ", PreferedName, UserDomain, FullName, Employee_Professionel_ID, SLI_ID, Manager " & vbNewLine &
        ") " & vbNewLine &
        "        " & vbNewLine &
        "Select Distinct Template, SLI.Primary_Template_Employees, ConfigurationTable.Number, (Select Number From ConfigurationTable Where (Template = SLI.Primary_Template_Employees)) As PrimaryTemplateNumber" & vbNewLine &
        ", Action = 'Del', SLI.SLI_ID_Employee, Fornavne, Efternavn, SLI.CPR, AfdelingsNavn" & vbNewLine &
        ", (Case When IsNull(FratraedelsesDato, '') <> '' Then FratraedelsesDato Else Null End) As AfgangsDato" & vbNewLine &
        ", (Case When IsNull(AnsaettelsesDato, '') <> '' Then AnsaettelsesDato Else Null End) As StartDato" & vbNewLine &
        ", (Case When IsNull(FratraedelsesDato, '') <> '' Then FratraedelsesDato Else Null End) As SlutDato" & vbNewLine &
        ", StillingsbetegnelseNavn, EksternTelefon, MobilTelefon, InternTelefon " & vbNewLine &
        ", AdminSystem = 'Sygehus', UserType = 'Sygehus-Employee', RecordType = 'Employee', SLI.SLI_ID_Employee As IDFromAdministrativeSystem, EnableMail " & vbNewLine &
        "" & vbNewLine &
        ", Case When Sygehus_Xref_Afdelinger_SLI_Table.AfdelingsID = Sygehus_Ekstra_Bruger_Attributer.AfdelingsID Then Sygehus_Ekstra_Bruger_Attributer.AddToDistributionGroup Else Sygehus_Xref_Afdelinger_SLI_Table.AddToDistributionGroup End As AddToDistributionGroup " & vbNewLine &
        "" & vbNewLine &
        ", Case When Sygehus_Xref_Afdelinger_SLI_Table.AfdelingsID = Sygehus_Ekstra_Bruger_Attributer.AfdelingsID Then Sygehus_Ekstra_Bruger_Attributer.AddToSecurityGroup Else Sygehus_Xref_Afdelinger_SLI_Table.AddToSecurityGroup End As AddToSecurityGroup " & vbNewLine &
        "" & vbNewLine &
        ", Business_OverallDepartments.Name, CompanyName, Address, PostalCode, City, PhoneNumber As LocationPhoneNumber, SMSPasscode" & vbNewLine &
        "" & vbNewLine &
        ", Sygehus_Ekstra_Bruger_Attributer.PreferredName, ConfigurationTable.FQDNAddUser, Fornavne + ' ' + Efternavn As Fullname " & vbNewLine &
        ", SLI.CPR As Employee_Professionel_ID, SLI.ID As SLI_ID " & vbNewLine &
        ", SLI_Manager.SLI_ID_Employee As Manager" & vbNewLine &
        "" & vbNewLine &
        "From SLI" & vbNewLine &
        "Join Sygehus_Ekstra_Bruger_Attributer On (SLI.ID = Sygehus_Ekstra_Bruger_Attributer.SLI_ID)" & vbNewLine &
        "Join Sygehus_Xref_Afdelinger_SLI_Table On (SLI.ID = Sygehus_Xref_Afdelinger_SLI_Table.SLI_ID)" & vbNewLine &
        "Join Sygehus_Xref_Stillingsbetegnelser_SLI_Table On (SLI.ID = Sygehus_Xref_Stillingsbetegnelser_SLI_Table.SLI_ID)" & vbNewLine &
        "Join Sygehus_Stillingsbetegnelser On (Sygehus_Xref_Stillingsbetegnelser_SLI_Table.StillingsbetegnelseID = Sygehus_Stillingsbetegnelser.StillingsbetegnelseID)" & vbNewLine &
        "Join Sygehus_Afdelinger On (Sygehus_Xref_Afdelinger_SLI_Table.AfdelingsID = Sygehus_Afdelinger.AfdelingsID)" & vbNewLine &
        "Join ConfigurationTable On (ConfigurationTable.Number = Sygehus_Afdelinger.ConfigurationTableID)" & vbNewLine &
        "Join Sygehus_Lokation On (Sygehus_Lokation.LokationsID = Sygehus_Afdelinger.LokationsID)" & vbNewLine &
        "Left Join Business_OverallDepartments On (Sygehus_Afdelinger.OverallDepartmentsID = Business_OverallDepartments.ID) " & vbNewLine &
        "" & vbNewLine &
        "Left Join SLI As SLI_Manager On Sygehus_Ekstra_Bruger_Attributer.Manager_SLI_ID = SLI_Manager.ID" & vbNewLine &
        "" & vbNewLine &
        "Where " & vbNewLine &
        "(Sygehus_Ekstra_Bruger_Attributer.AfdelingsID Is Not Null)" & vbNewLine &
        "And (IsNull(SLI.SLI_ID_Employee, '') <> '')" & vbNewLine &
        "And (IsNull(SLI.Primary_Template_Employees, '') <> '')" & vbNewLine

            ' The same UserName drives both the delete and this filter and is bound once below as
            ' @UserName. Nothing behaves like an empty string in both checks, so the whole set is
            ' inserted.
            If UserName IsNot Nothing And UserName <> "" Then
                SQLStr = SQLStr & " And (SLI.SLI_ID_Employee = @UserName) " & vbNewLine
            End If

            SQLStr &= "Order By SLI.Primary_Template_Employees, SLI.CPR" & vbNewLine

            SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
            SQLCmd.CommandTimeout = CommandTimeOut
            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
            SQLCmd.ExecuteNonQuery()
        Finally
            SQLDBConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sets Action to 'Add' on rows of ImportFromDB or Students whose employee falls inside the
    ''' date window. All other rows keep their current Action.
    ''' </summary>
    Public Sub Business_Opdater_Action(CopyToImportFromDB As Boolean, Optional UserName As String = "")
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDBConnection As Data.SqlClient.SqlConnection
        Dim TableName As String = "ImportFromDB"

        SQLDBConnection = Connect2SQLServerNoErrorHandling("")

        If CopyToImportFromDB = False Then TableName = "Students"

        Try
            ' Dates are parsed with style 105 (dd-mm-yyyy). A row qualifies when its start date is
            ' no later than today plus SygehusCreateUserHowManyDaysBeforeHeStarts days, and its
            ' end date is no earlier than today minus SygehusKeepAliveUser days. An empty end date
            ' counts as today plus 100. With the first setting at 14, someone starting in 10 days
            ' gets 'Add'; with 7, they keep their Action.
            SQLStr = vbNewLine &
        "Update " & TableName & " Set Action = 'Add' " & vbNewLine &
        "From Sygehus_Ekstra_Bruger_Attributer, SLI, " & TableName & ", ConfigurationTable " & vbNewLine &
        "Where " & vbNewLine &
        "(Sygehus_Ekstra_Bruger_Attributer.SLI_ID = SLI.ID) " & vbNewLine &
        "And (" & TableName & ".StudieNr = SLI.SLI_ID_Employee) " & vbNewLine &
        "And (" & TableName & ".PrimaryTemplate = ConfigurationTable.Template) " & vbNewLine &
        "And (Convert(Datetime, Sygehus_Ekstra_Bruger_Attributer.AnsaettelsesDato, 105) <= GetDate() + SygehusCreateUserHowManyDaysBeforeHeStarts) " & vbNewLine &
        "And (Case When Sygehus_Ekstra_Bruger_Attributer.FratraedelsesDato <> '' Then Convert(Datetime, Sygehus_Ekstra_Bruger_Attributer.FratraedelsesDato, 105) Else GetDate() + 100 End >= GetDate() - SygehusKeepAliveUser) " & vbNewLine &
        If(UserName IsNot Nothing And UserName <> "", " And (SLI.SLI_ID_Employee = @UserName) ", "")

            ' No CommandTimeout is set here, so the ADO.NET default of 30 seconds applies instead
            ' of CommandTimeOut.
            SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
            SQLCmd.ExecuteNonQuery()
        Finally
            SQLDBConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' For each automatic system of the named type, marks pending user-system assignments as
    ''' created and clears pending removal flags. It works over the class-level connection.
    ''' </summary>
    Public Sub Business_UpdateSystemAssignments(SystemTypeName As String)
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim SystemerID As Integer = 0

        Write2LogFile("(Business_UpdateSystemAssignments) System type = " & SystemTypeName, "", False)

        ' Only "Patientbefordring", "Cosmic" and "AD Groups" select a query. Any other name leaves
        ' the command text empty, and ExecuteReader then throws.
        Select Case SystemTypeName
            Case "Patientbefordring", "Cosmic"
                SQLStr = "Select Sygehus_Systemer.SystemerID From Sygehus_Systemer, Sygehus_SystemType, Business_PatientTransport Where (Sygehus_Systemer.SystemTypeID = Sygehus_SystemType.SystemTypeID) And (Sygehus_SystemType.SystemTypeID = Business_PatientTransport.SystemTypeID) And (SystemTypeName = @SystemTypeName) And (Sygehus_Systemer.Automatic = 'True')"
            Case "AD Groups"
                SQLStr = "Select Sygehus_Systemer.SystemerID From Sygehus_Systemer, Sygehus_SystemType, Business_Systems_ADGroups Where (Sygehus_Systemer.SystemTypeID = Sygehus_SystemType.SystemTypeID) And (Sygehus_SystemType.SystemTypeID = Business_Systems_ADGroups.SystemTypeID) And (SystemTypeName = @SystemTypeName) And (Sygehus_Systemer.Automatic = 'True')"
        End Select

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLCmd.Parameters.AddWithValue("@SystemTypeName", If(SystemTypeName, ""))
        SQLDataReader = SQLCmd.ExecuteReader()
        ' The updates below run while this reader is still open on the same connection. SQL Server
        ' allows that only when multiple active result sets are enabled on the connection.
        While SQLDataReader.Read
            SystemerID = CInt(SQLDataReader("SystemerID"))

            ' Comparing an Integer with Nothing compares it with 0, so a zero ID is skipped.
            If SystemerID <> Nothing Then
                ' An assignment for this system gets Oprettet 'True' when it is active, not yet
                ' created and not flagged for removal. Its employee must also have
                ' SLI_Employee_Active '1', and an end date, with an empty one counting as far
                ' future, no earlier than today minus the system's DaysToKeepAlive.
                SQLStr = "Update Sygehus_Xref_Systemer_SLI_Table Set Nedlaeg = 'False', Oprettet = 'True' " & vbNewLine
                SQLStr = SQLStr & " From Sygehus_Xref_Systemer_SLI_Table, Sygehus_Systemer, Sygehus_Ekstra_Bruger_Attributer " & vbNewLine
                SQLStr = SQLStr & " Where (Sygehus_Xref_Systemer_SLI_Table.SLI_ID In (Select Distinct ID From SLI Where (SLI_Employee_Active = '1'))) And (Oprettet = 'False') And (Sygehus_Xref_Systemer_SLI_Table.SystemerID = Sygehus_Systemer.SystemerID) " & vbNewLine
                SQLStr = SQLStr & " And (Sygehus_Xref_Systemer_SLI_Table.SLI_ID = Sygehus_Ekstra_Bruger_Attributer.SLI_ID) " & vbNewLine
                SQLStr = SQLStr & " And (Convert(Datetime, Case When Sygehus_Ekstra_Bruger_Attributer.FratraedelsesDato = '' Then '01-01-3000' Else Sygehus_Ekstra_Bruger_Attributer.FratraedelsesDato End, 105) >= Convert(Datetime, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105) - Sygehus_Systemer.DaysToKeepAlive) " & vbNewLine
                SQLStr = SQLStr & " And (Aktiv = 'True') And (Nedlaeg = 'False') And (Sygehus_Xref_Systemer_SLI_Table.SystemerID = " & SystemerID & ") " & vbNewLine

                SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
                SQLCmd.CommandTimeout = CommandTimeOut
                SQLCmd.ExecuteNonQuery()

                ' Clears Nedlaeg on assignments that are flagged for removal but not yet created.
                ' This runs after the first update, which requires Nedlaeg 'False', so such rows
                ' are only marked created on a later call.
                SQLStr = "Update Sygehus_Xref_Systemer_SLI_Table Set Nedlaeg = 'False' " & vbNewLine
                SQLStr = SQLStr & " From Sygehus_Xref_Systemer_SLI_Table, Sygehus_Systemer, Sygehus_Ekstra_Bruger_Attributer Where " & vbNewLine
                SQLStr = SQLStr & " (Sygehus_Xref_Systemer_SLI_Table.SystemerID = Sygehus_Systemer.SystemerID) " & vbNewLine
                SQLStr = SQLStr & " And (Sygehus_Xref_Systemer_SLI_Table.SLI_ID = Sygehus_Ekstra_Bruger_Attributer.SLI_ID) " & vbNewLine
                SQLStr = SQLStr & " And (Oprettet = 'False') And (Nedlaeg = 'True') " & vbNewLine
                SQLStr = SQLStr & " And (Sygehus_Xref_Systemer_SLI_Table.SystemerID = " & SystemerID & ") " & vbNewLine

                SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
                SQLCmd.CommandTimeout = CommandTimeOut
                SQLCmd.ExecuteNonQuery()
            End If
        End While
        SQLDataReader.Close()
    End Sub
    ''' <summary>
    ''' Builds an HTML fragment with the sorted names of the systems assigned to an SLI ID, each
    ''' followed by &lt;br&gt;. It returns an empty string when there are none.
    ''' </summary>
    Public Function GetSystemsForUser(SLI_ID As Integer) As String
        Dim SQLStr As String = ""
        Dim SQLCmd As Data.SqlClient.SqlCommand
        Dim SQLDataReader As Data.SqlClient.SqlDataReader
        Dim SystemNames As String = ""

        If IsNumeric(SLI_ID) = True Then
            ' Only assignments whose Aktiv is 'True' are listed, ordered by SystemNavn.
            SQLStr = "Select * From Sygehus_Xref_Systemer_SLI_Table, Sygehus_Systemer Where (Sygehus_Xref_Systemer_SLI_Table.SystemerID = Sygehus_Systemer.SystemerID) And (SLI_ID = '" & SLI_ID & "') And (Sygehus_Xref_Systemer_SLI_Table.Aktiv = 'True') Order By Sygehus_Systemer.SystemNavn"
        Else
            SQLStr = "Select * From Sygehus_Xref_Systemer_SLI_Table, Sygehus_Systemer, SLI Where (Sygehus_Xref_Systemer_SLI_Table.SLI_ID = SLI.ID) And (Sygehus_Xref_Systemer_SLI_Table.SystemerID = Sygehus_Systemer.SystemerID) And (SLI_ID_Employee = '" & SLI_ID & "') And (Sygehus_Xref_Systemer_SLI_Table.Aktiv = 'True') Order By Sygehus_Systemer.SystemNavn"
        End If

        SQLCmd = New Data.SqlClient.SqlCommand(SQLStr, SQLDBConnection)
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLDataReader = SQLCmd.ExecuteReader()

        While SQLDataReader.Read
            ' "<" and ">" in each name are turned into entities before the name is appended. Other
            ' characters, including "&", are kept as stored.
            SystemNames = SystemNames & SQLDataReader("SystemNavn").Replace("<", "&lt;").Replace(">", "&gt;") & "<br>"
        End While

        SQLDataReader.Close()

        Return SystemNames
    End Function

End Class

' Builds one personalized SMS object per selected student by filling placeholder tags in a message
' template. Students are chosen by a list of usernames, an activity name, or both, through one
' query over Students joined to ConfigurationTable. The template is scanned once beforehand, so
' costly lookups such as passwords, directory attributes and per-column queries run only for tags
' it contains. Each row then has its tags filled from the row itself, the sender's record,
' password helpers, a directory entry bound with the domain's account from DomainAccounts, and
' further database reads. One SqlConnection carries all of the method's own queries and the
' current-password helper, and is closed before the method returns after its recipient query.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Imports System.IO
Imports System.Text
Imports SMS = ELDANOR.Common.SMS
Imports Utilities
Imports ELDANOR.Common
Imports ELDANOR.Data.Models
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports System.Data.SqlClient


Partial Public Class UserManagement

    ''' <summary>
    ''' Returns an empty list when no usernames and no activity are given, or when the query finds
    ''' no one. With an activity, FutureUsers also admits members whose StartDato lies ahead;
    ''' without it, such members are admitted only when nobody in the activity has started yet.
    ''' Entries of UserNames that are Nothing are ignored.
    ''' </summary>
    Public Function GenerateSMS(ByVal SenderUsername As String, ByVal SMSText As String, ByVal UserNames() As String, ByVal Aktivitet As String, ByVal FutureUsers As Boolean) As List(Of SMS)

        Dim SearchEntries2 As SearchResult = Nothing
        Dim SearchEntries As SearchResult = Nothing

        Dim SQLCmd As String = ""
        Dim DS As New DataSet
        Dim DA As SqlDataAdapter = Nothing

        ' This connection carries the sender lookup, the recipient queries, the DomainAccounts and
        ' per-column readers and the current-password helper, and each reader on it is closed
        ' before the next command runs.
        Dim SQLDBConnection As SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim SQLReader As SqlDataReader
        Dim SQLReader2 As SqlDataReader

        Dim SQLCmd2 As SqlCommand

        Dim AD_WEB As New Utilities.AD_WEB()
        Dim MissingValue As String = ""

        Dim TemplateNumber As Integer = 0
        Dim OriginalSMSText As String = ""

        Dim UsernamesString As String = ""

        Dim Counter As Integer = -1
        Dim SaveLog As Boolean = False

        Dim SenderFirstname As String = ""
        Dim SenderLastname As String = ""
        Dim SenderFullname As String = ""
        Dim SenderDomain As String = ""
        Dim SenderPhone As String = ""

        Dim ActivityName As String = ""
        Dim ActivityDescription As String = ""
        Dim ActivityShortName As String = ""
        Dim ActivityStartDate As String = ""
        Dim ActivityEndDate As String = ""

        Dim PhoneNumber As String = ""
        Dim MobilePhoneNumber As String = ""
        Dim EmailAddress As String = ""

        Dim StartDate As String = ""
        Dim EndDate As String = ""

        Dim Username As String = ""
        Dim Fullname As String = ""
        Dim UPN As String = ""
        Dim LastName As String = ""
        Dim FirstName As String = ""
        Dim GetUPN As Boolean = False
        Dim GetPassword As Boolean = False
        Dim GetCurrentPassword As Boolean = False
        Dim GetDepartment As Boolean = False
        Dim GetLocation As Boolean = False
        Dim GetIDFromADM As String = ""
        Dim GetBirthDay As String = ""
        Dim GetSSN As String = ""
        Dim GetUniLogin As String = ""

        Dim GetEMail As Boolean = False
        Dim GetOffice As Boolean = False
        Dim GetDescription As Boolean = False
        Dim GetNetBiosName As Boolean = False
        Dim GetDomain As Boolean = False
        Dim GetUniLoginArgument As Boolean = False

        ' CrDomain names the domain UserDE was bound for; its starting value only has to differ
        ' from the first row's FQDNAddUser so that row triggers the account lookup.
        Dim CrDomain As String = "DummyStartStr"

        Dim NetBiosName As String = ""
        Dim UserDE As DirectoryEntry = Nothing

        Dim ReturnValue As New List(Of SMS)

        OriginalSMSText = SMSText

        ' Nothing to select: no list and no activity, or an empty list and no activity.
        If UserNames Is Nothing And Aktivitet = "" Then Return ReturnValue
        If UserNames IsNot Nothing Then If UserNames.Count <= 0 And Aktivitet = "" Then Return ReturnValue

        ' Sender details feed the Sender tags. The joins require a template and a domain account,
        ' and ordering MobilePhone descending puts a row with a phone number ahead of rows where
        ' it is the empty string. If no row matches, the Sender tags become empty.
        If SenderUsername <> "" Then
            SQLCmd = vbCrLf + "Select Top 1 StudieNr, Fornavne, IsNull(Efternavn, '') as Efternavn, IsNull(MobilePhone, '') as MobilePhone, DomainAccounts.Domain, DomainAccounts.DomainUser, DomainAccounts.DomainPassword
From Students, ConfigurationTable, DomainAccounts
Where 
(StudieNr = @SenderUsername) 
And (Students.PrimaryTemplateNumber = ConfigurationTable.number)
And (DomainAccounts.Domain = ConfigurationTable.FQDNAddUser) 
Order by MobilePhone Desc" + vbCrLf

            SQLCmd2 = New SqlCommand(SQLCmd, SQLDBConnection)
            SQLCmd2.Parameters.AddWithValue("@SenderUsername", SenderUsername)
            DA = New SqlClient.SqlDataAdapter(SQLCmd2)
            DA.Fill(DS)

            If DS.Tables(0).Rows.Count > 0 Then

                With DS.Tables(0).Rows(0)

                    SenderFirstname = CStr(.Item("Fornavne"))
                    SenderLastname = CStr(.Item("Efternavn"))

                    SenderPhone = CStr(.Item("MobilePhone"))

                    SenderFullname = Trim(SenderFirstname + " " + SenderLastname)

                    SenderDomain = CStr(.Item("Domain"))

                End With

            End If

            ' Clearing drops the sender rows, so after the next Fill the row count of Tables(0)
            ' reflects only recipients.
            DS.Clear()

        End If


        ' The LEFT JOIN keeps students without an ActivitiesSMSPhoneNumbers row and gives them an
        ' empty Email. A student can still appear in several rows, which the row loop deals with.
        SQLCmd = vbCrLf + "Select Distinct ConfigurationTable.*, Students.* 

, ISNULL(ActivitiesSMSPhoneNumbers.Email, '') AS Email 

From Students 
JOIN ConfigurationTable ON Students.PrimaryTemplateNumber = ConfigurationTable.Number
LEFT JOIN ActivitiesSMSPhoneNumbers ON Students.StudieNr = ActivitiesSMSPhoneNumbers.UserName 
"

        If Aktivitet <> "" Or UserNames IsNot Nothing Then SQLCmd += " Where " + vbCrLf

        If Aktivitet <> "" Then

            ' With FutureUsers the start test becomes (started Or starts today or later), so any
            ' StartDato that converts passes.
            If FutureUsers = True Then SQLCmd = SQLCmd + " ("
            ' StartDato is text in style 105 (dd-mm-yyyy); today's date is rebuilt from its day,
            ' month and year parts so the comparison ignores the time of day. On its own this
            ' condition keeps members who have already started.
            SQLCmd = SQLCmd + " (Convert(Datetime2, StartDato, 105) <= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) " + vbCrLf
            If FutureUsers = True Then SQLCmd = SQLCmd + " Or (Convert(Datetime2, StartDato, 105) >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) " + vbCrLf
            ' The member's end date must equal the activity's end date or not have passed yet; two
            ' empty values count as equal.
            SQLCmd = SQLCmd + " And ((IsNull(SlutDato,'') = IsNull(Aktiviteter_SlutDato,'')) OR (Convert(Datetime2, SlutDato, 105) >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) " + vbCrLf

            ' Also requires SlutDato to be empty or inside the keep-alive window: with
            ' ActivitiesKeepAliveAfterEndStr "14", an end date up to 14 days before today still
            ' passes.
            SQLCmd += " And ((SlutDato Is Null) Or (Convert(Datetime2, SlutDato, 105) >= DateAdd(Day, -" + ActivitiesKeepAliveAfterEndStr + ", Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)))) " + vbCrLf
            ' The activity and the usernames are inlined as quoted literals with each single quote
            ' doubled.
            SQLCmd += " And (Students.Aktivitet = '" + Aktivitet.Replace("'", "''") + "') " + vbCrLf

        End If

        If UserNames IsNot Nothing Then

            For I As Integer = 0 To UserNames.Count - 1
                If UserNames(I) IsNot Nothing Then UsernamesString += "(Students.StudieNr = '" + UserNames(I).Replace("'", "''") + "') Or " + vbCrLf
            Next

            If UsernamesString <> "" Then
                ' Each name adds a term ending in " Or " plus CrLf, six characters that are cut
                ' off the last term. Names a and b give ((Students.StudieNr = 'a') Or
                ' (Students.StudieNr = 'b')) with a line break before the second term.
                UsernamesString = " (" + Mid(UsernamesString, 1, Len(UsernamesString) - 6) + ")"
                ' The And joins the names to the activity conditions; with an activity but no
                ' usable names, the activity conditions stand alone.
                If Aktivitet <> "" Then UsernamesString = " And " & UsernamesString
                SQLCmd += UsernamesString
            ElseIf Aktivitet = "" Then
                ' A list that holds no name selects no one.
                SQLCmd += " (1 = 0)"
            End If

        End If

        ' Only students whose Action is 'Add' are selected.
        If Aktivitet <> "" Or UserNames IsNot Nothing Then SQLCmd += " And (Students.Action = 'Add')"

        ' Sorting by FullName puts a student's duplicate rows next to each other when they carry
        ' the same FullName, and the duplicate check in the row loop compares only neighbouring
        ' rows.
        SQLCmd += " Order By FullName"


        SQLCmd2 = New SqlCommand(SQLCmd, SQLDBConnection)
        DA = New SqlClient.SqlDataAdapter(SQLCmd2)
        DA.Fill(DS)

        ' If nobody in the activity has started yet, the query is rerun without the
        ' started-by-today condition and the And after it, so members starting later are included.
        ' Query and fragment are both lowercased so the match ignores letter case. This applies
        ' only without FutureUsers, where that condition is not wrapped in an extra parenthesis.
        If Aktivitet <> "" And FutureUsers = False Then

            If DS.Tables(0).Rows.Count = 0 Then

                DS.Clear()
                SQLCmd = Replace(SQLCmd.ToLower, ("(Convert(Datetime2, StartDato, 105) <= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) " + vbCrLf + " And ").ToLower, "")

                SQLCmd2 = New SqlCommand(SQLCmd, SQLDBConnection)
                DA = New SqlClient.SqlDataAdapter(SQLCmd2)
                DA.Fill(DS)

            End If

        End If

        ' The connection is closed before the early return.
        If DS.Tables(0).Rows.Count = 0 Then

            SQLDBConnection.Close()
            Return ReturnValue

        End If

        If Aktivitet = "" Then

            SMSText = Replace(SMSText, "<Activity>", "")
            SMSText = Replace(SMSText, "<Activity description>", "")
            SMSText = Replace(SMSText, "<Activity short description>", "")
            SMSText = Replace(SMSText, "<Activity StartDate>", "")
            SMSText = Replace(SMSText, "<Activity EndDate>", "")

        End If

        ' The tag scan works on a copy of the template. Each known tag is flagged and removed so
        ' the column-name scan below does not pick it up again; the recipient query has an Email
        ' column, for example, and an unremoved <Email> would also get a per-column database
        ' lookup.
        Dim SMSTextLocal As String = OriginalSMSText

        ' <Username> needs no flag because every row replaces it.
        If InStr(SMSTextLocal, "<Username>") <> 0 Then SMSTextLocal = Replace(SMSTextLocal, "<Username>", "")

        If InStr(SMSTextLocal, "<Password>") <> 0 Then
            GetPassword = True
            SMSTextLocal = Replace(SMSTextLocal, "<Password>", "")
        End If

        If InStr(SMSTextLocal, "<Current Password>") <> 0 Then
            GetCurrentPassword = True
            SMSTextLocal = Replace(SMSTextLocal, "<Current Password>", "")
        End If

        If InStr(SMSTextLocal, "<UPN>") <> 0 Then
            GetUPN = True
            SMSTextLocal = Replace(SMSTextLocal, "<UPN>", "")
        End If

        If InStr(SMSTextLocal, "<Email>") <> 0 Then
            GetEMail = True
            SMSTextLocal = Replace(SMSTextLocal, "<Email>", "")
        End If

        If InStr(SMSTextLocal, "<Office>") <> 0 Then
            GetOffice = True
            SMSTextLocal = Replace(SMSTextLocal, "<Office>", "")
        End If

        If InStr(SMSTextLocal, "<Description>") <> 0 Then
            GetDescription = True
            SMSTextLocal = Replace(SMSTextLocal, "<Description>", "")
        End If

        If InStr(SMSTextLocal, "<Department>") <> 0 Then
            GetDepartment = True
            SMSTextLocal = Replace(SMSTextLocal, "<Department>", "")
        End If

        If InStr(SMSTextLocal, "<Location>") <> 0 Then
            GetLocation = True
            SMSTextLocal = Replace(SMSTextLocal, "<Location>", "")
        End If

        If InStr(SMSTextLocal, "<NetBiosName>") <> 0 Then
            GetNetBiosName = True
            SMSTextLocal = Replace(SMSTextLocal, "<NetBiosName>", "")
        End If

        If InStr(SMSTextLocal, "<Domain>") <> 0 Then
            GetDomain = True
            SMSTextLocal = Replace(SMSTextLocal, "<Domain>", "")
        End If

        If InStr(SMSTextLocal, "<UniLogin>") <> 0 Then
            GetUniLoginArgument = True
            SMSTextLocal = Replace(SMSTextLocal, "<UniLogin>", "")
        End If


        Dim SMSTextPersonalize = New List(Of String)

        ' Any remaining <ColumnName> tag naming a column of the recipient result, such as
        ' <AfdelingsNavn>, is queued for a per-user query. MobilePhone is skipped because
        ' <MobilePhone> is filled straight from the row.
        For Each DC As DataColumn In DS.Tables(0).Columns

            Select Case DC.ColumnName.ToLower

                Case "mobilephone"

                    Continue For

            End Select

            If InStr(SMSTextLocal, "<" + DC.ColumnName + ">") <> 0 Then
                SMSTextPersonalize.Add(DC.ColumnName)
                SMSTextLocal = Replace(SMSTextLocal, "<" + DC.ColumnName + ">", "")
                ' SaveLog only signals that at least one column tag was queued.
                SaveLog = True
            End If

        Next

        Dim StudieNrLast As String = ""
        Counter = 0

        ' Each row restarts from OriginalSMSText.
        SMSTextLocal = ""

        For Each DR As DataRow In DS.Tables(0).Rows

            ' Per-row values are reset so a row with null columns or no directory user does not
            ' inherit the previous row's values.
            SearchEntries2 = Nothing

            Username = ""
            Fullname = ""
            PhoneNumber = ""
            EmailAddress = ""
            ActivityName = ""
            MobilePhoneNumber = ""

            StartDate = ""
            EndDate = ""

            FirstName = ""
            LastName = ""
            UPN = ""

            GetIDFromADM = ""
            GetBirthDay = ""

            Username = CStr(DR.Item("StudieNr"))

            ' Only the first of neighbouring rows with the same StudieNr yields a message.
            If StudieNrLast = Username Then Continue For

            SMSTextLocal = OriginalSMSText

            ' Null columns become empty strings, so their tags disappear from the text instead of
            ' remaining.
            If DR.Item("PhoneNumber") Is DBNull.Value Then
                PhoneNumber = ""
            Else
                PhoneNumber = CStr(DR.Item("PhoneNumber"))
            End If

            If DR.Item("MobilePhone") Is DBNull.Value Then
                MobilePhoneNumber = ""
            Else
                MobilePhoneNumber = CStr(DR.Item("MobilePhone"))
            End If

            If DR.Item("StartDato") Is DBNull.Value Then
                StartDate = ""
            Else
                StartDate = CStr(DR.Item("StartDato"))
            End If

            If DR.Item("SlutDato") Is DBNull.Value Then

                EndDate = ""

            Else
                EndDate = CStr(DR.Item("SlutDato"))

            End If

            If DR.Item("EfterNavn") Is DBNull.Value Then
                LastName = ""
            Else
                LastName = CStr(DR.Item("EfterNavn"))
            End If

            If DR.Item("IDFromAdministrativeSystem") Is DBNull.Value Then
                GetIDFromADM = ""
            Else
                GetIDFromADM = CStr(DR.Item("IDFromAdministrativeSystem"))
            End If

            If DR.Item("Fullname") Is DBNull.Value Then
                Fullname = ""
            Else
                Fullname = CStr(DR.Item("Fullname"))
            End If

            If DR.Item("ForNavne") Is DBNull.Value Then
                FirstName = ""
            Else
                FirstName = CStr(DR.Item("ForNavne"))
            End If

            If DR.Item("BirthDay") Is DBNull.Value Then
                GetBirthDay = ""
            Else
                GetBirthDay = CStr(DR.Item("BirthDay"))
            End If


            If DR.Item("CPR") Is DBNull.Value Then
                GetSSN = ""
            Else
                GetSSN = CStr(DR.Item("CPR"))
            End If


            If DR.Item("UniLogin") Is DBNull.Value Then
                GetUniLogin = ""
            Else
                GetUniLogin = CStr(DR.Item("UniLogin"))
            End If


            SMSTextLocal = Replace(SMSTextLocal, "<Username>", Username)
            SMSTextLocal = Replace(SMSTextLocal, "<Phone>", PhoneNumber)
            SMSTextLocal = Replace(SMSTextLocal, "<MobilePhone>", MobilePhoneNumber)
            SMSTextLocal = Replace(SMSTextLocal, "<StartDate>", StartDate)
            SMSTextLocal = Replace(SMSTextLocal, "<EndDate>", EndDate)
            SMSTextLocal = Replace(SMSTextLocal, "<Last name>", LastName)
            SMSTextLocal = Replace(SMSTextLocal, "<IDFromAdministrativeSystem>", GetIDFromADM)
            ' These use VB's string conversion of Date: a midnight value shows only the date, and
            ' TimeOfDay, whose date part is the default, shows only the time, both in the current
            ' culture's format.
            SMSTextLocal = Replace(SMSTextLocal, "<Date>", Now.Date)
            SMSTextLocal = Replace(SMSTextLocal, "<Time>", TimeOfDay)

            SMSTextLocal = Replace(SMSTextLocal, "<Name>", Fullname)
            SMSTextLocal = Replace(SMSTextLocal, "<First name>", FirstName)
            SMSTextLocal = Replace(SMSTextLocal, "<BirthDay>", GetBirthDay)
            SMSTextLocal = Replace(SMSTextLocal, "<SSN>", GetSSN)
            SMSTextLocal = Replace(SMSTextLocal, "<UniLogin>", GetUniLogin)

            ' Activity tags are filled from the row only when selecting by activity; otherwise
            ' they are removed.
            If Aktivitet <> "" Then

                If DR.Item("Aktivitet") Is DBNull.Value Then
                    ActivityName = ""
                Else
                    ActivityName = CStr(DR.Item("Aktivitet"))
                End If

                If DR.Item("ActivityDescription") Is DBNull.Value Then
                    ActivityDescription = ""
                Else
                    ActivityDescription = CStr(DR.Item("ActivityDescription"))
                End If

                If DR.Item("Kort_Betegnelse") Is DBNull.Value Then
                    ActivityShortName = ""
                Else
                    ActivityShortName = CStr(DR.Item("Kort_Betegnelse"))
                End If

                If DR.Item("Aktiviteter_StartDato") Is DBNull.Value Then
                    ActivityStartDate = ""
                Else
                    ActivityStartDate = CStr(DR.Item("Aktiviteter_StartDato"))
                End If

                If DR.Item("Aktiviteter_SlutDato") Is DBNull.Value Then
                    ActivityEndDate = ""
                Else
                    ActivityEndDate = CStr(DR.Item("Aktiviteter_SlutDato"))
                End If

                SMSTextLocal = Replace(SMSTextLocal, "<Activity>", ActivityName)
                SMSTextLocal = Replace(SMSTextLocal, "<Activity description>", ActivityDescription)
                SMSTextLocal = Replace(SMSTextLocal, "<Activity short description>", ActivityShortName)
                SMSTextLocal = Replace(SMSTextLocal, "<Activity StartDate>", ActivityStartDate)
                SMSTextLocal = Replace(SMSTextLocal, "<Activity EndDate>", ActivityEndDate)

            Else

                SMSTextLocal = Replace(SMSTextLocal, "<Activity>", "")
                SMSTextLocal = Replace(SMSTextLocal, "<Activity description>", "")
                SMSTextLocal = Replace(SMSTextLocal, "<Activity short description>", "")
                SMSTextLocal = Replace(SMSTextLocal, "<Activity StartDate>", "")
                SMSTextLocal = Replace(SMSTextLocal, "<Activity EndDate>", "")

            End If

            ' Sender tags use the values read before the main query, empty when no sender row was
            ' found.
            SMSTextLocal = Replace(SMSTextLocal, "<Sender Username>", SenderUsername)
            SMSTextLocal = Replace(SMSTextLocal, "<Sender First name>", SenderFirstname)
            SMSTextLocal = Replace(SMSTextLocal, "<Sender Last name>", SenderLastname)
            SMSTextLocal = Replace(SMSTextLocal, "<Sender Name>", SenderFullname)
            SMSTextLocal = Replace(SMSTextLocal, "<Sender MobilePhone>", SenderPhone)

            ' Password tags are filled per user by helpers that receive the username and False.
            If GetPassword = True Then
                If TemplateNumber = 1 Then
                    SMSTextLocal = Replace(SMSTextLocal, "<Password>", CreatePasswordFromBusinessTables(Username, False))
                Else
                    SMSTextLocal = Replace(SMSTextLocal, "<Password>", CreatePasswordFromStudentsTable(Username, False))
                End If
            End If

            If GetCurrentPassword = True Then
                ' The decrypted current password is read over the shared connection.
                SMSTextLocal = Replace(SMSTextLocal, "<Current Password>", GetDeCryptedPassword(Username, False, SQLDBConnection))
            End If

            If GetDepartment = True Then

                Dim Department As String

                ' <Department> comes from the row's AfdelingsNavn column and <Location> below from
                ' Lokation.
                If DR.Item("AfdelingsNavn") Is DBNull.Value Then
                    Department = ""
                Else
                    Department = CStr(DR.Item("AfdelingsNavn"))
                End If

                SMSTextLocal = Replace(SMSTextLocal, "<Department>", Department)

            End If

            If GetLocation = True Then

                Dim Location As String

                If DR.Item("Lokation") Is DBNull.Value Then
                    Location = ""
                Else
                    Location = CStr(DR.Item("Lokation"))
                End If

                SMSTextLocal = Replace(SMSTextLocal, "<Location>", Location)

            End If

            ' A directory entry is bound only when a directory tag is used, and rows whose
            ' FQDNAddUser matches CrDomain reuse the existing UserDE.
            If GetEMail = True Or GetOffice = True Or GetDescription = True Or GetUPN = True Or GetNetBiosName = True Then

                If CrDomain <> DR.Item("FQDNAddUser") Then

                    SQLCmd = "Select * from DomainAccounts Where (Domain = @Domain)"
                    SQLCmd2 = New SqlCommand(SQLCmd, SQLDBConnection)
                    SQLCmd2.Parameters.AddWithValue("@Domain", DR.Item("FQDNAddUser"))
                    SQLCmd2.CommandTimeout = CommandTimeOut
                    ' This reader is closed below before any further command runs on the shared
                    ' connection.
                    SQLReader = SQLCmd2.ExecuteReader

                    If SQLReader.HasRows = True Then

                        SQLReader.Read()

                        UserDE = New DirectoryEntry("LDAP://" & SQLReader.Item("Domain"), SQLReader.Item("Domain") & "\" & SQLReader.Item("DomainUser"), SQLReader.Item("DomainPassword"))

                        ' Reading SchemaClassName binds the entry. An unreachable server or a
                        ' rejected credential therefore throws here rather than at the first
                        ' search, and the connection, with its open reader, is closed first.
                        Try
                            Dim SchemaClass As String = UserDE.SchemaClassName.ToString
                        Catch
                            SQLDBConnection.Close()
                            Throw
                        End Try

                    Else
                        ' A domain without an account row gets no directory entry, so its users
                        ' are not looked up in the previous row's domain.
                        UserDE = Nothing
                    End If

                    SQLReader.Close()

                    ' Recorded even when no account row exists, so that domain is not queried
                    ' again for the rows that follow.
                    CrDomain = CStr(DR.Item("FQDNAddUser"))

                End If

            End If

            ' <Domain> is the row's FQDNAddUser and needs no directory access.
            If GetDomain = True Then SMSTextLocal = Replace(SMSTextLocal, "<Domain>", CStr(DR.Item("FQDNAddUser")))

            If GetEMail = True Or GetOffice = True Or GetDescription = True Or GetUPN = True Then

                ' Without a bound entry SearchEntries2 stays Nothing and the Email, Office and
                ' Description tags become empty.
                If UserDE IsNot Nothing Then SearchEntries2 = AD_WEB.GetUserInfoNew(Username, UserDE)

            End If

            If GetEMail = True Then

                If SearchEntries2 Is Nothing Then

                    SMSTextLocal = Replace(SMSTextLocal, "<Email>", "")

                Else

                    Dim EmailLocal As String = ""

                    ' Directory properties are multi-valued; the first value is used and a missing
                    ' property gives an empty string, as for office and description below.
                    If SearchEntries2.Properties("mail").Count > 0 Then
                        EmailLocal = CStr(SearchEntries2.Properties("mail").Item(0))
                    End If

                    SMSTextLocal = Replace(SMSTextLocal, "<Email>", EmailLocal)

                End If

            End If

            If GetOffice = True Then

                If SearchEntries2 Is Nothing Then

                    SMSTextLocal = Replace(SMSTextLocal, "<Office>", "")

                Else

                    Dim OfficeLocal As String = ""

                    If SearchEntries2.Properties("physicalDeliveryOfficeName").Count > 0 Then
                        OfficeLocal = CStr(SearchEntries2.Properties("physicalDeliveryOfficeName").Item(0))
                    End If

                    SMSTextLocal = Replace(SMSTextLocal, "<Office>", OfficeLocal)

                End If

            End If

            If GetDescription = True Then

                If SearchEntries2 Is Nothing Then

                    SMSTextLocal = Replace(SMSTextLocal, "<Description>", "")

                Else

                    Dim DescriptionLocal As String = ""

                    If SearchEntries2.Properties("Description").Count > 0 Then
                        DescriptionLocal = CStr(SearchEntries2.Properties("Description").Item(0))
                    End If

                    SMSTextLocal = Replace(SMSTextLocal, "<Description>", DescriptionLocal)

                End If

            End If

            ' A directory user without userPrincipalName leaves UPN empty for the fallback below.
            If GetUPN = True And SearchEntries2 IsNot Nothing Then
                ' When no userPrincipalName is found the tag stays in the text so the database
                ' fallback below can fill it.
                If SearchEntries2.Properties("userPrincipalName").Count > 0 Then UPN = CStr(SearchEntries2.Properties("userPrincipalName").Item(0))
                If UPN <> "" Then SMSTextLocal = Replace(SMSTextLocal, "<UPN>", UPN)
            End If

            If GetNetBiosName = True Then

                If UserDE IsNot Nothing Then

                    ' The NetBIOS name is derived by AD_WEB from the bound entry's path.
                    NetBiosName = AD_WEB.GetNetBiosName(UserDE.Path, UserDE)

                End If

            End If

            If GetNetBiosName = True Then
                SMSTextLocal = Replace(SMSTextLocal, "<NetBiosName>", NetBiosName)
            End If

            ' Fallback to the userPrincipalName stored in the database for this user; no stored
            ' attribute gives an empty value.
            If GetUPN = True And UPN = "" Then

                Dim ADAttribute As AD_Attribute = Nothing
                ADAttribute = GetADAttributeFromDB(Username, "userPrincipalName", "User")

                If ADAttribute Is Nothing Then
                    UPN = ""
                Else
                    UPN = ADAttribute.Value
                End If

                SMSTextLocal = Replace(SMSTextLocal, "<UPN>", UPN)

            End If

            If SaveLog Then

                Dim SQL As New StringBuilder

                ' For each queued column, the first non-empty value of that column among the
                ' user's Students rows, limited to the activity when one is given and taken in
                ' ascending order of the column, replaces the tag. Column names are inlined as
                ' they came from the result schema.
                For Each ColumnName As String In SMSTextPersonalize

                    SQL.Clear()

                    SQL.AppendLine(vbCrLf + "Select Top 1 " + ColumnName + " 
From Students
Where 
(IsNull(" + ColumnName + ", '') <> '') 
And (StudieNr = '" + Username.Replace("'", "''") + "') 
")

                    If Aktivitet <> "" Then SQL.AppendLine(" And (Aktivitet = '" + Aktivitet.Replace("'", "''") + "') ")

                    SQL.AppendLine(" Order By " + ColumnName)

                    SQLCmd2 = New SqlCommand(SQL.ToString, SQLDBConnection)
                    SQLCmd2.CommandTimeout = CommandTimeOut
                    SQLReader2 = SQLCmd2.ExecuteReader

                    If SQLReader2.HasRows = True Then

                        SQLReader2.Read()
                        SMSTextLocal = Replace(SMSTextLocal, "<" + ColumnName + ">", CStr(SQLReader2.Item(ColumnName)))

                    Else

                        ' With no such row the tag is replaced by MissingValue.
                        SMSTextLocal = Replace(SMSTextLocal, "<" + ColumnName + ">", MissingValue)

                    End If

                    SQLReader2.Close()

                Next

            End If

            ' Text that ends up empty after all replacements produces no message for this row.
            If SMSTextLocal <> "" Then

                Dim SMS As New SMS

                ' The phone number is kept only if it is numeric once + and spaces are removed:
                ' "+45 12 34 56 78" passes as "4512345678" and is stored in its original spaced
                ' form. Otherwise PhoneNumber keeps whatever value the new SMS holds.
                If IsNumeric(Replace(Replace(MobilePhoneNumber, "+", ""), " ", "")) = True Then SMS.PhoneNumber = MobilePhoneNumber

                ' Email comes from the left-joined table and is the empty string when that table
                ' had no row.
                SMS.EMail = CStr(DR.Item("Email"))
                SMS.Domain = CStr(DR.Item("FQDNAddUser"))

                SMS.Username = Username
                ' Mid cuts the text to MaxSMSLength characters and returns shorter text whole.
                SMS.Message = Mid(SMSTextLocal, 1, MaxSMSLength)
                ' Users flagged NeverReceiveSMS stay in the list; the flag travels with the
                ' message.
                SMS.NeverReceiveSMS = CBool(DR.Item("NeverReceiveSMS"))

                ReturnValue.Add(SMS)

                Counter += 1

            End If

            ' Recorded even when no message was built, so that student's neighbouring duplicate
            ' rows stay skipped.
            StudieNrLast = Username

            SearchEntries2 = Nothing

        Next

        ' Normal exit closes the shared connection after all readers are closed.
        SQLDBConnection.Close()

        Return ReturnValue

    End Function

End Class

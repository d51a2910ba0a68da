' Sends HTML mail over SMTP on port 25 and provides the helpers around it: process checks, Active
' Directory binding, and an empty DataTable shaped like a SQL Server table.
' SendGlobalErrorMailSMSGatewayServer, SendGlobalErrorMail, SendStatusMail and
' SendMailProfessional each read a mail or domain account from the database and pass sender,
' recipient, server and credentials to SendMail. SendMail cleans up the body and subject, sends
' the message, and either rethrows a failure or logs it, depending on ThrowError.
' SendMailProfessional also turns short user names into primary mail addresses through
' Connect2Domain, which binds a DirectoryEntry with credentials stored in DomainAccounts. The
' three plain account lookups use the shared SQLDBConnection and return silently when it is not
' open, while SendMailProfessional and Connect2Domain open their own connection and close it in a
' Finally block.
Option Explicit On
Imports System.Data.SqlClient
Imports ELDANOR.Common
Imports System.DirectoryServices
Imports System.Reflection
Imports System.ServiceModel
Imports System.Drawing.Imaging
Imports System.Security.Cryptography

Partial Public Class UserManagement

    ''' <summary>
    ''' Kills every process whose name matches and whose start time is at least Minutes old, as
    ''' DateDiff counts minutes. Passing 0 kills every match, including the current process when the
    ''' name defaults to ScriptName. Exceptions from StartTime or Kill are not caught here and
    ''' propagate to the caller. The result is always True.
    ''' </summary>
    Public Function KillProgramIfItRunsLongerThan(ByVal Minutes As Integer, Optional ByVal ProgramToCheckFor As String = "") As Boolean

        Dim AllProcesses() As Process = System.Diagnostics.Process.GetProcesses()
        Dim lngProcessCounter As Integer
        Dim lngRunningProcesses As Integer = 0
        Dim ProcessName As String
        Dim ProcessID As Integer

        ' ProcessName carries no ".exe" extension, so the name given must be the bare program name
        ' to match. The comparison ignores case.
        If ProgramToCheckFor <> "" Then
            ProgramToCheckFor = ProgramToCheckFor.ToLower
        Else
            ProgramToCheckFor = LCase(ScriptName)
        End If

        For lngProcessCounter = 0 To AllProcesses.Count - 1

            ' A process that exited after the list was taken has no name to read and is skipped.
            Try
                ProcessName = AllProcesses(lngProcessCounter).ProcessName
            Catch ex As InvalidOperationException
                Continue For
            End Try
            ProcessID = AllProcesses(lngProcessCounter).Id

            If ProcessName.ToLower = ProgramToCheckFor Then

                Dim Starttime As DateTime = AllProcesses(lngProcessCounter).StartTime

                ' DateDiff with a later Now gives a non-negative count, so a process started 45
                ' minutes ago is killed when Minutes is 30 but not when it is 60.
                If DateDiff(Microsoft.VisualBasic.DateInterval.Minute, Starttime, Now) >= Minutes Then
                    AllProcesses(lngProcessCounter).Kill()
                End If

            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Reports whether a program is running. With no name it checks for a second instance of this
    ''' program rather than for the program itself.
    ''' </summary>
    Public Function CheckIfProgramIsRunning(Optional ByVal ProgramToCheckFor As String = "") As Boolean

        Dim AllProcesses() As Process = System.Diagnostics.Process.GetProcesses()
        Dim lngProcessCounter As Integer
        Dim lngRunningProcesses As Integer = 0
        Dim ProcessName As String
        Dim ProcessID As Integer
        ' The default of 2 exists because the calling process always appears in its own process
        ' list under ScriptName. For example, with two copies of this program running, the second
        ' match returns True; a lone copy counts 1 and returns False. An explicit name needs only
        ' 1 match.
        Dim NumberOfProcessesRunning As Integer = 2

        If ProgramToCheckFor <> "" Then
            NumberOfProcessesRunning = 1
            ProgramToCheckFor = ProgramToCheckFor.ToLower
        Else
            ProgramToCheckFor = LCase(ScriptName)
        End If

        For lngProcessCounter = 0 To AllProcesses.Count - 1

            ' A process that exited after the list was taken has no name to read and is skipped.
            Try
                ProcessName = AllProcesses(lngProcessCounter).ProcessName
            Catch ex As InvalidOperationException
                Continue For
            End Try
            ProcessID = AllProcesses(lngProcessCounter).Id

            If ProcessName.ToLower = ProgramToCheckFor Then
                lngRunningProcesses = lngRunningProcesses + 1
                ' Returns as soon as the required count is reached, so the rest of the list is not
                ' scanned.
                If lngRunningProcesses = NumberOfProcessesRunning Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Mails the account linked through Table_DatabaseInformation.Mail_ID. An empty body or a
    ''' closed shared connection makes it return without sending or logging anything.
    ''' </summary>
    Public Sub SendGlobalErrorMailSMSGatewayServer(ByVal MailSubject As String, _
                                        ByVal MailBody As String)

        Dim SQLCommand As SqlCommand
        Dim iMailAccountReader As SqlDataReader
        Dim SQLString As String = ""


        If MailBody = "" Then Exit Sub
        If SQLDBConnection.State <> ConnectionState.Open Then
            Exit Sub
        End If

        ' This query has no Where clause, so only the first joined row is used when several exist.
        SQLString = vbCrLf & "Select MailAccounts.* " & _
                    vbCrLf & "From Table_DatabaseInformation" & _
                    vbCrLf & "Join MailAccounts On (Table_DatabaseInformation.Mail_ID = MailAccounts.Mail_ID)" & _
        vbCrLf

        SQLCommand = New SqlCommand(SQLString, SQLDBConnection)
        iMailAccountReader = SQLCommand.ExecuteReader

        If iMailAccountReader.HasRows = False Then
            iMailAccountReader.Close()
            Exit Sub
        End If

        ' SendMail is called with ThrowError False, so a send failure is logged and the caller
        ' never sees it. The Finally block still closes the reader if reading a column throws.
        iMailAccountReader.Read()
        Try
            SendMail(iMailAccountReader("MailAccountFrom"), iMailAccountReader("MailAccountTo"), MailSubject, MailBody, iMailAccountReader("MailAccountMailServer"), iMailAccountReader("MailAccountUserName"), iMailAccountReader("MailAccountPassword"), False)
        Finally
            iMailAccountReader.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same flow as SendGlobalErrorMailSMSGatewayServer. The only difference is the join column:
    ''' GlobalMailAddress picks the mail account instead of Mail_ID.
    ''' </summary>
    Public Sub SendGlobalErrorMail(ByVal MailSubject As String, _
                                     ByVal MailBody As String)

        Dim SQLCommand As SqlCommand
        Dim iMailAccountReader As SqlDataReader
        Dim SQLString As String = ""


        If MailBody = "" Then Exit Sub
        If SQLDBConnection.State <> ConnectionState.Open Then
            Exit Sub
        End If

        SQLString = vbCrLf & "Select MailAccounts.* " & _
                    vbCrLf & "From Table_DatabaseInformation" & _
                    vbCrLf & "Join MailAccounts On (Table_DatabaseInformation.GlobalMailAddress = MailAccounts.Mail_ID)" & _
        vbCrLf

        SQLCommand = New SqlCommand(SQLString, SQLDBConnection)
        iMailAccountReader = SQLCommand.ExecuteReader

        If iMailAccountReader.HasRows = False Then
            iMailAccountReader.Close()
            Exit Sub
        End If

        iMailAccountReader.Read()
        Try
            SendMail(iMailAccountReader("MailAccountFrom"), iMailAccountReader("MailAccountTo"), MailSubject, MailBody, iMailAccountReader("MailAccountMailServer"), iMailAccountReader("MailAccountUserName"), iMailAccountReader("MailAccountPassword"), False)
        Finally
            iMailAccountReader.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Chooses the mail account from the ConfigurationTable row whose Template equals TemplateName.
    ''' If no row matches, the method returns without sending. A Nothing template is sent as an
    ''' empty string.
    ''' </summary>
    Public Sub SendStatusMail(ByVal TemplateName As String, _
                                ByVal MailSubject As String, _
                                ByVal MailBody As String)

        Dim SQLCommand As SqlCommand
        Dim iMailAccountReader As SqlDataReader
        Dim SQLString As String = ""

        If MailBody = "" Then Exit Sub
        If SQLDBConnection.State <> ConnectionState.Open Then
            Exit Sub
        End If

        SQLString = vbCrLf & "Select MailAccounts.* " & _
                    vbCrLf & "From ConfigurationTable" & _
                    vbCrLf & "Join MailAccounts On (ConfigurationTable.Mail_ID = MailAccounts.Mail_ID)" & _
                    vbCrLf & "Where " & _
                    vbCrLf & "(Template = @TemplateName)" & _
        vbCrLf

        SQLCommand = New SqlCommand(SQLString, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@TemplateName", If(TemplateName, ""))
        ' Only this lookup applies CommandTimeOut; the other account queries keep the default
        ' command timeout.
        SQLCommand.CommandTimeout = CommandTimeOut
        iMailAccountReader = SQLCommand.ExecuteReader

        If iMailAccountReader.HasRows = False Then
            iMailAccountReader.Close()
            Exit Sub
        End If

        iMailAccountReader.Read()
        Try
            SendMail(iMailAccountReader("MailAccountFrom"), iMailAccountReader("MailAccountTo"), MailSubject, MailBody, iMailAccountReader("MailAccountMailServer"), iMailAccountReader("MailAccountUserName"), iMailAccountReader("MailAccountPassword"), False)
        Finally
            iMailAccountReader.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Sends from FromUser to ToUser, resolving bare user names to primary mail addresses in Active
    ''' Directory. It authenticates to the SMTP server as Domain\DomainUser, taken from the
    ''' DomainAccounts row found for the recipient. Failures are logged to the event log and
    ''' rethrown.
    ''' </summary>
    Public Sub SendMailProfessional(ByVal FromUser As String, _
                                     ByVal Domain As String, _
                                     ByVal MailSubject As String, _
                                     ByVal MailBody As String, _
                                     ByVal SLI_ID As String, _
                                     ByVal ToUser As String)

        Dim SQLCommand As SqlCommand
        ' Uses a separate connection rather than the shared SQLDBConnection, and closes it in the
        ' Finally block below.
        Dim SQLDBConnection2 As SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim iMailAccountReader As SqlDataReader
        Dim SQLString As String = ""

        Dim MailServer As String = ""
        Dim MailUserName As String = ""
        Dim MailPassword As String = ""
        Dim MailDomain As String = ""

        Dim ADWeb As New Utilities.AD_WEB
        Dim ADDomainRootEntry As DirectoryEntry = Nothing


        ' A numeric SLI_ID selects the domain account through that SLI's primary employee
        ' template. Any other value looks it up by the recipient's StudieNr in Students.
        If IsNumeric(SLI_ID) Then
            SQLString = vbCrLf & "Select Distinct Domain, DomainUser, DomainPassword, MailServer " & _
                        vbCrLf & "From SLI" & _
                        vbCrLf & "Join ConfigurationTable On (SLI.Primary_Template_Employees = ConfigurationTable.Template)  " & _
                        vbCrLf & "Join DomainAccounts On (ConfigurationTable.FQDNAddUser = DomainAccounts.Domain)  " & _
                        vbCrLf & "Where " & _
                        vbCrLf & "(SLI.ID  = " & SLI_ID & ")" & _
            vbCrLf
        Else
            SQLString = vbCrLf & "Select Distinct Domain, DomainUser, DomainPassword, MailServer " & _
                        vbCrLf & "From Students" & _
                        vbCrLf & "Join DomainAccounts On (Students.UserDomain = DomainAccounts.Domain)  " & _
                        vbCrLf & "Where " & _
                        vbCrLf & "(Students.StudieNr  = @ToUser) " & vbCrLf
        End If

        SQLCommand = New SqlCommand(SQLString, SQLDBConnection2)
        ' The parameter is added on both paths, even though only the Students query refers to
        ' @ToUser.
        SQLCommand.Parameters.AddWithValue("@ToUser", If(ToUser, ""))
        Try
            iMailAccountReader = SQLCommand.ExecuteReader

            ' When no row is found, MailServer, MailDomain and MailUserName are still empty, so
            ' the warning shows those fields blank. The method then returns without throwing.
            If iMailAccountReader.HasRows = False Then
                objEventLog.WriteEntry("Error sending mail. No rows returned - " & vbCrLf & _
                                        "From user - " & FromUser & vbCrLf & _
                                        "To user - " & ToUser & vbCrLf & _
                                        "MailServer - " & MailServer & vbCrLf & _
                                        "Domain and username - " & MailDomain & "\" & MailUserName _
                                       , EventLogEntryType.Warning)
                iMailAccountReader.Close()
                SQLDBConnection2.Close()
                Exit Sub
            End If

            iMailAccountReader.Read()

            MailDomain = iMailAccountReader("Domain")
            MailUserName = iMailAccountReader("DomainUser")
            MailPassword = iMailAccountReader("DomainPassword")
            MailServer = iMailAccountReader("MailServer")

            iMailAccountReader.Close()
        Finally
            ' Also closes the reader when the query or a column read throws.
            SQLDBConnection2.Close()
        End Try

        ' Binds to the sender's domain first. If Domain has no DomainAccounts row, the
        ' ELDANORException from Connect2Domain propagates out of this method.
        ADDomainRootEntry = Connect2Domain(Domain)

        If FromUser.Contains("@") Then
            FromUser = Mid(FromUser, 1, InStr(FromUser, "@") - 1)
        End If

        ' If the lookup fails with ELDANORException, FromUser keeps the bare name, and the block
        ' below turns it into name@Domain.
        Try
            FromUser = ADWeb.GetPrimaryMailAdressNew(FromUser, ADDomainRootEntry)
        Catch exELDANOR As ELDANOR.ELDANORException
            objEventLog.WriteEntry("User " & FromUser & " does not exist in domain: " & Domain, EventLogEntryType.Information)
        End Try


        If FromUser.Contains("@") = False Then
            If Domain.StartsWith("@") = False Then
                FromUser = FromUser & "@" & Domain
            Else
                FromUser = FromUser & Domain
            End If
        End If

        ' A recipient that already contains "@" is used as given. Otherwise it is resolved in the
        ' recipient's mail domain.
        If ToUser.Contains("@") = False Then

            ' Rebinds only when the recipient's domain differs from the sender's, ignoring case.
            ' Otherwise the entry already bound for Domain is reused.
            If Domain.ToLower <> MailDomain.ToLower Then
                ADDomainRootEntry = Connect2Domain(MailDomain)
            End If
            Dim MailAddress = ADWeb.GetPrimaryMailAdressNew(ToUser, ADDomainRootEntry)

            ' A recipient whose directory entry has no primary address stops the method here,
            ' before any SMTP work.
            If MailAddress = "" Then
                Throw New Exception("Error sending mail. To user mail is blank in AD - " & vbCrLf & _
                                    "From user - " & FromUser & vbCrLf & _
                                    "To user - " & ToUser)
            End If
            ToUser = MailAddress
        End If

        Try
            ' CRLFs are removed before the call, so SendMail's CRLF-to-<br> conversion has nothing
            ' to act on. Only explicit HTML breaks in MailBody survive. ThrowError True lets the
            ' failure reach the Catch below.
            SendMail(FromUser, ToUser, MailSubject, Replace(MailBody, vbCrLf, ""), MailServer, MailDomain & "\" & MailUserName, MailPassword, True)
        Catch ex As Exception
            ' String.Join over the single exception writes its full ToString text, including the
            ' stack trace, after the message fields.
            objEventLog.WriteEntry("Error sending mail - " & ex.Message & vbCrLf & _
                                   "From user : " & FromUser & vbCrLf & _
                                   "To user : " & ToUser & vbCrLf & _
                                   "Mail server : " & MailServer & vbCrLf & _
                                   "Message subject : " & MailSubject & vbCrLf & _
                                   "Message body : " & MailBody & vbCrLf & _
                                   String.Join(vbCrLf, ex) _
                                   , EventLogEntryType.Error)
            Throw
        End Try


    End Sub
    ''' <summary>
    ''' Sends one HTML message. The body is normalised so that each CRLF renders as exactly one
    ''' &lt;br&gt;. Line breaks are stripped from the subject. If any of body, server, recipient or
    ''' sender is empty, it returns without sending or logging.
    ''' </summary>
    Public Sub SendMail(ByVal FromUser As String, _
                                ByVal ToUser As String, _
                                ByVal MessageSubject As String, _
                                ByVal MessageBody As String, _
                                ByVal MailServer As String, _
                                ByVal MailUserName As String, _
                                ByVal MailPassword As String, _
                                ByVal ThrowError As Boolean)

        If MessageBody = "" Or MailServer = "" Or ToUser = "" Or FromUser = "" Then Exit Sub

        ' The three break-then-CRLF patterns are collapsed before the general CRLF rule runs.
        ' Reversing the order would turn "<br>" & vbCrLf into "<br><br>". "<br />" and "</br>"
        ' followed by CRLF also become "<br>".
        MessageBody = Replace(MessageBody, "<br>" & vbCrLf, "<br>")
        MessageBody = Replace(MessageBody, "<br />" & vbCrLf, "<br>")
        MessageBody = Replace(MessageBody, "</br>" & vbCrLf, "<br>")
        MessageBody = Replace(MessageBody, vbCrLf, "<br>")

        ' MailMessage does not accept a subject containing CR or LF. The final Replace also drops
        ' a literal backslash-r-backslash-n text sequence.
        MessageSubject = MessageSubject.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "").Replace("\r\n", "")


        ' The MailMessage constructor runs outside the Try, so an invalid address throws to the
        ' caller even when ThrowError is False.
        Dim mail As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage(FromUser, ToUser, MessageSubject, MessageBody)
        Dim smtpServer As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient
        mail.IsBodyHtml = True

        Try
            smtpServer.Port = 25
            smtpServer.Credentials = New System.Net.NetworkCredential(MailUserName, MailPassword)


            smtpServer.Host = MailServer
            smtpServer.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            smtpServer.Send(mail)

        Catch ex As Exception
            ' With ThrowError True the exception is rethrown unlogged, and the caller is left to
            ' report it.
            If ThrowError = True Then
                Throw

            End If

            ' The logged text adds the inner exception's message only when it differs from the
            ' outer one, which avoids the same line appearing twice.
            If UseLogFile = True Then
                Write2LogFile("(" & MethodBase.GetCurrentMethod().Name & ") Error", ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), False)
            Else
                objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod().Name & ") " & ScriptName & " Error" & vbCrLf & ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), EventLogEntryType.Error)
            End If

        Finally
            ' Both objects are disposed whether or not the send succeeded or was rethrown.
            mail.Dispose()
            smtpServer.Dispose()
        End Try


    End Sub
    ''' <summary>
    ''' Same cleanup, send and error handling as the string-based SendMail. Log entries carry this
    ''' method's own name.
    ''' </summary>
    Public Sub SendMailGetPicturePath(ByVal FromUser As String, _
                                ByVal ToUser As String, _
                                ByVal MessageSubject As String, _
                                ByVal MessageBody As String, _
                                ByVal MailServer As String, _
                                ByVal MailUserName As String, _
                                ByVal MailPassword As String, _
                                ByVal ThrowError As Boolean)

        If MessageBody = "" Or MailServer = "" Or ToUser = "" Or FromUser = "" Then Exit Sub

        MessageBody = Replace(MessageBody, "<br>" & vbCrLf, "<br>")
        MessageBody = Replace(MessageBody, "<br />" & vbCrLf, "<br>")
        MessageBody = Replace(MessageBody, "</br>" & vbCrLf, "<br>")
        MessageBody = Replace(MessageBody, vbCrLf, "<br>")

        MessageSubject = MessageSubject.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "").Replace("\r\n", "")


        Dim mail As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage(FromUser, ToUser, MessageSubject, MessageBody)
        Dim smtpServer As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient
        mail.IsBodyHtml = True

        Try
            smtpServer.Port = 25
            smtpServer.Credentials = New System.Net.NetworkCredential(MailUserName, MailPassword)


            smtpServer.Host = MailServer
            smtpServer.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            smtpServer.Send(mail)

        Catch ex As Exception
            If ThrowError = True Then
                Throw
            End If

            If UseLogFile = True Then
                Write2LogFile("(" & MethodBase.GetCurrentMethod().Name & ") Error", ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), False)
            Else
                objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod().Name & ") " & ScriptName & " Error" & vbCrLf & ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), EventLogEntryType.Error)
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Sends the body and subject exactly as given, with no line-break conversion or subject
    ''' cleanup. The body is still marked as HTML. The empty-argument guard and the ThrowError
    ''' handling match SendMail.
    ''' </summary>
    Public Sub SendMail_MergeLetter(ByVal FromUser As String, _
                                ByVal ToUser As String, _
                                ByVal MessageSubject As String, _
                                ByVal MessageBody As String, _
                                ByVal MailServer As String, _
                                ByVal MailUserName As String, _
                                ByVal MailPassword As String, _
                                ByVal ThrowError As Boolean)

        If MessageBody = "" Or MailServer = "" Or ToUser = "" Or FromUser = "" Then Exit Sub
        Dim mail As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage(FromUser, ToUser, MessageSubject, MessageBody)
        Dim smtpServer As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient
        mail.IsBodyHtml = True

        Try
            smtpServer.Port = 25
            smtpServer.Credentials = New System.Net.NetworkCredential(MailUserName, MailPassword)


            smtpServer.Host = MailServer
            smtpServer.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            smtpServer.Send(mail)

        Catch ex As Exception

            If ThrowError = True Then Throw


            If UseLogFile = True Then
                Write2LogFile("(" & MethodBase.GetCurrentMethod().Name & ") Error", ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), False)
            Else
                objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod().Name & ") " & ScriptName & " Error" & vbCrLf & ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), EventLogEntryType.Error)
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Sends a MailMessage the caller has already built. The message's IsBodyHtml is forced to True
    ''' on the caller's object. Note the parameter order: user name, then server, then password,
    ''' which differs from the other SendMail overload.
    ''' </summary>
    Public Sub SendMail(ByVal Email As System.Net.Mail.MailMessage, _
                        ByVal MailUserName As String, _
                        ByVal MailServer As String, _
                        ByVal MailPassword As String)

        Dim smtpServer As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient
        Email.IsBodyHtml = True

        Try
            smtpServer.Port = 25
            smtpServer.Credentials = New System.Net.NetworkCredential(MailUserName, MailPassword)
            smtpServer.Host = MailServer
            smtpServer.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            smtpServer.Send(Email)

        Catch ex As Exception
            ' Unlike the other senders, this overload always logs the failure and then rethrows
            ' it. There is no ThrowError switch.
            If UseLogFile = True Then
                Write2LogFile("(" & MethodBase.GetCurrentMethod().Name & ") Error", ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), False)
            Else
                objEventLog.WriteEntry("(" & MethodBase.GetCurrentMethod().Name & ") " & ScriptName & " Error" & vbCrLf & ex.Message & If(ex.InnerException Is Nothing, "", If(ex.InnerException.Message = ex.Message, "", vbCrLf & "InnerException = " & ex.InnerException.Message)), EventLogEntryType.Error)
            End If

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns a root entry for the domain, bound with the account stored for it in DomainAccounts.
    ''' Throws ELDANORException when the domain has no row there.
    ''' </summary>
    Public Function Connect2Domain(ByVal Domain As String) As DirectoryEntry

        Dim SQLString As String = ""
        Dim SQLCommand As SqlCommand
        Dim SQLDBConnection2 As SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim iDomainAccountsReader As SqlDataReader

        Dim DomainUser As String = ""
        Dim DomainPassword As String = ""

        Dim ADDomainRootEntry As DirectoryEntry = Nothing
        Dim SchemaClassName As String

        Try

            SQLString = "Select Domain, DomainUser, DomainPassword from DomainAccounts Where (Domain = @Domain)"
            SQLCommand = New SqlCommand(SQLString, SQLDBConnection2)
            ' Only the first matching row is read. A Nothing domain is looked up as an empty
            ' string.
            SQLCommand.Parameters.AddWithValue("@Domain", If(Domain, ""))
            iDomainAccountsReader = SQLCommand.ExecuteReader

            If iDomainAccountsReader.HasRows = False Then
                iDomainAccountsReader.Close()
                Throw New ELDANOR.ELDANORException("Domain not found in ELDANOR Domains table", Nothing, ELDANOR.ELDANORExceptionCode.Domain_does_not_exist_in_ELDANOR)
            End If

            iDomainAccountsReader.Read()

            DomainUser = iDomainAccountsReader("DomainUser")
            DomainPassword = iDomainAccountsReader("DomainPassword")

            iDomainAccountsReader.Close()

            ' Binds as Domain\DomainUser against the domain's default naming context.
            ADDomainRootEntry = New DirectoryEntry("LDAP://" & Domain, Domain & "\" & DomainUser, DomainPassword)

            SchemaClassName = ADDomainRootEntry.SchemaClassName.ToString ' dette feiler ved feil crenentials (pga native object)
        Finally
            SQLDBConnection2.Close()
        End Try


        Return ADDomainRootEntry


    End Function

    ''' <summary>
    ''' Builds an empty DataTable whose columns mirror a SQL Server table's non-identity columns, in
    ''' ordinal order. Each column gets its nullability, a mapped .NET type, a length limit, and a
    ''' default parsed from the column default text. Names in ExcludedColumns are skipped, matched
    ''' without regard to case.
    ''' </summary>
    Public Function GetTable(ByVal TableName As String, Optional ByVal ExcludedColumns() As String = Nothing) As DataTable

        Dim SQLString As String = ""
        Dim SQLCommand As SqlCommand
        Dim iDataSet As DataSet
        Dim iDataAdapter As SqlDataAdapter

        Dim DefaultIsNull As Boolean = False
        Dim Column As DataRow
        Dim iNewTable As DataTable
        Dim iNewTableColumn As DataColumn

        If ExcludedColumns Is Nothing Then ExcludedColumns = New String() {}

        ' The outer query lists the table's columns. The Not In subquery removes identity columns
        ' of base tables that have an identity seed, so identity values are never part of the
        ' returned table.
        SQLString = vbCrLf & "select column_name, IS_NULLABLE, data_type, CHARACTER_MAXIMUM_LENGTH, COLUMN_DEFAULT" & vbCrLf & _
                     "from INFORMATION_SCHEMA.COLUMNS" & vbCrLf & _
                     "where " & vbCrLf & _
                    "table_name = @TableName " & vbCrLf & _
                    "And column_name Not In (" & vbCrLf & _
                    "select syscolumns.name" & vbCrLf & _
                    "from" & vbCrLf & _
                    "sysobjects inner join syscolumns on sysobjects.id = syscolumns.id" & vbCrLf & _
                    "where" & vbCrLf & _
                    "columnproperty(sysobjects.id, syscolumns.name, 'isIdentity') = 1" & vbCrLf & _
                    "and objectproperty(sysobjects.id, 'isTable') = 1" & vbCrLf & _
                    "and sysobjects.name = @TableName" & vbCrLf & _
                    "and sysobjects.name In (" & vbCrLf & _
                    "SELECT TABLE_NAME" & vbCrLf & _
                    "FROM INFORMATION_SCHEMA.TABLES" & vbCrLf & _
                    "WHERE " & vbCrLf & _
                    "(TABLE_TYPE = 'BASE TABLE')" & vbCrLf & _
                    "And (IDENT_SEED(TABLE_NAME) Is Not Null)" & vbCrLf & _
                    "And (Lower(TABLE_NAME) = Lower(@TableName)) " & vbCrLf & _
                    "))" & vbCrLf & _
                    "order by ordinal_position " & vbCrLf


        SQLCommand = New SqlCommand(SQLString, SQLDBConnection)
        SQLCommand.Parameters.AddWithValue("@TableName", If(TableName, ""))
        iDataSet = New DataSet
        iDataAdapter = New SqlDataAdapter(SQLCommand)
        iDataAdapter.Fill(iDataSet)

        ' No rows means either an unknown table name or a table whose every column is an identity
        ' column. ExcludedColumns are filtered later, so excluding every column returns an empty
        ' table rather than throwing.
        If iDataSet.Tables(0).Rows.Count = 0 Then
            Throw New Exception("Error getting table columns from " & TableName)
        End If

        iNewTable = New DataTable

        For Each Column In iDataSet.Tables(0).Rows

            If ExcludedColumns.Contains(CStr(Column("column_name")), StringComparer.OrdinalIgnoreCase) Then Continue For

            ' DefaultIsNull is recomputed for each row, so one column's default state cannot leak
            ' into the next.
            If Column("COLUMN_DEFAULT") Is DBNull.Value Then
                DefaultIsNull = True
            Else
                DefaultIsNull = False
            End If

            iNewTableColumn = New DataColumn
            iNewTableColumn.ColumnName = Column("column_name")

            Dim iColumnAllowNull As String = Column("IS_NULLABLE").ToString.ToLower

            ' Any value other than "no" or "yes" leaves AllowDBNull at the DataColumn default.
            Select Case iColumnAllowNull
                Case "no"
                    iNewTableColumn.AllowDBNull = False
                Case "yes"
                    iNewTableColumn.AllowDBNull = True
                Case Else
            End Select

            ' Types not listed below, such as bigint or decimal, still get a column but keep
            ' DataColumn's default String type and no default value.
            Dim typeName As String = Column("Data_Type").ToString.ToLower

            Select Case typeName
                Case "bit"
                    iNewTableColumn.DataType = GetType(Boolean)

                    If DefaultIsNull = False Then

                        ' SQL Server stores defaults with their parentheses. "((0))" or
                        ' "('false')" gives False; "((1))" or "('true')" gives True. Any other
                        ' text leaves no default.
                        Select Case Column("COLUMN_DEFAULT").ToString.ToLower
                            Case "('false')", "((0))"
                                iNewTableColumn.DefaultValue = False
                            Case "('true')", "((1))"
                                iNewTableColumn.DefaultValue = True
                            Case Else
                        End Select

                    End If


                Case "datetime", "datetime2"
                    iNewTableColumn.DataType = GetType(DateTime)
                Case "time"
                    iNewTableColumn.DataType = GetType(TimeSpan)
                Case "date"
                    iNewTableColumn.DataType = GetType(DateTime)
                Case "nvarchar", "varchar"
                    iNewTableColumn.DataType = GetType(String)
                    ' For nvarchar(max) and varchar(max) the schema reports -1, which
                    ' DataColumn.MaxLength accepts as no limit.
                    iNewTableColumn.MaxLength = Column("CHARACTER_MAXIMUM_LENGTH")
                    If DefaultIsNull = False Then
                        Dim iColDefValue As String = Column("COLUMN_DEFAULT")
                        ' Strips the quoting SQL Server stores around string literals. "(N'abc')"
                        ' loses "(N'" and then "')", leaving "abc". "('abc')" gives "abc" the same
                        ' way. Any other form, such as a function call, loses only its outer
                        ' parentheses.
                        If iColDefValue.StartsWith("(N'") Then
                            iColDefValue = iColDefValue.Remove(0, 3)
                            iColDefValue = iColDefValue.Remove(iColDefValue.Length - 2, 2)
                        ElseIf iColDefValue.StartsWith("('") Then
                            iColDefValue = iColDefValue.Remove(0, 2)
                            iColDefValue = iColDefValue.Remove(iColDefValue.Length - 2, 2)
                        Else
                            iColDefValue = iColDefValue.Remove(0, 1)
                            iColDefValue = iColDefValue.Remove(iColDefValue.Length - 1, 1)
                        End If
                        iNewTableColumn.DefaultValue = iColDefValue
                    End If
                Case "int"
                    iNewTableColumn.DataType = GetType(Int32)
                    If DefaultIsNull = False Then
                        ' "((5))" becomes the text "5". A default without doubled parentheses is
                        ' assigned unchanged.
                        If InStr(Column("COLUMN_DEFAULT").ToString.ToLower, "((") Then
                            iNewTableColumn.DefaultValue = Column("COLUMN_DEFAULT").ToString.Replace("((", "").Replace("))", "")
                        Else
                            iNewTableColumn.DefaultValue = Column("COLUMN_DEFAULT")
                        End If
                    End If
                Case "char"
                    iNewTableColumn.DataType = GetType(String)
                    ' The length the column declares, as for nvarchar and varchar.
                    iNewTableColumn.MaxLength = Column("CHARACTER_MAXIMUM_LENGTH")
                Case Else
            End Select

            ' Every column read from the schema and not excluded is added, even one whose type
            ' fell to the Case Else branch.
            iNewTable.Columns.Add(iNewTableColumn)
        Next



        Return iNewTable

    End Function

End Class

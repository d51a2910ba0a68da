Imports System.Reflection
Imports ELDANOR

Partial Public Class UserManagement

#Region "Generate password"

    ''' <summary>
    ''' Builds the password one character at a time, each drawn from PasswordRandomCustom by four
    ''' fresh bytes from the cryptographic generator. A character that appears several times in
    ''' PasswordRandomCustom is picked proportionally more often.
    ''' </summary>
    Public Function GenerateCustomPassword(PasswordRandomCustomLength As Integer, PasswordRandomCustom As String) As String
        Dim Password As String = ""
        ' A zero or negative length returns "" before the alphabet is checked, so an empty
        ' alphabet throws only when characters are actually requested.
        If PasswordRandomCustomLength < 1 Then
            Return ""
        Else
            If PasswordRandomCustom = "" Then Throw New Exception("String containing the characters to use is blank")
            Dim RandomBytes(3) As Byte
            Using RandomGenerator As New Security.Cryptography.RNGCryptoServiceProvider
                For i As Integer = 0 To PasswordRandomCustomLength - 1
                    RandomGenerator.GetBytes(RandomBytes)
                    ' The four bytes are read as an unsigned 32-bit value and reduced modulo the
                    ' alphabet length, giving a zero-based index into the string. With a
                    ' 62-character alphabet and a value of 1000, 1000 Mod 62 = 8, so the ninth
                    ' character is appended.
                    Password += CStr(PasswordRandomCustom(CInt(BitConverter.ToUInt32(RandomBytes, 0) Mod CUInt(Len(PasswordRandomCustom)))))
                Next
            End Using
            Threading.Thread.Sleep(1)
            Return Password
        End If
    End Function

    ''' <summary>
    ''' Turns each character into its Asc code and joins the codes with single spaces, so "ab"
    ''' becomes "97 98". An empty password gives "". DeCryptPasswordFromDBString reverses this and
    ''' then applies CryptVBS. A value therefore round-trips only if it was passed through CryptVBS
    ''' with EnCryptedKey before being given to this method.
    ''' </summary>
    Public Function EnCryptPasswordToDBString(Password As String) As String
        Dim EnCryptedPassword As String = ""
        For i As Integer = 0 To Len(Password) - 1
            EnCryptedPassword = EnCryptedPassword & " " & Asc(Password(i))
        Next
        ' Every code is prefixed with a space, so Trim only removes the one leading space left by
        ' the first iteration.
        EnCryptedPassword = Trim(EnCryptedPassword)
        Return EnCryptedPassword
    End Function

    ''' <summary>
    ''' Looks up the user's stored row in Passwords and returns it decoded through
    ''' DeCryptPasswordFromDBString. The connection used must already be open, because ExecuteReader
    ''' is called on it directly.
    ''' </summary>
    Public Function GetDeCryptedPassword(UserName As String, ThrowException As Boolean, Optional ByRef LocalSQLDBConnection As SqlClient.SqlConnection = Nothing) As String
        Dim SqlStr As String = ""
        Dim cmd As SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim DeCryptedPassword As String = ""
        SqlStr = "Select * from Passwords Where (UserName = @UserName)"
        ' A caller-supplied connection takes precedence; otherwise the shared SQLDBConnection is
        ' used.
        cmd = New SqlClient.SqlCommand(SqlStr, If(LocalSQLDBConnection Is Nothing, SQLDBConnection, LocalSQLDBConnection))
        cmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
        cmd.CommandTimeout = CommandTimeOut
        DataReader = cmd.ExecuteReader
        ' With ThrowException False an unknown user returns "". An existing user whose stored
        ' value is empty also returns "", so the two cases look the same to the caller.
        If Not DataReader.HasRows Then
            DataReader.Close()
            If ThrowException Then Throw New ELDANORException("User not found", Nothing, ELDANORExceptionCode.UserNotFound)
            Return ""
        Else
            ' Only the first matching row is read, so duplicate user names resolve to whichever
            ' row the server returns first.
            DataReader.Read()
            Dim EnCryptedPassword As String = CStr(DataReader.Item("Password"))
            ' The reader is closed before decoding so the connection is free for the caller's next
            ' command.
            DataReader.Close()
            DeCryptedPassword = DeCryptPasswordFromDBString(EnCryptedPassword)
            Return DeCryptedPassword
        End If
    End Function

    ''' <summary>
    ''' Reverses EnCryptPasswordToDBString and then undoes the character mixing with CryptVBS under
    ''' EnCryptedKey. Empty input short-circuits to "".
    ''' </summary>
    Public Function DeCryptPasswordFromDBString(EnCryptedPassword As String) As String
        Dim Password As String = ""
        If EnCryptedPassword = "" Then
            Return ""
        Else
            ' Each space-separated token must be an integer, or CInt throws. For example, "97 98"
            ' gives the characters "a" and "b" before CryptVBS runs.
            Dim CharCodes() As String = Split(Trim(EnCryptedPassword), " ")
            For Each CharCode As String In CharCodes
                Dim Code As Integer = CInt(CharCode)
                Password += CStr(Chr(Code))
            Next
            ' CryptVBS XORs each character with a key character chosen only by its position.
            ' Applying it twice with the same key therefore restores the original text, and that
            ' is what makes this call the inverse of the encoding step.
            Return CStr(CryptVBS(Password, EnCryptedKey))
        End If
    End Function

    ''' <summary>
    ''' XORs each character code with a key character and returns the result as a String boxed in
    ''' Object. The key must be non-empty, because KeyLen is used as a divisor.
    ''' </summary>
    Public Function CryptVBS(Text As String, Key As String) As Object
        Dim KeyLen, i, KeyPos As Integer
        Dim Result As String = ""
        KeyLen = Len(Key)
        Dim NewChar, KeyChar, TextChar, CurrentChar As String
        For i = 1 To Len(Text)
            ' KeyPos advances by two each character, modulo the key length, and the 1-based key
            ' character read is KeyPos + 2. With a 10-character key, the positions read are 4, 6,
            ' 8, 10, 2, 4 and so on.
            KeyPos = (KeyPos + 2) Mod KeyLen
            CurrentChar = Mid(Text, i, 1)
            TextChar = CStr(Asc(CurrentChar))
            KeyChar = CStr(Asc(Mid(Key, KeyPos + 2, 1)))
            ' Asc and Chr go through the current ANSI code page, so characters outside it may not
            ' come back unchanged.
            NewChar = CStr(Chr(CInt(CLng(TextChar) Xor CLng(KeyChar))))
            Result += NewChar
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Produces a password whose length lies between minLength and maxLength. The password mixes
    ''' the four character groups evenly, and within a group a character does not repeat until every
    ''' character of that group has been used. The Nothing result for an invalid range has to be
    ''' handled by callers.
    ''' </summary>
    Public Function GenerateRandomStrongPassword(minLength As Integer, maxLength As Integer) As String
        Dim Password As String
        If minLength <= 0 Or maxLength <= 0 Or minLength > maxLength Then Return Nothing
        ' ToCharArray gives new arrays, so the swaps below reorder only these local copies, never
        ' the group constants.
        Dim CharGroups As Char()() = New Char()() {PASSWORD_CHARS_LCASE.ToCharArray(), PASSWORD_CHARS_UCASE.ToCharArray(), PASSWORD_CHARS_NUMERIC.ToCharArray(), PASSWORD_CHARS_SPECIAL.ToCharArray()}
        Dim CharsLeftInGroup(CharGroups.Length - 1) As Integer
        Dim i As Integer
        For i = 0 To CharsLeftInGroup.Length - 1
            CharsLeftInGroup(i) = CharGroups(i).Length
        Next
        Dim LeftGroupsOrder(CharGroups.Length - 1) As Integer
        For i = 0 To LeftGroupsOrder.Length - 1
            LeftGroupsOrder(i) = i
        Next
        Dim RandomBytes(3) As Byte
        Using Rng As New Security.Cryptography.RNGCryptoServiceProvider
            Rng.GetBytes(RandomBytes)
        End Using
        ' The high byte is masked to seven bits so the combined seed fits a non-negative Integer,
        ' between 0 and Int32.MaxValue.
        Dim Seed As Integer = (RandomBytes(0) And 127) << 24 Or CInt(RandomBytes(1)) << 16 Or CInt(RandomBytes(2)) << 8 Or RandomBytes(3)
        Dim RandomGenerator As New Random(Seed)
        Dim PasswordChars As Char() = Nothing
        ' When the bounds differ, Next returns a value from minLength - 1 to maxLength - 1, which
        ' is used as the array's upper bound. With 8 and 10 this gives lengths 8, 9 or 10.
        If minLength < maxLength Then
            PasswordChars = New Char(RandomGenerator.Next(minLength - 1, maxLength)) {}
        Else
            PasswordChars = New Char(minLength - 1) {}
        End If
        Dim NextCharIdx, NextGroupIdx, NextLeftGroupsOrderIdx, LastCharIdx, LastLeftGroupsOrderIdx As Integer
        LastLeftGroupsOrderIdx = LeftGroupsOrder.Length - 1
        ' Groups are drawn from the front of LeftGroupsOrder, and each drawn group is swapped to
        ' the LastLeftGroupsOrderIdx slot, which then shrinks. Each run of four characters
        ' starting at index 0 therefore takes one character from every group. A 6-character
        ' password gets one of each group, plus two characters from two different groups.
        For i = 0 To PasswordChars.Length - 1
            If LastLeftGroupsOrderIdx = 0 Then
                NextLeftGroupsOrderIdx = 0
            Else
                NextLeftGroupsOrderIdx = RandomGenerator.Next(0, LastLeftGroupsOrderIdx)
            End If
            NextGroupIdx = LeftGroupsOrder(NextLeftGroupsOrderIdx)
            ' The same shrinking-swap scheme runs inside each group. The chosen character moves
            ' past the live range, so it is not picked again until the count resets.
            LastCharIdx = CharsLeftInGroup(NextGroupIdx) - 1
            If LastCharIdx = 0 Then
                NextCharIdx = 0
            Else
                NextCharIdx = RandomGenerator.Next(0, LastCharIdx + 1)
            End If
            PasswordChars(i) = CharGroups(NextGroupIdx)(NextCharIdx)
            ' When the last unused character of a group has been taken, the group's count returns
            ' to its full length, and a new round over that group starts.
            If LastCharIdx = 0 Then
                CharsLeftInGroup(NextGroupIdx) = CharGroups(NextGroupIdx).Length
            Else
                If LastCharIdx <> NextCharIdx Then
                    Dim TempChar As Char = CharGroups(NextGroupIdx)(LastCharIdx)
                    CharGroups(NextGroupIdx)(LastCharIdx) = CharGroups(NextGroupIdx)(NextCharIdx)
                    CharGroups(NextGroupIdx)(NextCharIdx) = TempChar
                End If
                CharsLeftInGroup(NextGroupIdx) -= 1
            End If
            ' When the round over the groups ends, all four groups become available again. Their
            ' current order in LeftGroupsOrder carries over into the next round.
            If LastLeftGroupsOrderIdx = 0 Then
                LastLeftGroupsOrderIdx = LeftGroupsOrder.Length - 1
            Else
                If LastLeftGroupsOrderIdx <> NextLeftGroupsOrderIdx Then
                    Dim TempIndex As Integer = LeftGroupsOrder(LastLeftGroupsOrderIdx)
                    LeftGroupsOrder(LastLeftGroupsOrderIdx) = LeftGroupsOrder(NextLeftGroupsOrderIdx)
                    LeftGroupsOrder(NextLeftGroupsOrderIdx) = TempIndex
                End If
                LastLeftGroupsOrderIdx -= 1
            End If
        Next
        Password = New String(PasswordChars)
        Return Password
    End Function

    ''' <summary>
    ''' Replaces the user's saved initial password and copies it to the Students row in one
    ''' transaction on a connection of its own, which is closed in Finally even if the batch fails.
    ''' </summary>
    Public Sub SaveInitialPassword(UserName As String, Domain As String, Password As String)
        Dim SqlConnection As SqlClient.SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim SqlStr As String = ""
        ' Quotes are doubled in every value because the statements are built as literal SQL text.
        ' The delete before the insert replaces any earlier row for the same user and domain.
        SqlStr = "Delete UserInitialPasswords Where (UserName = '" & UserName.Replace("'", "''") & "') And (Domain = '" & Domain.Replace("'", "''") & "')" & vbNewLine
        SqlStr += "Insert Into UserInitialPasswords (UserName, Domain, Password) Values ('" & UserName.Replace("'", "''") & "', '" & Domain.Replace("'", "''") & "', '" & Password.Replace("'", "''") & "')" & vbNewLine
        SqlStr += "Update Students Set InitialPassword = '" & Password.Replace("'", "''") & "' Where (StudieNr = '" & UserName.Replace("'", "''") & "') And (UserDomain = '" & Domain.Replace("'", "''") & "')" & vbNewLine
        ' XACT_ABORT makes any failing statement roll the whole transaction back.
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SET XACT_ABORT ON BEGIN TRANSACTION " & vbNewLine & SqlStr & vbNewLine & " If (@@ERROR <> 0) Begin ROLLBACK TRANSACTION Return End COMMIT;", SqlConnection)
        cmd.CommandTimeout = CommandTimeOut
        Try
            cmd.ExecuteNonQuery()
        Finally
            SqlConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Removes the saved initial password and clears the copy in Students, as one batch passed to
    ''' PerformSQLNewConnectionNoErrorHandling.
    ''' </summary>
    Public Sub DeleteSavedInitialPassword(UserName As String, Domain As String)
        Dim SbSqlStr As New System.Text.StringBuilder
        SbSqlStr.AppendLine("Delete UserInitialPasswords Where (UserName = '" & UserName.Replace("'", "''") & "') And (Domain = '" & Domain.Replace("'", "''") & "')")
        ' The Students value is cleared only when the student's primary template has a
        ' PasswordComboBox other than 'UNI-C Initial password'. For templates with that setting,
        ' InitialPassword is kept.
        SbSqlStr.AppendLine("Update Students Set InitialPassword = Null From Students, ConfigurationTable Where (Students.PrimaryTemplate = ConfigurationTable.Template) And (ConfigurationTable.PasswordComboBox <> 'UNI-C Initial password') And (StudieNr = '" & UserName.Replace("'", "''") & "') And (UserDomain = '" & Domain.Replace("'", "''") & "')")
        PerformSQLNewConnectionNoErrorHandling(SbSqlStr)

    End Sub

    ''' <summary>
    ''' Records a password change through the stored procedure SPSavePasswordChange on the caller's
    ''' connection, which must be open. IgnoreSystemName is passed as its display name.
    ''' </summary>
    Public Function InsertPasswordIntoDB(UserName As String, Password As String, PwdChangedDato As DateTime, ByRef NewSQLConnection As SqlClient.SqlConnection, Write2Log As Boolean, IgnoreSystemName As Common.PasswordSystemsName) As Boolean
        Dim SystemName As String = ""
        Try
            ' None, and any value not listed, sends an empty system name.
            Select Case IgnoreSystemName
                Case Common.PasswordSystemsName.None
                    SystemName = ""
                Case Common.PasswordSystemsName.ActiveDirectory
                    SystemName = "Active Directory"
                Case Common.PasswordSystemsName.UNIC
                    SystemName = "UNI-C"
                Case Common.PasswordSystemsName.Office365
                    SystemName = "Office 365"
                Case Common.PasswordSystemsName.Fronter
                    SystemName = "Fronter"
                Case Common.PasswordSystemsName.Lectio
                    SystemName = "Lectio"
                Case Common.PasswordSystemsName.GoogleApps
                    SystemName = "GoogleApps"
                Case Common.PasswordSystemsName.ELDANORServers
                    SystemName = "ELDANOR Server"
            End Select

            Dim sqlcmd As New SqlClient.SqlCommand("SPSavePasswordChange")
            sqlcmd.CommandType = CommandType.StoredProcedure
            sqlcmd.Connection = NewSQLConnection
            sqlcmd.CommandTimeout = 60
            sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar, 50))
            sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@Password", SqlDbType.NVarChar, 100))
            sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@ChangedDateTime", SqlDbType.DateTime))
            sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@IgnoreSystemName", SqlDbType.NVarChar, 100))
            sqlcmd.Parameters("@UserName").Value = UserName
            sqlcmd.Parameters("@Password").Value = Password
            sqlcmd.Parameters("@ChangedDateTime").Value = ConvertDateToSQLDefaultString(PwdChangedDato)
            sqlcmd.Parameters("@IgnoreSystemName").Value = SystemName
            sqlcmd.ExecuteNonQuery()
            sqlcmd.Dispose()
        Catch ex As SqlClient.SqlException
            ' Only SQL errors are handled here; any other exception propagates unchanged. The
            ' errors are checked in order, and the first one whose text is not the "password was
            ' the same" message is logged and rethrown as a plain Exception, which ends the loop.
            For Each err As SqlClient.SqlError In ex.Errors
                ' This case is logged as information and swallowed, so the method still returns
                ' True.
                If err.Message.ToLower.Contains("password was the same") Then
                    If Write2Log Then Write2LogFile("(" & MethodBase.GetCurrentMethod.Name & ") Username = " & UserName, err.Message, False)
                    Exit For
                End If
                If Write2Log Then Write2LogFile("(" & MethodBase.GetCurrentMethod.Name & ") SQL error - Set user password. Username = " & UserName, err.Message, True)
                If ex.InnerException IsNot Nothing Then Throw New Exception(ex.Message, ex.InnerException) Else Throw New Exception(ex.Message)
            Next
        End Try
        ' True is the only value returned; every failure other than the swallowed case surfaces as
        ' an exception.
        Return True
    End Function

    ''' <summary>
    ''' Fills ImportFromDB_Aktivitet_Web from the staged activities on the shared connection, using
    ''' two inserts that differ only in how the access group is set.
    ''' </summary>
    Public Sub Insert_ImportFromDB_Aktivitet_Web()
        Dim SqlStr As String = ""
        Write2LogFile("(" & MethodBase.GetCurrentMethod.Name & ")", "", False)
        ' The first insert covers templates with a non-empty ActivitiesADGroupName and takes the
        ' group from the template. The second insert writes '' for templates whose name is ''. A
        ' null name satisfies neither condition, so those activities are not inserted. An activity
        ' used by templates with different groups gets one row per group.
        SqlStr = vbNewLine & "Insert Into ImportFromDB_Aktivitet_Web (Aktivitet, ActivityDisplayName, Betegnelse, Kort_Betegnelse, AccessGroup) Select Distinct ImportFromDB_Aktivitet.Aktivitet, ImportFromDB_Aktivitet.ActivityDisplayName, ImportFromDB_Aktivitet.Betegnelse, ImportFromDB_Aktivitet.Kort_Betegnelse, ConfigurationTable.ActivitiesADGroupName As AccessGroup FROM ImportFromDB_Aktivitet, ImportFromDB, ConfigurationTable Where (ImportFromDB_Aktivitet.Aktivitet = ImportFromDB.Aktivitet) And (ConfigurationTable.Template = ImportFromDB.Template) And (ConfigurationTable.ActivitiesADGroupName <> '')"
        SqlStr += vbNewLine & "Insert Into ImportFromDB_Aktivitet_Web (Aktivitet, ActivityDisplayName, Betegnelse, Kort_Betegnelse, AccessGroup) Select Distinct ImportFromDB_Aktivitet.Aktivitet, ImportFromDB_Aktivitet.ActivityDisplayName, ImportFromDB_Aktivitet.Betegnelse, ImportFromDB_Aktivitet.Kort_Betegnelse, '' As AccessGroup FROM ImportFromDB_Aktivitet, ImportFromDB, ConfigurationTable Where (ImportFromDB_Aktivitet.Aktivitet = ImportFromDB.Aktivitet) And (ConfigurationTable.Template = ImportFromDB.Template) And (ConfigurationTable.ActivitiesADGroupName = '')" & vbNewLine
        Dim cmd As New SqlClient.SqlCommand(SqlStr, SQLDBConnection)
        cmd.CommandTimeout = CommandTimeOut
        cmd.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Builds one insert per template and activity-name row, runs the inserts in batches, and then
    ''' fills ADRunTemplate on the inserted activities.
    ''' </summary>
    Public Sub Insert_ImportFromDB_Aktivitet()
        Dim SqlStr As String = ""
        Dim StartDate, EndDate As String
        StartDate = "" : EndDate = ""
        Dim DataReader As SqlClient.SqlDataReader
        Dim InsertCommand As New System.Text.StringBuilder
        Dim MaxRowCounter As Integer = 0
        Write2LogFile("(" & MethodBase.GetCurrentMethod.Name & ")", "", False)

        ' The left join gives one row per configured activity name of a template, or a single row
        ' with '' when the template has none. A template with several names therefore contributes
        ' several inserts.
        SqlStr = vbNewLine & "Select Distinct ConfigurationTable.Number, ConfigurationTable.Template, ActivitySettings.ActivitiesCreateBeforeStart, ActivitySettings.ActivitiesKeepAliveAfterEnd, IsNull(TemplateActivities.ActivityName, '') As ActivityName" & vbNewLine
        SqlStr += "From" & vbNewLine
        SqlStr += "ConfigurationTable" & vbNewLine
        SqlStr += "Join ActivitySettings On (ConfigurationTable.ActivitySettings_ID = ActivitySettings.ID)" & vbNewLine
        SqlStr += "Left Join TemplateActivities On (ConfigurationTable.Number = TemplateActivities.ConfigurationTable_ID)" & vbNewLine
        SqlStr += "Order By Template " & vbNewLine
        Dim cmd As New SqlClient.SqlCommand(SqlStr, SQLDBConnection)
        cmd.CommandTimeout = CommandTimeOut
        DataReader = cmd.ExecuteReader

        Do While DataReader.Read
            'Find all aktivities, with no end date and join create before start template
            'And the aktivity, with end date and end date less the todays date
            'Find the aktivity has a start date and is equal to todays date
            'No start date or a template alias
            StartDate = ConvertDateToSQL105DateString(Today.AddDays(+DataReader.Item("ActivitiesCreateBeforeStart")))
            ' Both cut-offs use date style 105, which is dd-mm-yyyy. With
            ' ActivitiesCreateBeforeStart 14, an activity is included from 14 days before its
            ' start date. With ActivitiesKeepAliveAfterEnd 7, it is still included until 7 days
            ' after its end date.
            EndDate = ConvertDateToSQL105DateString(Today.AddDays(-DataReader.Item("ActivitiesKeepAliveAfterEnd")))
            ' When the template row has an activity name, the insert is limited to activities
            ' whose name starts with it; the LIKE prefix is built with quotes doubled.
            InsertCommand.AppendLine(vbNewLine & "Insert Into dbo.ImportFromDB_Aktivitet (AKTIVITET, ActivityDisplayName, Kort_Betegnelse, Semester, BETEGNELSE, Template, ActivityDomain)
Select DISTINCT AKTIVITET, ActivityDisplayName, Kort_Betegnelse, Semester = '', BETEGNELSE, PrimaryTemplate, FQDNAddUser

From ImportFromDB, ConfigurationTable
Where 
(ConfigurationTable.Number = ImportFromDB.TemplateNumber) 
And (Action = 'Add') 
And (Aktivitet Is Not Null) 
And (Aktivitet <> '') 
And (PrimaryTemplateNumber = " & DataReader.Item("Number") & ") 

And (Convert(Datetime2, Aktiviteter_StartDato, 105) <= Convert(Datetime2, '" & StartDate & "', 105))
And ((Convert(Datetime2, IsNull(Aktiviteter_SlutDato, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE())), 105) >= Convert(Datetime2, '" & EndDate & "', 105)) Or (SlutDato Is Null)) 

And (Convert(Datetime2, IsNull(StartDato, '01-01-3000'), 105) <= DateAdd(day, " & DataReader.Item("ActivitiesCreateBeforeStart") & ", Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)))

And ((IsNull(SlutDato,'') = IsNull(Aktiviteter_SlutDato,'')) OR (Convert(Datetime2, SlutDato, 105) >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) OR (Convert(Datetime2, SlutDato, 105) >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)))
And ((SlutDato Is Null) Or (Convert(Datetime2, SlutDato, 105) >= Convert(Datetime2, '" & EndDate & "', 105)))
" & If(DataReader.Item("ActivityName") <> "", " And (ImportFromDB.AKTIVITET Like '" & CStr(DataReader.Item("ActivityName")).Replace("'", "''") & "%')", "") & vbNewLine)
            ' A batch is executed when the builder nears its maximum capacity, when it reaches
            ' MaxSQLStrSize, or when the row counter equals MaxSQLRows. The counter is tested
            ' before it is incremented, so with MaxSQLRows 100 a batch runs after every 101
            ' statements unless the size limit triggers first.
            If InsertCommand.Length > InsertCommand.MaxCapacity - 10000 Or MaxRowCounter = MaxSQLRows Or InsertCommand.Length >= MaxSQLStrSize Then
                'SQL command is to long
                PerformSQLNewConnectionNoErrorHandling(InsertCommand)
                MaxRowCounter = 0
            Else
                MaxRowCounter += 1
            End If
        Loop
        DataReader.Close()
        ' Runs whatever statements remain after the last batch.
        PerformSQLNewConnectionNoErrorHandling(InsertCommand)

        Write2LogFile("(" & MethodBase.GetCurrentMethod.Name & ") Update ADRunTemplate", "", False)
        ' The index is created once and then reused on later runs. The first update sets
        ' ADRunTemplate to the highest template name per activity and domain, limited by the extra
        ' conditions in UsersOnActivityStr. The second update runs afterwards and considers only
        ' activities that still have a row with a null ADRunTemplate, so it fills in what the
        ' first update left unset.
        SqlStr = vbNewLine & "If (Not exists(SELECT * FROM sys.indexes WHERE name = 'ImportFromDB_Aktivitet_Index_Aktivitet'))
	CREATE NONCLUSTERED INDEX [ImportFromDB_Aktivitet_Index_Aktivitet] ON [dbo].[ImportFromDB_Aktivitet] ([Aktivitet])

-- Update all activities where active users
Update ImportFromDB_Aktivitet Set ADRunTemplate = TempTable.Template
From ImportFromDB_Aktivitet
, (Select Distinct Max(ImportFromDB.Template) As Template, FQDNAddUser, ImportFromDB.Aktivitet
From ImportFromDB, ConfigurationTable, ImportFromDB_Aktivitet As DummyImportFromDB_Aktivitet, RunTemplatesSettings
Where 
(ImportFromDB.TemplateNumber = ConfigurationTable.Number) 
And (DummyImportFromDB_Aktivitet.Aktivitet = ImportFromDB.Aktivitet) 
And (RunTemplatesSettings.ConfigurationTable_ID = ConfigurationTable.Number) 
And (RunTemplatesSettings.Enabled = 'True') 
And (ConfigurationTable.ActivitySettings_ID Is Not Null) 
And (Action = 'Add') 
And (ImportFromDB.Aktivitet Is Not Null) 
" & UsersOnActivityStr & "
Group By ImportFromDB.Aktivitet, FQDNAddUser, ImportFromDB.Aktivitet
) As TempTable
Where  
(ImportFromDB_Aktivitet.Aktivitet = TempTable.Aktivitet) 
And (ImportFromDB_Aktivitet.ActivityDomain = TempTable.FQDNAddUser)

-- Update all activies that has no active users on it
Update ImportFromDB_Aktivitet Set ADRunTemplate = TempTable.Template
From ImportFromDB_Aktivitet
, (Select Distinct Max(ImportFromDB.Template) As Template, FQDNAddUser, ImportFromDB.Aktivitet
From ImportFromDB, ConfigurationTable, ImportFromDB_Aktivitet As DummyImportFromDB_Aktivitet, RunTemplatesSettings
Where 
(ImportFromDB.TemplateNumber = ConfigurationTable.Number) 
And (DummyImportFromDB_Aktivitet.Aktivitet = ImportFromDB.Aktivitet) 
And (RunTemplatesSettings.ConfigurationTable_ID = ConfigurationTable.Number) 
And (RunTemplatesSettings.Enabled = 'True') 
And (ConfigurationTable.ActivitySettings_ID Is Not Null) 
And (Action = 'Add') 
And (ImportFromDB.Aktivitet Is Not Null) 
And (DummyImportFromDB_Aktivitet.ADRunTemplate Is Null)
Group By ImportFromDB.Aktivitet, FQDNAddUser, ImportFromDB.Aktivitet
) As TempTable
Where  
(ImportFromDB_Aktivitet.Aktivitet = TempTable.Aktivitet) 
And (ImportFromDB_Aktivitet.ActivityDomain = TempTable.FQDNAddUser)
"

        cmd = New SqlClient.SqlCommand(SqlStr, SQLDBConnection)
        cmd.CommandTimeout = CommandTimeOut
        cmd.ExecuteNonQuery()


    End Sub
#End Region
End Class

' Counts running processes by name, builds Active Directory attribute values for a user from
' configuration tables and the Students table in SQL Server, formats dates as SQL-style strings,
' escapes and unescapes XML characters, fetches text over HTTP and checks whether a table exists.
' The attribute lookups take two steps. A configuration query gives, for each attribute, how to
' update it, a prefix, a Students column, a suffix, a maximum length and a type. A second query
' per configuration row then reads that column from Students. The configuration query first keeps
' only the student's primary template and is rerun without that condition when it finds nothing.
' Most methods run on the class's SQLDBConnection with CommandTimeOut, so that connection must
' already be open; GetADAttributeFromDB opens its own.
Imports System
Imports System.DirectoryServices
Imports System.IO
Imports System.IO.File
Imports System.Security.AccessControl
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports Utilities
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Net

Partial Public Class UserManagement

    ''' <summary>
    ''' Returns how many running processes have exactly the given name, compared case-insensitively,
    ''' or ScriptName's name when the argument is empty. Process names carry no ".exe" extension, so
    ''' the name passed in must not carry one either, or nothing matches.
    ''' </summary>
    Public Function CheckIfProgramIsRunningNumberOfTime(Optional ByVal ProgramToCheckFor As String = "") As Integer
    Dim RunningProcess As Process()
    Dim Cnt As Integer
    Dim ProcessName As String
    Dim ProcessId As Integer
    Dim NumberOfTimes As Integer = 0
    Dim NumberOfProcessesRunning As Integer = 0
        ' The process list is a snapshot taken once, so processes that start during the loop are
        ' not counted.
        RunningProcess = Process.GetProcesses
        If ProgramToCheckFor <> "" Then
            ProgramToCheckFor = ProgramToCheckFor.ToLower
        Else
            ProgramToCheckFor = LCase(ScriptName)
        End If
        For Cnt = 0 To RunningProcess.Count - 1
            ' A process that exited after the list was taken has no name to read and is skipped.
            Try
                ProcessName = RunningProcess(Cnt).ProcessName
            Catch ex As InvalidOperationException
                Continue For
            End Try
            ProcessId = RunningProcess(Cnt).Id
            ' Both sides are lower-cased, so "Notepad" and "notepad" match, but a partial name
            ' such as "note" does not.
            If ProcessName.ToLower = ProgramToCheckFor Then
                NumberOfProcessesRunning += 1
            End If
        Next
        CheckIfProgramIsRunningNumberOfTime = NumberOfProcessesRunning
    End Function 'CheckIfProgramIsRunningNumberOfTime

    ''' <summary>
    ''' Returns the value of one attribute for one user. It builds the value from the first
    ''' configuration row whose type is string or integer. When no such row exists, it returns the
    ''' AD_Attribute created at its declaration, with no fields set by this method, and never
    ''' Nothing.
    ''' </summary>
    Public Function GetADAttributeFromDB(ByVal UserName As String, ADAttribute As String, ADType As String) As AD_Attribute
    Dim SQLStmt As String = ""
    Dim SQLStmt1 As String = ""
    Dim SQLCmd As SqlClient.SqlCommand
    Dim SQLRd As SqlClient.SqlDataReader
    Dim SQLRd1 As SqlClient.SqlDataReader = Nothing
    Dim HowToUpdateName As String = ""
    Dim PreDBField As String = ""
    Dim DBField As String = ""
    Dim PostDBField As String = ""
    Dim ADAttributeName As String = ""
    Dim ADAttributeLength As String = ""
    Dim ADAttributeTypeName As String = ""
    Dim Result As String = ""
    ' True while the query is limited to the student's primary template; the fallback sets it to
    ' False, and that choice then shapes the Students lookup for the value.
    Dim TemplateSearch As Boolean = True
    Dim SQLDBConnection As SqlClient.SqlConnection
    ' Returned unchanged when no row gives a non-empty value, so callers always receive an object.
    Dim AD_Attribute As New AD_Attribute

            ' This local connection hides the class field. It is opened here and closed at both
            ' returns and when a query throws, unlike the other methods, which use the caller's
            ' connection.
            SQLDBConnection = Connect2SQLServerNoErrorHandling("")
        Try

            ' The tables are joined through Where conditions. Students is tied to the
            ' configuration through PrimaryTemplate, and Template = PrimaryTemplate keeps only the
            ' student's own primary-template row.
            SQLStmt1 += " Select Distinct " & vbNewLine
            SQLStmt1 += " ConfigurationTable.Template, ADAttributes_HowToUpdate_ConfigurationTable.PreDBField, ADAttributes_HowToUpdate_ConfigurationTable.DBField, ADAttributes_HowToUpdate_ConfigurationTable.PostDBField " & vbNewLine
            SQLStmt1 += " , ADAttributes.ADAttributeName, ADAttributes.ADAttributeLength, ADAttributeTypes.ADAttributeTypeName, HowToUpdate.HowToUpdateName " & vbNewLine
            SQLStmt1 += "From ADAttributes_HowToUpdate_ConfigurationTable, HowToUpdate, ADAttributes, ADAttributeTypes, Students, ConfigurationTable, ADAttributesConfigurationTable " & vbNewLine
            SQLStmt1 += " Where (StudieNr = @UserName) And (ADAttributeName  = @ADAttribute) And (Students.Template = Students.PrimaryTemplate) And " & vbNewLine
            SQLStmt1 += "(ADAttributes_HowToUpdate_ConfigurationTable.HowToUpdate_ID = HowToUpdate.HowToUpdate_ID) And " & vbNewLine
            SQLStmt1 += "(ADAttributes_HowToUpdate_ConfigurationTable.ADAttribute_ID = ADAttributes.ADAttribute_ID) And " & vbNewLine
            SQLStmt1 += "(ADAttributes.ADAttributeType_ID = ADAttributeTypes.ADAttributeType_ID) And " & vbNewLine
            SQLStmt1 += "(Students.PrimaryTemplate = ConfigurationTable.Template) And " & vbNewLine
            SQLStmt1 += "(ConfigurationTable.ADAttributes_ID = ADAttributesConfigurationTable.ID) And " & vbNewLine
            SQLStmt1 += "(ADAttributesConfigurationTable.ID = ADAttributes_HowToUpdate_ConfigurationTable.ADAttributes_ID) " & vbNewLine
            ' ADType is compared case-insensitively. "user" or "group" adds a filter on the
            ' matching update flag, and any other value adds no filter, so rows of both kinds
            ' match.
            Select Case LCase(ADType)
                Case "user"
                        SQLStmt1 += " And (ADAttributes_HowToUpdate_ConfigurationTable.UpdateUserADAttribute = 1) " & vbNewLine
                Case "group"
                        SQLStmt1 += " And (ADAttributes_HowToUpdate_ConfigurationTable.UpdateGroupADAttribute = 1) " & vbNewLine
            End Select
            SQLCmd = New SqlClient.SqlCommand(SQLStmt1, SQLDBConnection)
            ' Nothing is sent as an empty string, so the parameter always carries a value.
            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
            SQLCmd.Parameters.AddWithValue("@ADAttribute", If(ADAttribute, ""))
            SQLCmd.CommandTimeout = CommandTimeOut
            SQLRd = SQLCmd.ExecuteReader

            ' When the student has no row on the primary template, the Template = PrimaryTemplate
            ' condition is cut out and the query is run again. The Replace text must match the
            ' text built above character for character, or Replace changes nothing and the same
            ' query runs twice.
            If SQLRd.HasRows = False Then
                SQLRd.Close()
                SQLStmt1 = Strings.Replace(SQLStmt1, "And (Students.Template = Students.PrimaryTemplate) ", "")
                SQLCmd = New SqlClient.SqlCommand(SQLStmt1, SQLDBConnection)
                SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
                SQLCmd.Parameters.AddWithValue("@ADAttribute", If(ADAttribute, ""))
                SQLCmd.CommandTimeout = CommandTimeOut
                SQLRd = SQLCmd.ExecuteReader
                TemplateSearch = False
            End If

            ' Each row is one configuration of the attribute. The loop returns at the first row of
            ' type string or integer, so a later row is used only when every earlier row has
            ' another type.
            Do While SQLRd.Read

                ' The update mode and type are lower-cased here so the Case literals below can be
                ' written in lower case.
                HowToUpdateName = LCase(SQLRd.Item("HowToUpdateName"))
                PreDBField = SQLRd.Item("PreDBField")
                DBField = SQLRd.Item("DBField")
                PostDBField = SQLRd.Item("PostDBField")
                ADAttributeName = SQLRd.Item("ADAttributeName")
                ADAttributeLength = SQLRd.Item("ADAttributeLength")
                ADAttributeTypeName = LCase(SQLRd.Item("ADAttributeTypeName"))
                '---------------------------------------------------------------------------------------------------------------------------------------------
                '   If the DB field is needed then find the value for it
                '--------------------------------------------------------------------------------------------------------------------------------------------- 
                Result = ""
                ' A DBField of "<not used>" skips the Students lookup, so the value is just
                ' PreDBField followed by PostDBField.
                If LCase(DBField) <> "<not used>" Then
                    Select Case HowToUpdateName
                        Case "first found occurrence"
                            ' DBField is a column name taken from the configuration and written
                            ' into the SQL text, because SQL parameters cannot stand for column
                            ' names. It must therefore name a real column of Students.
                            If TemplateSearch = True Then
                                SQLStmt1 = "Select Distinct " & DBField & " From Students " & _
                                           "Where (StudieNr = @UserName) And (" & DBField & " Is Not Null) And (Action = 'Add') And (Students.Template = Students.PrimaryTemplate)"
                            Else
                                ' In the fallback, rows from every template count. They are sorted
                                ' by Template and the first is taken, so with templates "B" and
                                ' "A" both holding a value, the value from "A" is used.
                                SQLStmt1 = "Select " & DBField & " From Students " & _
                                           "Where (StudieNr = @UserName) And (" & DBField & " Is Not Null) And (Action = 'Add') " & _
                                           "Order By Template"
                            End If
                            SQLCmd = New SqlClient.SqlCommand(SQLStmt1, SQLDBConnection)
                            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
                            SQLCmd.CommandTimeout = CommandTimeOut
                            SQLRd1 = SQLCmd.ExecuteReader
                            ' Only the first row is read; with no rows, Result stays empty.
                            If SQLRd1.HasRows = True Then
                                SQLRd1.Read()
                                Result = SQLRd1.Item(DBField)
                            End If
                        ' Distinct non-null values are joined with a leading ";", and Mid then
                        ' drops the first character. For example, "A" and "B" give ";A;B" and then
                        ' "A;B", and no rows leave "".
                        Case "concatenate all occurrences"
                            SQLStmt1 = "Select Distinct " & DBField & " From Students " & _
                                       "Where (StudieNr = @UserName) And (" & DBField & " Is Not Null) And (Action = 'Add')"
                            SQLCmd = New SqlClient.SqlCommand(SQLStmt1, SQLDBConnection)
                            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
                            SQLCmd.CommandTimeout = CommandTimeOut
                            SQLRd1 = SQLCmd.ExecuteReader
                            Do While SQLRd1.Read
                                Result &= ";" & SQLRd1.Item(DBField)
                            Loop
                            Result = Mid(Result, 2, Len(Result))
                    End Select
                    SQLRd1.Close()
                End If
                ' If the value is a string or integer then use the DBField value in the PreDBField, DBField, and PostDBField
                If ADAttributeTypeName = "string" OrElse ADAttributeTypeName = "integer" Then
                    ' For example, prefix "S", value "123", suffix "@x" and length 5 give "S123@x"
                    ' and then "S123@". ADAttributeLength is a string that Mid turns into a
                    ' number, so a non-numeric entry throws.
                    Result = PreDBField & Result & PostDBField
                    If ADAttributeLength <> "" Then Result = Mid(Result, 1, ADAttributeLength)
                    ' An empty combined value still ends the search: the empty AD_Attribute is
                    ' returned and later rows are ignored.
                    If Result <> "" Then
                        AD_Attribute = New AD_Attribute
                        AD_Attribute.Name = ADAttributeName
                        AD_Attribute.Value = Result
                        AD_Attribute.DBField = DBField
                    End If
                    ' Reader and connection are closed before returning. The Finally block closes
                    ' the connection again, which SqlConnection allows on a closed connection.
                    SQLRd.Close()
                    SQLDBConnection.Close()
                    Return AD_Attribute
                End If
            Loop
            SQLRd.Close()
            SQLDBConnection.Close()
            Return AD_Attribute
        Finally
            SQLDBConnection.Close()
        End Try
    End Function 'GetADAttributeFromDB

    ''' <summary>
    ''' Returns one AD_Attribute for each requested name whose first configuration row yields a
    ''' non-empty string or integer value. It uses the class's open connection and leaves it open.
    ''' </summary>
    Function GetADAttributesFromDB(ByVal UserName As String, ADAttributes() As String, ADType As String) As List(Of AD_Attribute)
    Dim SQLStmt As String = ""
    Dim SQLStmt1 As String = ""
    Dim SQLCmd As SqlClient.SqlCommand
    Dim SQLRd As SqlClient.SqlDataReader
    Dim SQLRd1 As SqlClient.SqlDataReader = Nothing
    Dim HowToUpdateName As String = ""
    Dim PreDBField As String = ""
    Dim DBField As String = ""
    Dim PostDBField As String = ""
    Dim ADAttributeName As String = ""
    Dim ADAttributeLength As String = ""
    Dim ADAttributeTypeName As String = ""
    Dim Result As String = ""
    Dim TemplateSearch As Boolean = True
    Dim ObjCount As Integer = 0
    ' Holds the previous row's attribute name, which is used to skip further rows for the same
    ' name.
    Dim ADAttributeValue As String = ""
    Dim UserADAttributes As List(Of AD_Attribute)
    Dim UserADAttribute As AD_Attribute
    Dim ADAttributeIndex As Integer

            UserADAttributes = New List(Of AD_Attribute)

            ' The inner query collects configuration rows for all requested names. The outer query
            ' then joins them to the user's Students rows on the primary template.
            SQLStmt1 += " Select Distinct TempTable.* From ( " & vbNewLine
            SQLStmt1 += " Select Distinct " & vbNewLine
            SQLStmt1 += " ConfigurationTable.Template, ADAttributes_HowToUpdate_ConfigurationTable.PreDBField, ADAttributes_HowToUpdate_ConfigurationTable.DBField, ADAttributes_HowToUpdate_ConfigurationTable.PostDBField " & vbNewLine
            SQLStmt1 += " , ADAttributes.ADAttributeName, ADAttributes.ADAttributeLength, ADAttributeTypes.ADAttributeTypeName, HowToUpdate.HowToUpdateName " & vbNewLine
            SQLStmt1 += "  From ADAttributes_HowToUpdate_ConfigurationTable, HowToUpdate, ADAttributes, ADAttributeTypes, ConfigurationTable, ADAttributesConfigurationTable " & vbNewLine
            SQLStmt1 += " Where " & vbNewLine
            SQLStmt1 += " (" & vbNewLine
            ' Adds one parameter per name, @ADAttribute0, @ADAttribute1 and so on, each followed
            ' by " Or " and a line break.
            For ADAttributeIndex = 0 To ADAttributes.Length - 1
            SQLStmt1 += " (ADAttributeName  = @ADAttribute" & ADAttributeIndex & ") Or " & vbNewLine
            Next
            ' Cuts the last five characters, the "Or " and line break after the final condition,
            ' and leaves "...@ADAttributeN) " ready for the closing parenthesis. The array must
            ' hold at least one name; with none, the cut removes part of the Where clause instead.
            SQLStmt1 = Mid(SQLStmt1, 1, Len(SQLStmt1) - 5)
            SQLStmt1 += ")" & vbNewLine
            SQLStmt1 += " And (ADAttributes_HowToUpdate_ConfigurationTable.HowToUpdate_ID = HowToUpdate.HowToUpdate_ID) " & vbNewLine
            SQLStmt1 += " And (ADAttributes_HowToUpdate_ConfigurationTable.ADAttribute_ID = ADAttributes.ADAttribute_ID) " & vbNewLine
            SQLStmt1 += " And (ADAttributes.ADAttributeType_ID = ADAttributeTypes.ADAttributeType_ID) " & vbNewLine
            SQLStmt1 += " And (ConfigurationTable.ADAttributes_ID = ADAttributesConfigurationTable.ID) " & vbNewLine
            SQLStmt1 += " And (ADAttributesConfigurationTable.ID = ADAttributes_HowToUpdate_ConfigurationTable.ADAttributes_ID) " & vbNewLine
            Select Case LCase(ADType)
                Case "user"
                        SQLStmt1 += " And (ADAttributes_HowToUpdate_ConfigurationTable.UpdateUserADAttribute = 1) " & vbNewLine
                Case "group"
                        SQLStmt1 += " And (ADAttributes_HowToUpdate_ConfigurationTable.UpdateGroupADAttribute = 1) " & vbNewLine
            End Select
            SQLStmt1 += " ) As TempTable, Students " & vbNewLine
            SQLStmt1 += " Where " & vbNewLine
            SQLStmt1 += " (TempTable.Template = Students.PrimaryTemplate) " & vbNewLine
            SQLStmt1 += " And (StudieNr = @UserName) " & vbNewLine
            ' Sorting by name keeps all rows for one attribute together, which the duplicate skip
            ' below needs because it compares only with the previous row.
            SQLStmt1 += " Order By ADAttributeName " & vbNewLine

            SQLCmd = New SqlClient.SqlCommand(SQLStmt1, Me.SQLDBConnection)
            For ADAttributeIndex = 0 To ADAttributes.Length - 1
                SQLCmd.Parameters.AddWithValue("@ADAttribute" & ADAttributeIndex, If(ADAttributes(ADAttributeIndex), ""))
            Next
            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
            SQLCmd.CommandTimeout = CommandTimeOut
            SQLRd = SQLCmd.ExecuteReader

            If SQLRd.HasRows = False Then
                SQLRd.Close()
                ' The fallback removes the primary-template join, including its line break, so
                ' rows for every template of the student qualify. This text must match what was
                ' appended above exactly.
                SQLStmt1 = Strings.Replace(SQLStmt1, "(TempTable.Template = Students.PrimaryTemplate) " & vbNewLine & " And ", "")
                SQLCmd = New SqlClient.SqlCommand(SQLStmt1, Me.SQLDBConnection)
                For ADAttributeIndex = 0 To ADAttributes.Length - 1
                    SQLCmd.Parameters.AddWithValue("@ADAttribute" & ADAttributeIndex, If(ADAttributes(ADAttributeIndex), ""))
                Next
                SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
                SQLCmd.CommandTimeout = CommandTimeOut
                SQLRd = SQLCmd.ExecuteReader
                TemplateSearch = False
            End If

            Do While SQLRd.Read

                ADAttributeName = SQLRd.Item("ADAttributeName")
                ' Only the first row of each name is processed. The query sorts by name alone, so
                ' when a name has several rows, it does not fix which of them comes first.
                If ADAttributeValue = ADAttributeName Then
                    Continue Do
                End If
                HowToUpdateName = LCase(SQLRd.Item("HowToUpdateName"))
                PreDBField = SQLRd.Item("PreDBField")
                DBField = SQLRd.Item("DBField")
                PostDBField = SQLRd.Item("PostDBField")
                ADAttributeLength = SQLRd.Item("ADAttributeLength")
                ADAttributeTypeName = LCase(SQLRd.Item("ADAttributeTypeName"))
                '---------------------------------------------------------------------------------------------------------------------------------------------
                '   If the DB field is needed then find the value for it
                '---------------------------------------------------------------------------------------------------------------------------------------------
                Result = ""
                If LCase(DBField) <> "<not used>" Then
                    Select Case HowToUpdateName
                        Case "first found occurrence"
                            ' IsNull(..., '') <> '' drops both NULL and empty values. Top 1 with
                            ' Order By the field picks the lowest value in sort order. Unlike
                            ' GetADAttributeFromDB, the fallback looks only at templates other
                            ' than the primary one.
                            If TemplateSearch = True Then
                                SQLStmt1 = "Select Top 1 " & DBField & " From Students " & _
                                           "Where (StudieNr = @UserName) And (IsNull(" & DBField & ", '') <> '') And (Action = 'Add') And (Students.Template = Students.PrimaryTemplate) Order by " & DBField
                            Else
                                SQLStmt1 = "Select Top 1 " & DBField & " From Students " & _
                                           "Where (StudieNr = @UserName) And (IsNull(" & DBField & ", '') <> '') And (Action = 'Add') And (Students.Template <> Students.PrimaryTemplate) Order By " & DBField
                            End If
                            SQLCmd = New SqlClient.SqlCommand(SQLStmt1, Me.SQLDBConnection)
                            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
                            SQLCmd.CommandTimeout = CommandTimeOut
                            SQLRd1 = SQLCmd.ExecuteReader
                            If SQLRd1.HasRows = True Then
                                SQLRd1.Read()
                                Result = SQLRd1.Item(DBField)
                            End If
                        ' Joins the distinct non-empty values from all templates in sorted order,
                        ' whatever TemplateSearch holds; for example, "B" and "A" give "A;B".
                        Case "concatenate all occurrences"
                            SQLStmt1 = "Select Distinct " & DBField & " From Students " & _
                                       "Where (StudieNr = @UserName) And (IsNull(" & DBField & ", '') <> '') And (Action = 'Add') Order by " & DBField
                            SQLCmd = New SqlClient.SqlCommand(SQLStmt1, Me.SQLDBConnection)
                            SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
                            SQLCmd.CommandTimeout = CommandTimeOut
                            SQLRd1 = SQLCmd.ExecuteReader
                            Do While SQLRd1.Read
                                Result &= ";" & SQLRd1.Item(DBField)
                            Loop
                            Result = Mid(Result, 2, Len(Result))
                    End Select
                    SQLRd1.Close()
                End If
                ' If the value is a string or integer then use the DBField value in the PreDBField, DBField, and PostDBField
                If ADAttributeTypeName = "string" OrElse ADAttributeTypeName = "integer" Then
                    Result = PreDBField & Result & PostDBField
                    If ADAttributeLength <> "" Then Result = Mid(Result, 1, ADAttributeLength)
                    If Result <> "" Then
                        UserADAttribute = New AD_Attribute
                        UserADAttribute.Name = ADAttributeName
                        UserADAttribute.Value = Result
                        UserADAttribute.DBField = DBField
                        UserADAttributes.Add(UserADAttribute)
                    End If
                    ObjCount += 1
                End If
                ' Set for every row processed, so a name whose first row is of another type or
                ' yields an empty value gets no entry at all.
                ADAttributeValue = ADAttributeName
            Loop
            ' Only the reader is closed here; the shared connection stays open for the caller.
            SQLRd.Close()
            Return UserADAttributes
    End Function 'GetADAttributesFromDB

    ''' <summary>
    ''' Returns True when at least one configuration row links the template to the attribute, with
    ''' the same ADType filter as above. Students is listed in From without a join condition, so it
    ''' also returns False when Students has no rows.
    ''' </summary>
    Public Function CheckIfADAttributeIsUsedOnTemplate(ByVal Template As String, ADAttribute As String, ADType As String) As Boolean
    Dim SQLStmt As String = ""
    Dim SQLCmd As SqlClient.SqlCommand
    Dim SQLRd As SqlClient.SqlDataReader
    Dim DataFound As Boolean = False

        SQLStmt = " Select Distinct " & vbNewLine
        SQLStmt += " ConfigurationTable.Template, ADAttributes_HowToUpdate_ConfigurationTable.PreDBField, ADAttributes_HowToUpdate_ConfigurationTable.DBField, ADAttributes_HowToUpdate_ConfigurationTable.PostDBField " & vbNewLine
        SQLStmt += " , ADAttributes.ADAttributeName, ADAttributes.ADAttributeLength, ADAttributeTypes.ADAttributeTypeName, HowToUpdate.HowToUpdateName " & vbNewLine
        SQLStmt += "From ADAttributes_HowToUpdate_ConfigurationTable, HowToUpdate, ADAttributes, ADAttributeTypes, Students, ConfigurationTable, ADAttributesConfigurationTable " & vbNewLine
        SQLStmt += " Where (ConfigurationTable.Template = @Template) And (ADAttributeName  = @ADAttribute) And " & vbNewLine
        SQLStmt += "(ADAttributes_HowToUpdate_ConfigurationTable.HowToUpdate_ID = HowToUpdate.HowToUpdate_ID) And " & vbNewLine
        SQLStmt += "(ADAttributes_HowToUpdate_ConfigurationTable.ADAttribute_ID = ADAttributes.ADAttribute_ID) And " & vbNewLine
        SQLStmt += "(ADAttributes.ADAttributeType_ID = ADAttributeTypes.ADAttributeType_ID) And " & vbNewLine
        SQLStmt += "(ConfigurationTable.ADAttributes_ID = ADAttributesConfigurationTable.ID) And " & vbNewLine
        SQLStmt += "(ADAttributesConfigurationTable.ID = ADAttributes_HowToUpdate_ConfigurationTable.ADAttributes_ID) " & vbNewLine
        Select Case LCase(ADType)
            Case "user"
                    SQLStmt += " And (ADAttributes_HowToUpdate_ConfigurationTable.UpdateUserADAttribute = 1) " & vbNewLine
            Case "group"
                    SQLStmt += " And (ADAttributes_HowToUpdate_ConfigurationTable.UpdateGroupADAttribute = 1) " & vbNewLine
        End Select
        SQLCmd = New SqlClient.SqlCommand(SQLStmt, SQLDBConnection)
        SQLCmd.Parameters.AddWithValue("@Template", If(Template, ""))
        SQLCmd.Parameters.AddWithValue("@ADAttribute", If(ADAttribute, ""))
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLRd = SQLCmd.ExecuteReader
        ' Only the presence of rows matters; no values are read.
        If SQLRd.HasRows = True Then
            DataFound = True
        End If
        SQLRd.Close()
        Return DataFound
    End Function 'CheckIfADAttributeIsUsedOnTemplate

    ''' <summary>
    ''' Day and month are zero-padded as in SQL Server's style 105 (dd-mm-yyyy), but the time parts
    ''' are not. For example, day 5, month 3, hour 9, minute 4 and second 7 give "05-03-", then the
    ''' year, then " 9:4:7".
    ''' </summary>
    Public Function ConvertDateToSQL105String(ByVal DateToBeConverted As DateTime) As String
        Return Right("00" & DateToBeConverted.Day, 2) & "-" & Right("00" & DateToBeConverted.Month, 2) & "-" & DateToBeConverted.Year & " " & DateToBeConverted.Hour & ":" & DateToBeConverted.Minute & ":" & DateToBeConverted.Second
    End Function

    ''' <summary>
    ''' Returns yyyy-mm-ddThh:mm:ss. Right("00" &amp; n, 2) pads each part, so month 3 gives "003"
    ''' and then "03", and month 12 gives "0012" and then "12". Hour is 0 to 23, so the time is
    ''' 24-hour.
    ''' </summary>
    Public Function ConvertDateToSQLDefaultString(ByVal DateToBeConverted As DateTime) As String
        Return DateToBeConverted.Year & "-" & Right("00" & DateToBeConverted.Month, 2) & "-" & Right("00" & DateToBeConverted.Day, 2) & "T" & Right("00" & DateToBeConverted.Hour, 2) & ":" & Right("00" & DateToBeConverted.Minute, 2) & ":" & Right("00" & DateToBeConverted.Second, 2)
    End Function


    ''' <summary>
    ''' Same padding as above, with a space in place of the "T" between date and time.
    ''' </summary>
    Public Function ConvertDateTime2SQLDateTimeString(ByVal DateToBeConverted As DateTime) As String
        Return DateToBeConverted.Year & "-" & Right("00" & DateToBeConverted.Month, 2) & "-" & Right("00" & DateToBeConverted.Day, 2) & " " & Right("00" & DateToBeConverted.Hour, 2) & ":" & Right("00" & DateToBeConverted.Minute, 2) & ":" & Right("00" & DateToBeConverted.Second, 2)
    End Function

    ''' <summary>
    ''' Date part only, yyyy-mm-dd, with month and day zero-padded.
    ''' </summary>
    Public Function ConvertDateToSQLDefaultDateString(ByVal DateToBeConverted As DateTime) As String
        Return DateToBeConverted.Year & "-" & Right("00" & DateToBeConverted.Month, 2) & "-" & Right("00" & DateToBeConverted.Day, 2)
    End Function

    ''' <summary>
    ''' Returns the dd-mm-yyyy date of style 105, which ConvertStringToDate reads back.
    ''' </summary>
    Public Function ConvertDateToSQL105DateString(ByVal DateToBeConverted As DateTime) As String
        Return Right("00" & DateToBeConverted.Day, 2) & "-" & Right("00" & DateToBeConverted.Month, 2) & "-" & DateToBeConverted.Year
    End Function

    ''' <summary>
    ''' Reads a day-month-year string split on "-". Fewer than three parts throws, and the fields
    ''' are turned into integers by implicit conversion. It reads the output of
    ''' ConvertDateToSQL105DateString, but not that of ConvertDateToSQL105String, whose year field
    ''' also holds the time and so fails to convert.
    ''' </summary>
    Public Function ConvertStringToDate(ByVal StringToBeConverted As String) As DateTime
    Dim MyDate As DateTime
    Dim DateFields() As String

        DateFields = Split(StringToBeConverted, "-")
        Trim(DateFields(0))
        Trim(DateFields(1))
        Trim(DateFields(2))
        If Len(DateFields(0)) = 1 Then DateFields(0) = "0" & DateFields(0)
        If Len(DateFields(1)) = 1 Then DateFields(1) = "0" & DateFields(1)
        MyDate = New DateTime(DateFields(2), DateFields(1), DateFields(0))

        Return MyDate

    End Function


    ''' <summary>
    ''' Fills the ByRef outputs from the user's Students rows with Action 'Add' and the given
    ''' RecordType. A field is written only while it is still empty, and Nothing counts as empty in
    ''' a VB string comparison. Values the caller passed in are kept, and across several rows the
    ''' first non-NULL value wins. There is no Order By, so which row counts as first is not fixed.
    ''' </summary>
    Public Sub GetUserInformation(UserName As String, RecordType As String, ByRef AfgangsDato As String, ByRef City As String, ByRef PostalCode As String, ByRef Area As String, ByRef Street As String, ByRef PhoneNumber As String, ByRef MobilePhone As String, ByRef InternalPhone As String)
    Dim SQLStmt As String = ""
    Dim SQLCmd As SqlClient.SqlCommand
    Dim SQLRd As SqlClient.SqlDataReader
    Dim Color As String = ""

        SQLStmt = "Select Distinct AfgangsDato, City, PostNummer, Sted, Adresse, PhoneNumber, MobilePhone, InternalPhone, AlternateEmail From Students Where (Action = 'Add') And (RecordType = @RecordType) And (StudieNr = @UserName)"
        SQLCmd = New SqlClient.SqlCommand(SQLStmt, SQLDBConnection)
        SQLCmd.Parameters.AddWithValue("@RecordType", If(RecordType, ""))
        SQLCmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
        SQLCmd.CommandTimeout = CommandTimeOut
        SQLRd = SQLCmd.ExecuteReader
        Do While SQLRd.Read
            ' The single-line nested If assigns only when the output is empty and the column is
            ' not NULL. PostNummer, Sted and Adresse feed PostalCode, Area and Street.
            If AfgangsDato = "" Then If IsDBNull(SQLRd.Item("AfgangsDato")) = False Then AfgangsDato = SQLRd.Item("AfgangsDato")
            If City = "" Then If IsDBNull(SQLRd.Item("City")) = False Then City = SQLRd.Item("City")
            If PostalCode = "" Then If IsDBNull(SQLRd.Item("PostNummer")) = False Then PostalCode = SQLRd.Item("PostNummer")
            If Area = "" Then If IsDBNull(SQLRd.Item("Sted")) = False Then Area = SQLRd.Item("Sted")
            If Street = "" Then If IsDBNull(SQLRd.Item("Adresse")) = False Then Street = SQLRd.Item("Adresse")
            If PhoneNumber = "" Then If IsDBNull(SQLRd.Item("PhoneNumber")) = False Then PhoneNumber = SQLRd.Item("PhoneNumber")
            If MobilePhone = "" Then If IsDBNull(SQLRd.Item("MobilePhone")) = False Then MobilePhone = SQLRd.Item("MobilePhone")
            If InternalPhone = "" Then If IsDBNull(SQLRd.Item("InternalPhone")) = False Then InternalPhone = SQLRd.Item("InternalPhone")
        Loop
        SQLRd.Close()
    End Sub

    ''' <summary>
    ''' Escapes the five characters that XML reserves; for example, a&lt;b &amp; 'c' becomes
    ''' a&amp;lt;b &amp;amp; &amp;apos;c&amp;apos;. ConvertXML2String reverses it exactly.
    ''' </summary>
    Public Function ConvertString2XML(ByVal Str As String) As String

        ' & is escaped first, so the entities added below are not escaped again. For example, "<"
        ' becomes "&lt;" and not "&amp;lt;".
        Str = Strings.Replace(Str, "&", "&amp;")
        Str = Strings.Replace(Str, """", "&quot;")
        Str = Strings.Replace(Str, "'", "&apos;")
        Str = Strings.Replace(Str, "<", "&lt;")
        Str = Strings.Replace(Str, ">", "&gt;")
        Return Str

    End Function ' ConvertString2XML
    ''' <summary>
    ''' Decodes only the five entities that ConvertString2XML writes; numeric character references
    ''' and other entities are left as written.
    ''' </summary>
    Public Function ConvertXML2String(ByVal XMLStr As String) As String

        XMLStr = Strings.Replace(XMLStr, "&quot;", """")
        XMLStr = Strings.Replace(XMLStr, "&apos;", "'")
        XMLStr = Strings.Replace(XMLStr, "&lt;", "<")
        XMLStr = Strings.Replace(XMLStr, "&gt;", ">")
        ' &amp; is decoded last, so "&amp;lt;" becomes "&lt;" and not "<".
        XMLStr = Strings.Replace(XMLStr, "&amp;", "&")
        Return XMLStr

    End Function ' ConvertXML2String

    ''' <summary>
    ''' Sends a GET request with a fixed user agent and two extra headers, one of them carrying
    ''' LicenseKey, and returns the whole response body as text. A URL that does not create an
    ''' HttpWebRequest fails at the assignment, and a non-success status throws a WebException from
    ''' GetResponse.
    ''' </summary>
    Function GetDataFromTabulexURL(ByVal URL As String, LicenseKey As String) As String
    Dim Result As String = ""
    Dim request As HttpWebRequest = WebRequest.Create(URL)

        request.UserAgent = "(Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; Trident/5.0))"
        ' This Headers.Add overload takes a single "Name: value" string and splits it at the
        ' colon.
        request.Headers.Add("X-Tabulex-IdentityType: TrioIdentity")
        request.Headers.Add("X-Tabulex-License: " & LicenseKey)
        ' Using disposes the response and the reader even when reading throws.
        Using response As WebResponse = request.GetResponse()
            Dim responseStream As HttpWebResponse = response
            Using reader As New StreamReader(response.GetResponseStream)
                Result = reader.ReadToEnd()
            End Using
        End Using
        Return Result
    End Function

    Public Function DoesTableExist(TableName As String) As Boolean
        ' Check if the table exists
    Dim SQLStmt As String
    Dim SQLCmd As SqlClient.SqlCommand
    Dim SQLRd As SqlClient.SqlDataReader

        SQLStmt = "
Declare @TableName NvarChar(1000) = (SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE (Lower(TABLE_NAME) = Lower(@SearchTableName)))
SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(@TableName, 'U')
"
        SQLCmd = New SqlClient.SqlCommand(SQLStmt, SQLDBConnection)
        SQLCmd.Parameters.AddWithValue("@SearchTableName", If(TableName, ""))
        SQLRd = SQLCmd.ExecuteReader
        If SQLRd.HasRows = False Then
            SQLRd.Close()
            Return False
        Else
            SQLRd.Close()
            Return True
        End If

    End Function

End Class 'UserManagement

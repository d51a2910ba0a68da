' Loads every record of an open data reader into an in-memory DataTable and passes it, with the
' target table name and that table's field names, to PerformSQL. The table begins with one or more
' string columns chosen by ELDANORProgram and filled on each row from ExtraInfo. These are
' followed by one column per reader field, built from the reader's schema, with some PBS column
' names lengthened for the Progres admin systems. Each non-NULL field value is turned into a
' string, cleaned by rules that depend on the program and the column name, stripped of null
' characters and trimmed before it is stored. The reader is closed once all rows are buffered, and
' it is disposed together with the table after PerformSQL returns.
Partial Public Class UserManagement
    ''' <summary>
    ''' The method closes and disposes Reader itself, so the caller cannot use the reader after this
    ''' call. ExtraInfo keys are matched without regard to case, because each key is lowercased and
    ''' compared with a lowercase literal.
    ''' </summary>
    Sub WriteBulk(ByRef Reader As System.Data.IDataReader, DBTableName As String, ErrorStr As String, ELDANORProgram As ELDANOR.Common.ELDANORPrograms, AdminSystem As ELDANOR.Common.AdminSystems, ExtraInfo As Dictionary(Of String, String))
        ' Holds one field at a time as a string. Nothing stands for a database NULL, and every
        ' later step checks for it before touching the value.
        Dim CurrentFieldValue As String = ""
        Dim FieldIndex As Integer = 0
        ' Lowercased name of the reader column whose numeric values are shifted. It is compared
        ' against lowercased reader column names in the PBS branch of the field loop.
        Dim IncreaseIdWithSTR As String = ""
        ' The length of this array sets how far each reader field is shifted in the row: one
        ' column for most programs and six for PBS. The field writes below hard-code the offsets 1
        ' and 6 to match. ELDANORProgram must be one of the five cases, or this stays Nothing when the
        ' loop below runs.
        Dim GroupBy As String() = Nothing
        Select Case ELDANORProgram
            Case ELDANOR.Common.ELDANORPrograms.ScoolSCHEMABRIK
                GroupBy = {"SkemaBrikkerAdminServers_ID"}
            Case ELDANOR.Common.ELDANORPrograms.UNILOGIN
                GroupBy = {"SkemaBrikkerAdminServers_ID"}
            Case ELDANOR.Common.ELDANORPrograms.PBS
                GroupBy = {"Template", "Action", "AdminSystem", "UserType", "RecordType", "PrimaryTemplate"}
                ' Lowercasing the configured name lets it match Reader.GetName(...).ToLower in the
                ' Case IncreaseIdWithSTR branch further down.
                IncreaseIdWithSTR = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "increaseidwithstr").Value.ToLower
            Case ELDANOR.Common.ELDANORPrograms.CSE
                GroupBy = {"GradesAdminServers_ID"}
            Case ELDANOR.Common.ELDANORPrograms.CSUDDATA
                GroupBy = {"ExamsAdminServers_ID"}
        End Select

        ' The leading columns are created first and in GroupBy order, so their positions 0 to 5
        ' line up with the row(0) to row(5) writes in the read loop.
        Dim BulkTable As New DataTable
        Dim myColumn As DataColumn
        Dim ColName As String
        For Each ColName In GroupBy
            myColumn = New DataColumn
            myColumn.ColumnName = ColName
            myColumn.DataType = GetType(String)
            BulkTable.Columns.Add(myColumn)
        Next

        Dim SchemaTable As DataTable
        ' GetSchemaTable gives one row per result column, with its ColumnName and DataType, so the
        ' bulk table's column types mirror the reader's.
        SchemaTable = Reader.GetSchemaTable ' Read schema
        'setup DataTable for BulkCopy:
        For Each row As DataRow In SchemaTable.Rows
            myColumn = New DataColumn
            ' This schema name is kept for every program except PBS, which may replace it below.
            ' The outer Case Else is empty, so it leaves the name unchanged.
            myColumn.ColumnName = CType(row("ColumnName"), String) ' Use column names from SQL
            myColumn.DataType = CType(row("DataType"), Type)
            Select Case ELDANORProgram
                Case ELDANOR.Common.ELDANORPrograms.PBS
                    Select Case AdminSystem
                        Case ELDANOR.Common.AdminSystems.ProgresSkoling, ELDANOR.Common.AdminSystems.ProgresGym
                            ' The schema name is lowercased and compared with lowercased literals,
                            ' so the match ignores case. For example, "EMPLOYEE_JOBRESP_DESC"
                            ' becomes "Employee_JobResponsibility_Description".
                            Select Case row("ColumnName").ToLower()
                                Case "Employee_JobResp_ShortDesc".ToLower()
                                    myColumn.ColumnName = "Employee_JobResponsibility_ShortDescription"
                                Case "Employee_JobResp_Desc".ToLower()
                                    myColumn.ColumnName = "Employee_JobResponsibility_Description"
                                Case "Employee_JobEmp_Desc".ToLower()
                                    myColumn.ColumnName = "Employee_JobEmployment_Description"
                                Case "Employee_Office_ShortDesc".ToLower()
                                    myColumn.ColumnName = "Employee_Office_ShortDescription"
                                Case "Employee_Part_sal_cntr".ToLower()
                                    myColumn.ColumnName = "Employee_Part_salary_counter"
                                Case "Employee_part_sal_denom".ToLower()
                                    myColumn.ColumnName = "Employee_Part_salary_denominator"
                                Case "Employee_wktime_short_desc".ToLower()
                                    myColumn.ColumnName = "Employee_Worktime_short_description"
                                Case "Employee_NoteTypeShortDesc".ToLower()
                                    myColumn.ColumnName = "Employee_NoteTypeShortDescription"
                                Case "DepartureCause_Short_Desc".ToLower()
                                    myColumn.ColumnName = "DepartureCause_Short_Description"
                                Case "RegistrationForm_Short_Desc".ToLower()
                                    myColumn.ColumnName = "RegistrationForm_Short_Description"
                                Case "Activity_ResponsebilityAcc".ToLower()
                                    myColumn.ColumnName = "Activity_ResponsebilityAccount"
                                Case "Employee_WorkAgreement_Desc".ToLower()
                                    myColumn.ColumnName = "Employee_WorkAgreement_Description"
                                Case Else
                                    myColumn.ColumnName = CType(row("ColumnName"), String) ' Use column names from SQL
                            End Select
                        Case Else
                            myColumn.ColumnName = CType(row("ColumnName"), String) ' Use column names from SQL
                    End Select
                Case Else

            End Select


            ' Reader columns are added after the leading columns, so reader field i lands in
            ' column i + GroupBy.Length.
            BulkTable.Columns.Add(myColumn)
        Next

        ' The target table's field names are fetched before any rows are read and are handed to
        ' PerformSQL along with the table.
        Dim TableFieldNames As String() = GetTableFieldNames(DBTableName)

        'populate the DataTable w/the Reader
        While Reader.Read

            Dim row As DataRow = BulkTable.NewRow
            ' Fills the leading columns on every row with the same ExtraInfo values, so each
            ' copied record carries its server ID or, for PBS, its template and action context.
            Select Case ELDANORProgram
                Case ELDANOR.Common.ELDANORPrograms.ScoolSCHEMABRIK
                    row(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "skemabrikkeradminservers_id").Value
                Case ELDANOR.Common.ELDANORPrograms.UNILOGIN
                    row(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "skemabrikkeradminservers_id").Value
                Case ELDANOR.Common.ELDANORPrograms.PBS
                    row(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "template").Value
                    row(1) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "action").Value
                    row(2) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "adminsystem").Value
                    row(3) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "usertype").Value
                    row(4) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "recordtype").Value
                    row(5) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "primarytemplate").Value
                Case ELDANOR.Common.ELDANORPrograms.CSE
                    row(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "gradesadminservers_id").Value
                Case ELDANOR.Common.ELDANORPrograms.CSUDDATA
                    row(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "examsadminservers_id").Value
            End Select
            For FieldIndex = 0 To Reader.FieldCount - 1
                CurrentFieldValue = ""
                ' A NULL field becomes Nothing, and nothing is then written for it. The cell keeps
                ' the new row's default, which is DBNull.
                If Reader(FieldIndex) Is DBNull.Value Then
                    CurrentFieldValue = Nothing
                Else
                    ' CStr turns any field type into text, because all the cleaning rules below
                    ' work on strings.
                    CurrentFieldValue = CStr(Reader(FieldIndex))
                End If

                Select Case ELDANORProgram
                    Case ELDANOR.Common.ELDANORPrograms.ScoolSCHEMABRIK

                        ' Null characters are removed before trimming. The value is written one
                        ' column to the right to make room for the single leading column.
                        If CurrentFieldValue IsNot Nothing Then row(FieldIndex + 1) = CurrentFieldValue.Replace(Chr(0), "").Trim
                    Case ELDANOR.Common.ELDANORPrograms.UNILOGIN
                        Select Case Reader.GetName(FieldIndex).ToLower
                            Case "endtime", "starttime"
                                If CurrentFieldValue IsNot Nothing Then
                                    Select Case CurrentFieldValue
                                        ' Only the exact text "24:00" is changed. A value such as
                                        ' "24:00:00" passes through untouched.
                                        Case "24:00"
                                            CurrentFieldValue = "23:59"
                                    End Select
                                End If

                        End Select
                        If CurrentFieldValue IsNot Nothing Then row(FieldIndex + 1) = CurrentFieldValue.Replace(Chr(0), "").Trim
                    Case ELDANOR.Common.ELDANORPrograms.PBS


                        ' Select Case takes the first matching name, so a column gets at most one
                        ' of the transformations below.
                        Select Case Reader.GetName(FieldIndex).ToLower
                            Case "publicregisteredfirstname"
                                If CurrentFieldValue IsNot Nothing Then
                                    ' InStr returns 0 when there is no space, and 0 counts as
                                    ' False here. The first name keeps everything before the last
                                    ' space, so "A B C" becomes "A B". A value with no space is
                                    ' left as it is.
                                    If InStr(CurrentFieldValue, " ") Then
                                        CurrentFieldValue = Mid(CurrentFieldValue, 1, InStrRev(CurrentFieldValue, " ") - 1)
                                    End If
                                End If
                            Case "publicregisteredsurname"
                                If CurrentFieldValue IsNot Nothing Then
                                    If InStr(CurrentFieldValue, " ") Then
                                        ' The surname keeps only the text after the last space, so
                                        ' "A B C" becomes "C". With no space the surname becomes
                                        ' Nothing and its cell stays NULL, while the whole value
                                        ' remains in the first-name column.
                                        CurrentFieldValue = Mid(CurrentFieldValue, InStrRev(CurrentFieldValue, " ") + 1, CurrentFieldValue.Length)
                                    Else
                                        CurrentFieldValue = Nothing
                                    End If
                                End If
                            Case "ae_rekvirent"
                                If CurrentFieldValue Is Nothing Then
                                    ' A NULL requester is filled with "UVM" rather than left NULL.
                                    CurrentFieldValue = "UVM"
                                End If
                            Case "internship_contactname"
                                If CurrentFieldValue IsNot Nothing Then
                                    If CurrentFieldValue.Contains(" ") Then
                                        ' This uses the same last-space split as the first name,
                                        ' but the remaining part is also trimmed.
                                        CurrentFieldValue = Trim(Mid(CurrentFieldValue, 1, InStrRev(CurrentFieldValue, " ") - 1))
                                    End If
                                End If
                            Case "internship_contactsurname"
                                If CurrentFieldValue IsNot Nothing Then
                                    If CurrentFieldValue.Contains(" ") Then
                                        CurrentFieldValue = Trim(Mid(CurrentFieldValue, InStrRev(CurrentFieldValue, " ") + 1, CurrentFieldValue.Length))
                                    Else
                                        CurrentFieldValue = Nothing
                                    End If
                                End If
                            Case "secretaddress", "aktivitet_lms", "skolefag_lms", "schoolcommunityhome", "schoolcommunityhomeyearstudent", "primaryemployment"
                                If CurrentFieldValue IsNot Nothing Then
                                    Select Case CurrentFieldValue.ToLower
                                        ' Only "j", in either case, counts as yes. Any other text
                                        ' counts as no. Assigning a Boolean to this String
                                        ' variable stores "True" or "False".
                                        Case "j"
                                            CurrentFieldValue = True
                                        Case Else
                                            CurrentFieldValue = False
                                    End Select
                                Else
                                    ' NULL flags get a default that depends on the column: the two
                                    ' LMS columns default to "True" and the others to "False".
                                    Select Case Reader.GetName(FieldIndex).ToLower
                                        Case "aktivitet_lms", "skolefag_lms"
                                            CurrentFieldValue = True
                                        Case "secretaddress", "schoolcommunityhome", "schoolcommunityhomeyearstudent", "primaryemployment"
                                            CurrentFieldValue = False
                                    End Select
                                End If
                            ' This branch is reached only when no earlier Case matched. If the
                            ' configured name equals one of the columns above, that column is
                            ' never shifted.
                            Case IncreaseIdWithSTR
                                ' The offset is read from ExtraInfo and converted with CInt each
                                ' time the matching column is met.
                                Dim IncreaseIdWith As Integer = CInt(ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower = "increaseidwith").Value)
                                ' A NULL ID stays NULL.
                                If IncreaseIdWith <> 0 And CurrentFieldValue IsNot Nothing Then
                                    ' The value goes through Double and back to text. For example,
                                    ' "1000" with an offset of 500 becomes "1500".
                                    CurrentFieldValue = CStr(CDbl(CurrentFieldValue) + IncreaseIdWith)
                                End If
                        End Select
                        ' PBS values are written six columns to the right, matching its six
                        ' leading columns.
                        If CurrentFieldValue IsNot Nothing Then row(FieldIndex + 6) = CurrentFieldValue.Replace(Chr(0), "").Trim
                    Case ELDANOR.Common.ELDANORPrograms.CSE
                        Select Case Reader.GetName(FieldIndex).ToLower
                            Case "endtime", "starttime"
                                If CurrentFieldValue IsNot Nothing Then
                                    Select Case CurrentFieldValue
                                        Case "24:00"
                                            CurrentFieldValue = "23:59"
                                    End Select
                                End If
                            Case "ects"
                                If CurrentFieldValue IsNot Nothing Then
                                    Select Case CurrentFieldValue
                                        ' "0" is left as it is. Any other ECTS value has commas
                                        ' turned into periods, so "7,5" becomes "7.5".
                                        Case "0"
                                        Case Else
                                            CurrentFieldValue = Replace(CurrentFieldValue, ",", ".")
                                    End Select
                                End If
                        End Select
                        ' Shifted by one column, like the other single-leading-column programs.
                        If CurrentFieldValue IsNot Nothing Then row(FieldIndex + 1) = CurrentFieldValue.Replace(Chr(0), "").Trim
                    Case ELDANOR.Common.ELDANORPrograms.CSUDDATA
                        Select Case Reader.GetName(FieldIndex).ToLower
                            Case "endtime", "starttime"
                                If CurrentFieldValue IsNot Nothing Then
                                    Select Case CurrentFieldValue
                                        Case "24:00"
                                            CurrentFieldValue = "23:59"
                                    End Select
                                End If

                        End Select
                        ' Shifted by one column, matching CSUDDATA's single leading column.
                        If CurrentFieldValue IsNot Nothing Then row(FieldIndex + 1) = CurrentFieldValue.Replace(Chr(0), "").Trim
                End Select



            Next
            ' The row is added only after all its fields are set, so every buffered row is
            ' complete.
            BulkTable.Rows.Add(row)

        End While

        ' The reader is closed here because all its records are now held in BulkTable.
        Reader.Close()

        ' The whole result set is in memory at this point, so memory use grows with the number of
        ' rows read.
        PerformSQL(BulkTable, DBTableName, TableFieldNames)

        ' The table is disposed only after PerformSQL returns, because PerformSQL reads from it.
        BulkTable.Dispose()
        Reader.Dispose()
    End Sub

End Class

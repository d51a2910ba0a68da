' Copies a loaded table into a new DataTable with extra leading columns taken from a key/value
' dictionary, and cleans each value according to the program case and admin system. It then
' bulk-inserts the result into a SQL Server table. WriteBulk shapes the rows, fetches the
' destination field names once and passes both to PerformSQL. PerformSQL maps each column by exact
' name, writes with SqlBulkCopy, always closes its connection and empties the table only after a
' successful write. A separate function waits until a file can be renamed and then restores its
' name, so callers go on only once no other process is blocking the rename.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports ELDANOR.Common
Imports ELDANOR.Data.Models
Partial Public Class UserManagement

    ''' <summary>
    ''' Builds a copy of the first table of TempDataset. The GroupBy columns come first, filled from
    ''' ExtraInfo, and the source columns follow in their original order. ELDANORProgram must be one of
    ''' the five cases, otherwise GroupBy stays Nothing and the column loop throws. TempDataset is
    ''' disposed before returning.
    ''' </summary>
    Public Sub WriteBulk(ByRef TempDataset As DataSet, ByVal DBTableName As String, ByVal ErrorStr As String, ByVal ELDANORProgram As ELDANORPrograms, ByVal AdminSystem As AdminSystems, ByVal ExtraInfo As Dictionary(Of String, String))
        Dim CurrentColumnValue As String = ""
        Dim CurrentColumnNumber As Integer = 0
        ' Holds the lower-cased name of the one source column whose numeric value is shifted by
        ' the "increaseidwith" amount; it is only set in the files-comparison case, so in every
        ' other case it stays empty.
        Dim increaseidwithstr As String = ""
        ' Replacement end date, thirty days after today, used only when an end-date column holds
        ' the placeholder value "01-01-1753".
        Dim DefaultEndDate As DateTime = Today.AddDays(30)
        Dim GroupBy() As String = Nothing
        Select Case ELDANORProgram
            Case ELDANORPrograms.MultiSchool
                GroupBy = {"SkemaBrikkerAdminServers_ID"}
            Case ELDANORPrograms.SkemaBrikker
                GroupBy = {"SkemaBrikkerAdminServers_ID"}
            Case ELDANORPrograms.FilesComparison
                GroupBy = {"Template", "Action", "AdminSystem", "UserType", "RecordType", "PrimaryTemplate"}
                increaseidwithstr = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "increaseidwithstr").Value.ToLower
            Case ELDANORPrograms.Grades
                GroupBy = {"GradesAdminServers_ID"}
            Case ELDANORPrograms.Exams
                GroupBy = {"ExamsAdminServers_ID"}
        End Select

        Dim dt As New DataTable

        ' The leading columns are all typed String, whatever the destination column type is; the
        ' conversion is left to the bulk copy.
        For Each ColumnName As String In GroupBy
            Dim col As New DataColumn()
            col.ColumnName = ColumnName
            col.DataType = GetType(String)
            dt.Columns.Add(col)
        Next

        ' Source names and data types are kept, so a source column at index i lands at index i
        ' plus the number of leading columns: one for most cases, six for files comparison.
        For Each dc As DataColumn In TempDataset.Tables(0).Columns
            Dim col As New DataColumn()
            col.ColumnName = dc.ColumnName
            col.DataType = dc.DataType
            Select Case ELDANORProgram
                Case ELDANORPrograms.MultiSchool

                Case ELDANORPrograms.SkemaBrikker

                Case ELDANORPrograms.FilesComparison
                    Select Case AdminSystem

                    End Select
                    col.ColumnName = dc.ColumnName

                Case ELDANORPrograms.Grades

                Case ELDANORPrograms.Exams

            End Select

            dt.Columns.Add(col)

        Next
        ' Fetched once before the row loop and passed on, so PerformSQL does not need to query the
        ' field names again.
        Dim TableFieldNames() As String = GetTableFieldNames(DBTableName)

        For Each row As DataRow In TempDataset.Tables(0).Rows
            ' Every row gets the same leading values from ExtraInfo. Keys are matched
            ' case-insensitively, and a missing key yields Nothing, which leaves that cell DBNull.
            Dim NewRow As DataRow = dt.NewRow()
            Select Case ELDANORProgram
                Case ELDANORPrograms.MultiSchool
                    NewRow(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "skemabrikkeradminservers_id").Value
                Case ELDANORPrograms.SkemaBrikker
                    NewRow(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "skemabrikkeradminservers_id").Value
                Case ELDANORPrograms.FilesComparison
                    NewRow(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "template").Value
                    NewRow(1) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "action").Value
                    NewRow(2) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "adminsystem").Value
                    NewRow(3) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "usertype").Value
                    NewRow(4) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "recordtype").Value
                    NewRow(5) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "primarytemplate").Value
                Case ELDANORPrograms.Grades
                    NewRow(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "gradesadminservers_id").Value
                Case ELDANORPrograms.Exams
                    NewRow(0) = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "examsadminservers_id").Value
            End Select

            ' Reset per row; the inner loop walks the source columns in the same order they were
            ' added to dt, which keeps this counter aligned with the target index.
            CurrentColumnNumber = 0
            For Each dc As DataColumn In TempDataset.Tables(0).Columns
                CurrentColumnValue = ""
                ' A DBNull source value becomes Nothing, and every write below is skipped for
                ' Nothing, so the target cell keeps its default DBNull instead of an empty string.
                If row(dc.ColumnName) Is DBNull.Value Then
                    CurrentColumnValue = Nothing
                Else
                    CurrentColumnValue = row(dc.ColumnName)
                End If
                Select Case ELDANORProgram
                    Case ELDANORPrograms.MultiSchool 'no special handling
                        ' Embedded NUL characters are removed before trimming; the +1 skips the
                        ' single leading column.
                        If CurrentColumnValue IsNot Nothing Then NewRow(CurrentColumnNumber + 1) = CurrentColumnValue.Replace(Chr(0), "").Trim
                    Case ELDANORPrograms.SkemaBrikker
                        Select Case dc.ColumnName.ToLower
                            Case "endtime", "starttime"
                                If CurrentColumnValue IsNot Nothing Then
                                    ' A time of "24:00" is turned into "23:59", which keeps the
                                    ' value inside a single day's clock range.
                                    If CurrentColumnValue = "24:00" Then
                                        CurrentColumnValue = "23:59"
                                    End If
                                End If
                        End Select
                        If CurrentColumnValue IsNot Nothing Then NewRow(CurrentColumnNumber + 1) = CurrentColumnValue.Replace(Chr(0), "").Trim
                    Case ELDANORPrograms.FilesComparison
                        Select Case AdminSystem
                            Case AdminSystems.EasyIQ
                                Select Case dc.ColumnName.ToLower
                                    Case "fornavne", "efternavn"
                                        If AdminSystem = AdminSystems.EasyIQ Then
                                            If CurrentColumnValue IsNot Nothing Then
                                                ' Names are split only for rows whose Rowtype starts
                                                ' with "Censor"; all other rows keep both name
                                                ' columns unchanged.
                                                If row("Rowtype").ToString().StartsWith("Censor") Then
                                                    CurrentColumnValue = Trim(CurrentColumnValue)
                                                    If dc.ColumnName.ToLower = "fornavne" Then
                                                        If InStr(CurrentColumnValue, ",", CompareMethod.Binary) Then
                                                            ' The first-name column keeps the text after the
                                                            ' last comma; for "X, Y" the comma is at position 2,
                                                            ' Mid starts at 3 and the trimmed result is "Y".
                                                            ' Without a comma the value is kept as is.
                                                            CurrentColumnValue = Trim(Mid(CurrentColumnValue, InStrRev(CurrentColumnValue, ",", -1, CompareMethod.Binary) + 1, Len(CurrentColumnValue)))
                                                        End If
                                                    Else
                                                        If InStr(CurrentColumnValue, ",", CompareMethod.Binary) Then
                                                            ' The surname column keeps the text before the last
                                                            ' comma, so "X, Y" gives "X". Without any comma the
                                                            ' surname becomes Nothing and the cell stays DBNull.
                                                            CurrentColumnValue = Trim(Mid(CurrentColumnValue, 1, InStrRev(CurrentColumnValue, ",", -1, CompareMethod.Binary) - 1))
                                                        Else
                                                            CurrentColumnValue = Nothing
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Case "aktivitet"
                                        ' Drops one trailing period only, so "AB.." becomes "AB.";
                                        ' values without a final period pass through unchanged.
                                        If CurrentColumnValue IsNot Nothing Then If Mid(CurrentColumnValue, CurrentColumnValue.Length, 1) = "." Then CurrentColumnValue = Mid(CurrentColumnValue, 1, CurrentColumnValue.Length - 1)
                                    Case "skolefag_kort_betegnelse"
                                        If CurrentColumnValue IsNot Nothing Then If Mid(CurrentColumnValue, CurrentColumnValue.Length, 1) = "." Then CurrentColumnValue = Mid(CurrentColumnValue, 1, CurrentColumnValue.Length - 1)
                                End Select
                            Case AdminSystems.Unilogin
                                Select Case dc.ColumnName.ToLower
                                    Case "slutdato", "aktiviteter_slutdato"
                                        If CurrentColumnValue = "01-01-1753" Then
                                            ' Builds a dd-MM-yyyy string with two-digit day and
                                            ' month; a date on day 5 of month 3 gives "05-03-"
                                            ' followed by the four-digit year.
                                            CurrentColumnValue = Right("00" & DefaultEndDate.Day, 2) & "-" & Right("00" & DefaultEndDate.Month, 2) & "-" & DefaultEndDate.Year
                                        End If

                                    Case "preferedname"
                                        If CurrentColumnValue <> "" Then
                                            CurrentColumnValue = Trim(CurrentColumnValue)
                                            If CurrentColumnValue.Contains(" ") Then
                                                ' Keeps everything before the last space as the
                                                ' first name: for "A B C" the last space is at 4,
                                                ' Mid(1, 4) gives "A B " and Trim gives "A B". A
                                                ' single word stays whole.
                                                CurrentColumnValue = Trim(Mid(CurrentColumnValue, 1, InStrRev(CurrentColumnValue, " ", -1, CompareMethod.Binary)))
                                            End If
                                        End If
                                    Case "preferedsurname"
                                        If CurrentColumnValue <> "" Then
                                            CurrentColumnValue = Trim(CurrentColumnValue)
                                            If CurrentColumnValue.Contains(" ") Then
                                                ' Mid starts at the last space itself, so for "A B
                                                ' C" it yields " C" and Trim gives "C". A value
                                                ' without a space becomes an empty string, not
                                                ' Nothing, so an empty string is written rather than
                                                ' DBNull.
                                                CurrentColumnValue = Trim(Mid(CurrentColumnValue, InStrRev(CurrentColumnValue, " ", -1, CompareMethod.Binary), Len(CurrentColumnValue)))
                                            Else
                                                CurrentColumnValue = ""
                                            End If
                                        End If
                                End Select
                            Case AdminSystems.FirstClassHumanEdge
                                Select Case dc.ColumnName.ToLower
                                    Case "fornavne"
                                        ' Unlike the preferred-name cases there is no empty check
                                        ' here; a Nothing value is turned into an empty string by
                                        ' Trim, so it is written as "" instead of DBNull.
                                        CurrentColumnValue = Trim(CurrentColumnValue)
                                        If CurrentColumnValue.Contains(" ") Then
                                            CurrentColumnValue = Trim(Mid(CurrentColumnValue, 1, InStrRev(CurrentColumnValue, " ", -1, CompareMethod.Binary)))
                                        End If
                                    Case "efternavn"
                                        CurrentColumnValue = Trim(CurrentColumnValue)
                                        If CurrentColumnValue.Contains(" ") Then
                                            ' Same last-space split as the preferred surname: "A B
                                            ' C" gives "C", and a single word gives "".
                                            CurrentColumnValue = Trim(Mid(CurrentColumnValue, InStrRev(CurrentColumnValue, " ", -1, CompareMethod.Binary), Len(CurrentColumnValue)))
                                        Else
                                            CurrentColumnValue = ""
                                        End If
                                    Case "preferedname"
                                        If CurrentColumnValue <> "" Then
                                            CurrentColumnValue = Trim(CurrentColumnValue)
                                            If CurrentColumnValue.Contains(" ") Then
                                                CurrentColumnValue = Trim(Mid(CurrentColumnValue, 1, InStrRev(CurrentColumnValue, " ", -1, CompareMethod.Binary)))
                                            End If
                                        End If
                                    Case "preferedsurname"
                                        If CurrentColumnValue <> "" Then
                                            CurrentColumnValue = Trim(CurrentColumnValue)
                                            If CurrentColumnValue.Contains(" ") Then
                                                CurrentColumnValue = Trim(Mid(CurrentColumnValue, InStrRev(CurrentColumnValue, " ", -1, CompareMethod.Binary), Len(CurrentColumnValue)))
                                            Else
                                                CurrentColumnValue = ""
                                            End If
                                        End If
                                End Select
                        End Select

                        ' Only the column named by "increaseidwithstr" is shifted. The
                        ' string-plus-integer addition is numeric under late binding, so "100"
                        ' with an offset of 5 becomes "105"; an offset of 0 leaves the text
                        ' untouched.
                        If dc.ColumnName.ToLower = increaseidwithstr Then
                            Dim increaseidwith As Integer = ExtraInfo.FirstOrDefault(Function(x) x.Key.ToLower() = "increaseidwith").Value
                            If increaseidwith <> 0 Then
                                CurrentColumnValue = CurrentColumnValue + increaseidwith
                            End If

                        End If
                        ' The offset is 6 because this case puts six leading columns in front of
                        ' the source columns.
                        If CurrentColumnValue IsNot Nothing Then NewRow(CurrentColumnNumber + 6) = CurrentColumnValue.Replace(Chr(0), "").Trim
                    Case ELDANORPrograms.Grades
                        Select Case dc.ColumnName.ToLower
                            Case "endtime", "starttime"
                                If CurrentColumnValue IsNot Nothing Then
                                    If CurrentColumnValue = "24:00" Then
                                        CurrentColumnValue = "23:59"
                                    End If
                                End If
                            Case "ects"
                                If CurrentColumnValue IsNot Nothing Then
                                    ' A decimal comma becomes a dot, so "7,5" is written as "7.5";
                                    ' the plain value "0" is skipped because it has no separator.
                                    If CurrentColumnValue <> "0" Then
                                        CurrentColumnValue = Replace(CurrentColumnValue, ",", ".")
                                    End If
                                End If
                        End Select
                        If CurrentColumnValue IsNot Nothing Then NewRow(CurrentColumnNumber + 1) = CurrentColumnValue.Replace(Chr(0), "").Trim
                    Case ELDANORPrograms.Exams
                        Select Case dc.ColumnName.ToLower
                            Case "endtime", "starttime"
                                If CurrentColumnValue IsNot Nothing Then
                                    If CurrentColumnValue = "24:00" Then
                                        CurrentColumnValue = "23:59"
                                    End If
                                End If
                        End Select

                        If CurrentColumnValue IsNot Nothing Then NewRow(CurrentColumnNumber + 1) = CurrentColumnValue.Replace(Chr(0), "").Trim
                End Select
                CurrentColumnNumber = CurrentColumnNumber + 1
            Next
            dt.Rows.Add(NewRow)
        Next
        ' PerformSQL returns without doing anything when no row was built. On success it empties
        ' dt, and the dispose calls below release both tables.
        PerformSQL(dt, DBTableName, TableFieldNames)
        dt.Dispose()
        TempDataset.Dispose()
    End Sub


    Public Sub PerformSQL(ByRef resultTable As DataTable, ByVal DBTableName As String, ByVal TableFieldNames() As String)
        Dim fieldnr As Integer = 0
        Dim ColumnName As String
        ' An empty table returns before any connection is opened or any log line is written.
        If resultTable.Rows.Count = 0 Then Exit Sub
        If TableFieldNames Is Nothing Then TableFieldNames = GetTableFieldNames(DBTableName)
        Dim SQLconn As SqlClient.SqlConnection = Connect2SQLServerNoErrorHandling("")
        Write2LogFile("Insert start", "", False)
        Try
            Using bulkCopy As New SqlBulkCopy(SQLconn)
                ' Rows are sent in batches of MaxSQLRows, and the whole copy is limited by
                ' CommandTimeOut seconds.
                bulkCopy.BatchSize = MaxSQLRows                     'Max skrivehastighed
                bulkCopy.DestinationTableName = DBTableName
                bulkCopy.BulkCopyTimeout = CommandTimeOut
                For Each col As DataColumn In resultTable.Columns
                    ' Matching is exact and case-sensitive. When a name is not found,
                    ' FirstOrDefault yields Nothing, which equals "" in Visual Basic and triggers
                    ' the exception before anything is written.
                    ColumnName = TableFieldNames.FirstOrDefault(Function(x) x = col.ColumnName)
                    If ColumnName = "" Then Throw New Exception("Column not found = " & col.ColumnName)
                    bulkCopy.ColumnMappings.Add(col.ColumnName, ColumnName)
                Next
                Try
                    bulkCopy.WriteToServer(resultTable)
                Catch ex As SqlException
                    ' Each server error is logged separately before the exception is rethrown to
                    ' the caller.
                    For Each sqle As SqlError In ex.Errors
                        Write2LogFile("(" & System.Reflection.MethodBase.GetCurrentMethod.Name & ") Error", sqle.Message, True)
                    Next
                    SQLconn.Close()
                    Throw
                End Try
                bulkCopy.Close()
            End Using
        Finally
            ' Also closed when a column has no table field or the write fails.
            SQLconn.Close()
        End Try
        Write2LogFile("Insert stop", "", False)
        ' The rows are cleared only after a successful write; on an exception this line is never
        ' reached and the caller's table keeps its rows.
        resultTable.Rows.Clear()
    End Sub

    Public Function LectioFileInUse(ByVal sFile As String) As Boolean
        If Not File.Exists(sFile) Then Throw New Exception("File does not exist")
        Dim CurrentFile As New FileInfo(sFile)
        Dim Extension As String = CurrentFile.Extension
        Dim Attempts As Integer = 0
        ' A rename succeeds only when no other process holds the file open in a way that blocks
        ' it. Attempts are one second apart, so the wait is about sixty seconds before giving up.
        Do
            Try
                File.Move(CurrentFile.FullName, CurrentFile.FullName & "_1")
                Exit Do
            Catch ex As Exception
                Thread.Sleep(1000)
                Attempts = Attempts + 1
                If Attempts = 60 Then Throw New Exception("Flushing file to disk max wait time exceeded")
            End Try
        Loop
        CurrentFile = New FileInfo(CurrentFile.FullName & "_1")
        ' Strips the "_1" suffix again so the file ends up under its first name; a failure here is
        ' not retried and goes straight to the caller.
        File.Move(CurrentFile.FullName, CurrentFile.FullName.Substring(0, CurrentFile.FullName.Length - "_1".Length))
        ' The function never returns False; a missing file or a timeout is reported by an
        ' exception instead.
        Return True
    End Function
End Class

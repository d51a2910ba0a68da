' Builds merge letters, label sheets or paged lists by filling the <Tag> placeholders of an HTML
' or CSV template with user data. The data comes from SQL rows, Active Directory lookups, picture
' files and password helpers. One query fetches either a single record by SLI_ID or a filtered,
' sorted set of Students rows. The template is then scanned for tags that need extra lookups and
' for an optional <Labels> or <List> block. A row loop renders one letter, label cell or list row
' per distinct StudieNr, and each result is placed into the wrapper template and appended to
' ExportStr. One SqlConnection is shared by every query and password call and is closed on each
' return path.
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Net.Dns
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports ELDANOR.Data.Models
Imports ELDANOR.Common

Partial Public Class UserManagement

    ''' <summary>
    ''' Returns the merged text, or "" when the template is empty or no matching user is found.
    ''' SLI_ID picks one record and overrides Aktivitet, UserNames, FutureUsers and Sort, which only
    ''' shape the multi-user query. CSVExport turns every missing value into ";". ShowSSN and
    ''' ShowEmployeeSSN gate the CPR value for students and employees. CanBeUsedOnUserType limits
    ''' which RecordType values are rendered, and Options controls pictures, current passwords and
    ''' the not-found case.
    ''' </summary>
    Public Function ReplaceVariablesTags(ByVal inputString As String, ByVal UserNames() As String, ByVal SLI_ID As String, ByVal Aktivitet As String, ByVal ActivityShortDescription As String, ByVal FutureUsers As Boolean, ByVal CSVExport As Boolean, ByVal ShowSSN As Boolean, ByVal ShowEmployeeSSN As Boolean, ByVal LanguageID As Integer, ByVal ServerURL As String, ByVal Sort As ELDANOR.Common.SortOrder, ByVal IncludePageBreaks As Boolean, ByVal CanBeUsedOnUserType As Integer, ByVal Options As MergeLetterOptions) As String

        Dim SR As SearchResult = Nothing
        Dim SQLStr As String = ""
        Dim Dta As New DataSet
        Dim SR2 As SqlDataReader
        Dim SR5 As SqlDataReader
        ' This connection serves the adapters, the DomainAccounts and column-tag readers and the
        ' password helpers, so every early return closes it first.
        Dim cn As SqlConnection = Connect2SQLServerNoErrorHandling("")
        Dim adwebclass As New Utilities.AD_WEB
        Dim inputstring2 As String = ""
        Dim UserFilter As String = ""
        Dim UserName As String = ""
        Dim ExportStr As String = ""
        Dim ExportSplitStr As String = ""
        ' ExportSplitStr is written wherever a field is null or empty: ";" in CSV mode and an
        ' empty string otherwise, so a CSV line keeps its separators even for missing data.
        If CSVExport Then
            ExportSplitStr = ";"
        End If
        Dim NoOfRows As Integer = 0


        Dim UserID As String = ""
        Dim Description As String = ""
        Dim Phone As String = ""
        Dim Email As String = ""
        Dim Aktivitet2 As String = ""
        Dim Adresse As String = ""
        Dim City As String = ""
        Dim PostNummer As String = ""
        Dim PhoneNumber As String = ""
        Dim MobilePhone As String = ""
        Dim StartDate As String = ""
        Dim EndDate As String = ""
        Dim FirstName As String = ""
        Dim LastName As String = ""
        Dim IDFromAdministrativeSystem As String = ""
        Dim Birthday As String = ""
        Dim AktivitetsBeskrivelse As String = ""
        Dim Aktiviteter_StartDato As String = ""
        Dim Aktiviteter_SlutDato As String = ""
        Dim afdelingsnavn As String = ""
        Dim lokation As String = ""
        Dim Systems As String = ""
        Dim ShowImageRequested As Boolean = False
        Dim ShowPasswordRequested As Boolean = False
        Dim ShowCurrentPasswordRequested As Boolean = False
        Dim ShowPasswordAsterisksRequested As Boolean = False
        Dim ShowUPNRequested As Boolean = False
        Dim ShowHomeDriveLetterRequested As Boolean = False
        Dim ShowHomeDrivePathRequested As Boolean = False
        Dim ShowProfilePathRequested As Boolean = False
        Dim ShowEmailRequested As Boolean = False
        Dim ShowDepartmentRequested As Boolean = False
        Dim ShowOfficeRequested As Boolean = False
        Dim ShowDescriptionRequested As Boolean = False
        Dim ShowLocationRequested As Boolean = False
        Dim ShowSystemsRequested As Boolean = False
        Dim ShowNetBiosNameRequested As Boolean = False
        Dim AddLastChar2PathRequested As Boolean = False
        Dim AddFirstChar2PathRequested As Boolean = False
        Dim ShowTabelFieldRequested As Boolean = False
        Dim ShowLabelsRequested As Boolean = False
        Dim ShowListRequested As Boolean = False

        Dim SSN As String = ""

        ' Holds the FQDNAddUser whose DomainAccounts entry is loaded in DA. Any row whose
        ' FQDNAddUser differs from it triggers a new lookup.
        Dim TagValue As String = "DummyStartStr"
        ' Holds the StudieNr of the row handled last. Rows repeating it are skipped, and the
        ' picture, path-character and password lookups use it as the user key.
        Dim TagValue2 As String = ""
        Dim UPN As String = ""
        ' Counts list rows on the current list page and is compared with ListRowsCount to decide
        ' where a page break goes.
        Dim RowCounter As Integer = 0

        ' List and label state parsed from the template: row template, rows per page, the wrapper
        ' text before and after the list, and the label grid size and widths.
        Dim ListRowsStr As String = ""
        Dim ListRowsCount As Integer = 1
        Dim ListStrStart As String = ""
        Dim ListInStrStart As String = ""
        Dim ListInStrEnd As String = ""
        Dim PageLabelCounter As Integer = 0
        Dim LabelCounter As Integer = 0
        Dim LabelRows As Integer = 1
        Dim LabelColumns As Integer = 1
        Dim LabelWidth As Integer = 100
        Dim LabelTotalWidth As Integer = 100
        Dim TableStyleOptions As String = ""
        Dim LabelStyleOptions As String = ""

        ' Directory entry for the current domain, kept across rows so users of the same domain
        ' reuse one connection object.
        Dim DA As DirectoryEntry = Nothing
        Dim NetBiosName As String = ""
        Dim TagType As String = "HTMLCode"
        Dim RowCount As Integer = 0
        Dim PageRowCount As Integer = 0
        Dim PageRowCounter As Integer = 0
        ' Becomes 1 only on the numeric SLI_ID path, which makes the password tags use
        ' CreatePasswordFromBusinessTables instead of CreatePasswordFromStudentsTable.
        Dim SingleUser As Integer = 0

        ' The trailing slash is dropped because ServerURL is later prefixed directly to the path
        ' returned by GetImage for the <Picture> tag.
        If Not ServerURL Is Nothing Then
            If ServerURL.EndsWith("/") Then
                ServerURL = Mid(ServerURL, 1, ServerURL.Length - 1)
            End If
        End If
        If inputString = "" Then
            cn.Close()
            Return ""
        End If

        ' inputstring2 is a scratch copy from which the flag tags are stripped, so the column scan
        ' below only sees tags still unknown. It is cleared again before the row loop.
        inputstring2 = inputString

        If inputstring2 = "" Then
            cn.Close()
            Return ""
        End If

        ' Input1 keeps every tag. It becomes the letter template, or the wrapper around a Labels
        ' or List block once that block is swapped for a marker.
        Dim Input1 As String = inputstring2


        ' A numeric SLI_ID is read as an SLI.ID and yields one employee record with RecordType
        ' 'Employee'. Any other value is treated as a Students.StudieNr.
        If SLI_ID <> "" Then
            If IsNumeric(SLI_ID) Then
                SQLStr = "
Select Distinct SLI_ID_Employee As StudieNr, (Sygehus_Ekstra_Bruger_Attributer.Fornavne + ' ' + Sygehus_Ekstra_Bruger_Attributer.Efternavn) as FullName
, Sygehus_Ekstra_Bruger_Attributer.MobilTelefon As MobilePhone 
, 'Employee' As RecordType
, Sygehus_Lokation.*, Sygehus_Afdelinger.*
, ConfigurationTable.*, Students.*
From Sygehus_Ekstra_Bruger_Attributer
Join SLI On (Sygehus_Ekstra_Bruger_Attributer.SLI_ID = SLI.ID) 
Join ConfigurationTable On (SLI.Primary_Template_Employees = ConfigurationTable.Template)
Join Sygehus_Afdelinger On (Sygehus_Ekstra_Bruger_Attributer.AfdelingsID = Sygehus_Afdelinger.AfdelingsID)
Join Sygehus_Lokation On (Sygehus_Afdelinger.LokationsID = Sygehus_Lokation.LokationsID) 
Left Join Students On (SLI.SLI_ID_Employee = Students.StudieNr)
Where
(SLI.ID  = '" & SLI_ID.Replace("'", "''") & "') 
"
                ' Marks the business-table path for the password tags further down.
                SingleUser = 1
            Else
                SQLStr = "
Select ConfigurationTable.*, Students.* 
From Students 
Join ConfigurationTable On (ConfigurationTable.Number = Students.PrimaryTemplateNumber)
Where
(Students.StudieNr = '" & SLI_ID.Replace("'", "''") & "') 
"
            End If
            Dim cmd As New SqlCommand(SQLStr, cn)
            Dim Adapter As New SqlDataAdapter(cmd)
            Adapter.Fill(Dta)
            ' A single lookup that finds nothing returns "" at once, whatever
            ' ReturnLetterIfUserNotFound says.
            If Dta.Tables(0).Rows.Count = 0 Then
                cn.Close()
                Return ""
            End If
        Else

            ' Multi-user query: without Aktivitet or UserNames no Where clause is added, so every
            ' Students row joined to its configuration template is selected.
            SQLStr = "
Select Distinct ConfigurationTable.*, Students.* 
From Students
Join ConfigurationTable ON Students.PrimaryTemplateNumber = ConfigurationTable.Number 
"
            If Aktivitet <> "" Or UserNames IsNot Nothing Then
                SQLStr += " Where 
"
            End If

            If Aktivitet <> "" Then


                ' With FutureUsers the "started by today" and "starts today or later" tests are
                ' OR-ed inside one parenthesis, so any StartDato that converts passes. Without it,
                ' only activities already started pass.
                If FutureUsers Then SQLStr += " ("
                ' Today is rebuilt from DATENAME parts and converted with style 105, the same
                ' style used for StartDato, so the time of day drops out of the comparison.
                SQLStr += " (Convert(Datetime2, StartDato, 105) <= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) 
"
                If FutureUsers Then SQLStr += " Or (Convert(Datetime2, StartDato, 105) >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))) 
"

                ' A row passes when its SlutDato equals Aktiviteter_SlutDato (two nulls count as
                ' equal) or is today or later. It must also be null or no older than
                ' ActivitiesKeepAliveAfterEndStr days. With a keep-alive of 30, a SlutDato 10 days
                ' ago passes the second test, but it passes the first only if it equals
                ' Aktiviteter_SlutDato.
                SQLStr += "
And ((IsNull(SlutDato,'') = IsNull(Aktiviteter_SlutDato,'')) OR (Convert(Datetime2, SlutDato, 105) >= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)))
And ((SlutDato Is Null) Or (Convert(Datetime2, SlutDato, 105) >= DateAdd(Day, -" & ActivitiesKeepAliveAfterEndStr & ", Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105))))
"
                SQLStr += " And (Students.Aktivitet = '" & Aktivitet.Replace("'", "''") & "') 
"
            End If

            ' Each non-Nothing name adds one StudieNr test joined by OR, with quotes doubled;
            ' Nothing entries are skipped.
            If UserNames IsNot Nothing Then
                For i As Integer = 0 To UserNames.Count - 1
                    If UserNames(i) IsNot Nothing Then
                        UserFilter &= "(Students.StudieNr = '" & UserNames(i).Replace("'", "''") & "') Or " & vbCrLf
                    End If
                Next
                If UserFilter <> "" Then
                    ' The 6 characters cut off are the trailing " Or " plus CR LF. For names A and
                    ' B the filter becomes "((Students.StudieNr = 'A') Or (Students.StudieNr =
                    ' 'B'))".
                    UserFilter = " (" & Mid(UserFilter, 1, Len(UserFilter) - 6) & ")"
                    If Aktivitet <> "" Then
                        ' The name filter is AND-ed onto the activity conditions when both are
                        ' given.
                        UserFilter = " And " & UserFilter
                    End If
                    SQLStr += UserFilter
                ElseIf Aktivitet = "" Then
                    ' A list that holds no name selects no one.
                    SQLStr += " (1 = 0) "
                End If
            End If

            SQLStr += " Order By "
            ' SurName sorts by last then first name, Fullname by FullName,
            ' IdFromAdminSystem by IDFromAdministrativeSystem, and any other value by StudieNr only.
            Select Case Sort
                Case ELDANOR.Common.SortOrder.SurName
                    SQLStr += " Efternavn, Fornavne, "
                Case ELDANOR.Common.SortOrder.Fullname
                    SQLStr += " FullName, "
                Case ELDANOR.Common.SortOrder.IdFromAdminSystem
                    SQLStr += " IDFromAdministrativeSystem, "
            End Select
            ' StudieNr and RecordType always end the sort. That keeps all rows of one StudieNr
            ' next to each other, which the duplicate check in the row loop relies on.
            SQLStr += " StudieNr, RecordType"

            Dim cmd As New SqlCommand(SQLStr, cn)
            Dim Adapter As New SqlDataAdapter(cmd)
            Adapter.Fill(Dta)

            ' Only when an activity is given without FutureUsers does an empty result get a second
            ' try that drops the start-date condition.
            If Aktivitet <> "" And FutureUsers = False Then
                If Dta.Tables(0).Rows.Count = 0 Then
                    Dta.Tables.Clear()

                    ' The whole query and the search text are lowercased so the match does not
                    ' depend on case. The trailing space in the search text matches the one after
                    ' the start-date clause, and "(1=1)" keeps the following And valid.
                    SQLStr = Replace(SQLStr.ToLower, "(Convert(Datetime2, StartDato, 105) <= Convert(Datetime2, DATENAME(dd, GETDATE()) + '-' + DATENAME(mm, GETDATE()) + '-' + DATENAME(yyyy, GETDATE()), 105)) ".ToLower, "(1=1)")

                    cmd = New SqlCommand(SQLStr, cn)
                    Adapter = New SqlDataAdapter(cmd)
                    Adapter.Fill(Dta)

                    If Dta.Tables(0).Rows.Count = 0 Then
                        cn.Close()
                        ' With ReturnLetterIfUserNotFound the method goes on. At the zero-row
                        ' check after the column scan, it returns the template with its flag tags
                        ' removed and <Date> and <Time> filled.
                        If Options.ReturnLetterIfUserNotFound = False Then Return ""
                    End If
                End If
            Else
                If Dta.Tables(0).Rows.Count = 0 Then
                    cn.Close()
                    If Options.ReturnLetterIfUserNotFound = False Then Return ""
                End If
            End If
        End If

        If Aktivitet = "" Then

        End If

        ' Each known tag found in the original template sets a flag that turns on its per-row
        ' lookup. The tag is then removed from the scratch copy so that a result column of the
        ' same name is not also treated as a column tag.
        If InStr(inputString, "<Picture>") Then
            ShowImageRequested = True

            inputstring2 = Replace(inputstring2, "<Picture>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Password>") Then
            ShowPasswordRequested = True

            inputstring2 = Replace(inputstring2, "<Password>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Current Password>") Then
            ShowCurrentPasswordRequested = True

            inputstring2 = Replace(inputstring2, "<Current Password>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Password asterisks>") Then
            ShowPasswordAsterisksRequested = True

            inputstring2 = Replace(inputstring2, "<Password asterisks>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<UPN>") Then
            ShowUPNRequested = True

            inputstring2 = Replace(inputstring2, "<UPN>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<HomeDriveLetter>") Then
            ShowHomeDriveLetterRequested = True

            inputstring2 = Replace(inputstring2, "<HomeDriveLetter>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<HomeDrivePath>") Then
            ShowHomeDrivePathRequested = True

            inputstring2 = Replace(inputstring2, "<HomeDrivePath>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<ProfilePath>") Then
            ShowProfilePathRequested = True

            inputstring2 = Replace(inputstring2, "<ProfilePath>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Email>") Then
            ShowEmailRequested = True

            inputstring2 = Replace(inputstring2, "<Email>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Office>") Then
            ShowOfficeRequested = True

            inputstring2 = Replace(inputstring2, "<Office>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Description>") Then
            ShowDescriptionRequested = True

            inputstring2 = Replace(inputstring2, "<Description>", "", 1, -1, CompareMethod.Binary)
        End If

        ' Username, Name, Firstname and Lastname need no flag because every rendered row replaces
        ' them; they are only removed from the scratch copy.
        If InStr(inputString, "<Username>") Then
            inputstring2 = Replace(inputstring2, "<Username>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Name>") Then
            inputstring2 = Replace(inputstring2, "<Name>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Firstname>") Then
            inputstring2 = Replace(inputstring2, "<Firstname>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Lastname>") Then
            inputstring2 = Replace(inputstring2, "<Lastname>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Systems>") Then
            ShowSystemsRequested = True

            inputstring2 = Replace(inputstring2, "<Systems>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Department>") Then
            ShowDepartmentRequested = True

            inputstring2 = Replace(inputstring2, "<Department>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<Location>") Then
            ShowLocationRequested = True

            inputstring2 = Replace(inputstring2, "<Location>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<NetBiosName>") Then
            ShowNetBiosNameRequested = True

            inputstring2 = Replace(inputstring2, "<NetBiosName>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<AddFirstChar2Path>") Then
            AddFirstChar2PathRequested = True

            inputstring2 = Replace(inputstring2, "<AddFirstChar2Path>", "", 1, -1, CompareMethod.Binary)
        End If

        If InStr(inputString, "<AddLastChar2Path>") Then
            AddLastChar2PathRequested = True

            inputstring2 = Replace(inputstring2, "<AddLastChar2Path>", "", 1, -1, CompareMethod.Binary)
        End If


        ' These fill only the scratch copy used for the no-rows return. Input1 keeps its own
        ' <Date> and <Time> tags for the row loop.
        inputstring2 = Replace(inputstring2, "<Date>", Now.Date, 1, -1, CompareMethod.Binary)
        inputstring2 = Replace(inputstring2, "<Time>", TimeOfDay, 1, -1, CompareMethod.Binary)

        ' Expected form: "<Labels Rows=R Columns=C [table attributes]>cell template</Labels>". For
        ' "<Labels Rows=3 Columns=2>Name: <Name></Labels>", LabelRows becomes 3 and LabelColumns
        ' becomes 2.
        If InStr(Input1, "<Labels Rows=") Then
            ShowLabelsRequested = True

            Dim temp As String = Mid(Input1, InStr(Input1, "<Labels Rows="), Len(Input1))
            ' The rows value is the text between "<Labels Rows=" (13 characters) and "Columns=".
            ' In the example that is "3 ", trimmed to 3.
            LabelRows = Trim(Mid(temp, Len("<Labels Rows=") + 1, InStr(temp, "Columns=") - Len("<Labels Rows=") - 1))


            ' temp now starts at "Columns=". The value ends at ">" when that comes before the
            ' first space; a space first means table attributes follow the value.
            temp = Mid(Input1, InStr(Input1, "Columns="), Len(Input1))
            Dim ttext As String = ">"
            If InStr(temp, ">") < InStr(temp, " ") Then
            Else
                ttext = " "
            End If
            ' In "Columns=2>Name: ..." the ">" is at position 10, so the 1 character from position
            ' 9 is read: 2.
            LabelColumns = Trim(Mid(temp, Len("Columns=") + 1, InStr(temp, ttext) - Len("Columns=") - 1))

            ' Len of the Integer LabelColumns gives its storage size 4, so the cut starts at
            ' position 8 + 4 - 2 = 10. For a one-digit column count that is the ">" or space that
            ' follows the digit.
            temp = Mid(temp, Len("Columns=") + Len(LabelColumns) - 2, Len(temp))

            ' With attributes, the text up to the next ">" (for example " border=1") is kept for
            ' the opening table tag of each page.
            If ttext = " " Then
                TableStyleOptions = Mid(temp, 1, InStr(temp, ">") - 1)
            End If

            ' The text between the first ">" and "</Labels>" is the cell template; it is appended
            ' to every label cell before the tags are filled.
            LabelStyleOptions = Mid(temp, InStr(temp, ">") + 1, InStr(temp, "</Labels>") - (InStr(temp, ">") + 1))

            ' The Labels block is replaced by the <TableInStr> marker, where the finished table is
            ' inserted at the end. The last </Labels> is used, and 9 is the length of "</Labels>".
            ' A block at the start gets the marker in front of the text that follows it.
            If InStr(Input1, "<Labels Rows=") = 1 Then
                Input1 = "<TableInStr>" & Mid(Input1, InStrRev(Input1, "</Labels>") + 9, Len(Input1))
            Else
                Input1 = Mid(Input1, 1, InStr(Input1, "<Labels Rows=") - 1) & "<TableInStr>" & Mid(Input1, InStrRev(Input1, "</Labels>") + 9, Len(Input1))
            End If

            ' A bare "<" left here would also become the marker.
            If Input1 = "<" Then Input1 = "<TableInStr>"

            ' The division yields a Double that is rounded into the Integer. With 3 columns each
            ' cell gets 33%, so the table is 99% wide; with 7 columns it is 14% and 98%.
            LabelWidth = 100 / LabelColumns
            LabelTotalWidth = LabelWidth * LabelColumns
        End If

        ' Expected form: "<List Rows=N>row template</List>". N is the number of rows per page
        ' before a page break.
        If InStr(Input1, "<List Rows=") Then
            ShowListRequested = True

            Dim temp As String = Mid(Input1, InStr(Input1, "<List Rows="), Len(Input1))
            ListRowsStr = Trim(Mid(temp, Len("<List Rows=") + 1, InStr(temp, ">") - Len("<List Rows=") - 1))

            ' "x" in any case means no paging: with 100000000 rows per page a break is never
            ' reached in practice.
            If ListRowsStr.ToLower = "x" Then
                ListRowsCount = 100000000
            Else
                ListRowsCount = CInt(ListRowsStr)
            End If

            ' The row template is the text between the first ">" after the tag and the first
            ' "</List>".
            ListStrStart = Mid(temp, InStr(temp, ">") + 1, InStr(temp, "</List>") - (InStr(temp, ">") + 1))
            ListStrStart = Replace(ListStrStart, "</List>", "", 1, -1, CompareMethod.Binary)

            If InStr(Input1, "<List Rows=") = 1 Then
                ' A block at the start gets the marker in front of the text that follows it.
                Input1 = "<ListInStr>" & Mid(Input1, InStrRev(Input1, "</List>") + 7, Len(Input1))
            Else
                ' The block up to the last "</List>" (7 characters) is swapped for the <ListInStr>
                ' marker, where the finished rows are inserted at the end.
                Input1 = Mid(Input1, 1, InStr(Input1, "<List Rows=") - 1) & "<ListInStr>" & Mid(Input1, InStrRev(Input1, "</List>") + 7, Len(Input1))
            End If

            ' When the template is only the block, the wrapper is just the marker and there is no
            ' text to repeat around page breaks.
            If Input1 = "<" Then
                Input1 = "<ListInStr>"
                ListInStrStart = ""
                ListInStrEnd = ""
            Else
                ' The wrapper text before and after the marker (11 characters) is written around
                ' each list page break, so headers and footers repeat on every page.
                ListInStrStart = Mid(Input1, 1, InStr(Input1, "<ListInStr>") - 1)
                ListInStrEnd = Mid(Input1, InStr(Input1, "<ListInStr>") + 11, Len(Input1))
            End If
        End If

        ' Result columns whose tag appears in the template are collected here. Each one is fetched
        ' per user with its own query in the row loop.
        Dim MergeMailDataField As New List(Of String)

        For Each DC As DataColumn In Dta.Tables(0).Columns

            Dim CurColumnName As String = DC.ColumnName.ToLower

            ' The mobilephone column never becomes a column tag; <MobilePhone> is filled by the
            ' fixed replacement in the row loop.
            If CurColumnName <> "mobilephone" Then
            Else
                Continue For
            End If

            ' The match is binary, so the tag must use the column name's exact case, such as
            ' "<StudieNr>".
            If InStr(inputstring2, "<" & DC.ColumnName & ">") Then
                MergeMailDataField.Add(DC.ColumnName)
                inputstring2 = Replace(inputstring2, "<" & DC.ColumnName & ">", "", 1, -1, CompareMethod.Binary)
                ShowTabelFieldRequested = True
            End If
        Next

        ' Reached with zero rows only when ReturnLetterIfUserNotFound let the method continue; the
        ' stripped template is returned as it is.
        If Dta.Tables(0).Rows.Count = 0 Then
            Return inputstring2
        End If

        ' inputstring2 now holds one letter at a time in letter mode, or the growing table or list
        ' body in label and list mode.
        inputstring2 = ""
        ' Holds the UserID of the last appended output, so a pass that ends on the same user does
        ' not append the letter again.
        Dim TempRowCounter As String = ""
        ' In letter mode each outer pass renders one user and leaves the inner loop through Exit
        ' For, so the next pass starts one row later and skips the rendered user as a duplicate.
        ' In label and list mode one pass walks all rows, and "i = n" ends the outer loop after
        ' it.
        For i As Integer = 0 To Dta.Tables(0).Rows.Count - 1
            ' In letter mode a pass renders a letter only when it reaches a user of a wanted type.
            Dim Rendered As Boolean = ShowLabelsRequested Or ShowListRequested
            For n As Integer = i To Dta.Tables(0).Rows.Count - 1
                Dim DR As DataRow = Dta.Tables(0).Rows(n)
                SR = Nothing


                ' Per-row values are cleared so a null-free row never shows a value left over from
                ' the row before.
                Description = ""
                Adresse = ""
                City = ""
                PostNummer = ""
                Phone = ""
                Email = ""
                Aktivitet2 = ""
                PhoneNumber = ""
                MobilePhone = ""
                StartDate = ""
                EndDate = ""
                FirstName = ""
                LastName = ""
                UPN = ""
                IDFromAdministrativeSystem = ""
                Birthday = ""

                ' Replace tags

                UserID = dr!StudieNr

                ' UserID is the row's StudieNr. A user with several rows, for example several
                ' activities, is rendered once, from the first row in sort order. TagValue2
                ' changes before the type check, so the duplicate rows of a user of an unwanted
                ' type are skipped as well.
                If TagValue2 <> UserID Then
                    TagValue2 = UserID
                    ' UserName holds the lowercased RecordType here, not a user name.
                    UserName = dr!RecordType.ToString.ToLower

                    ' 0 accepts every type; 1 accepts only "employee"; 2 accepts "student",
                    ' "multiple users" and "guest users". Any other value renders nothing.
                    If CanBeUsedOnUserType = 0 Or (CanBeUsedOnUserType = 1 And UserName = "employee") Or (CanBeUsedOnUserType = 2 And (UserName = "student" Or UserName = "multiple users" Or UserName = "guest users")) Then


                        ' A label opens a new table row when it is the first cell of that row, and
                        ' every cell starts with the cell template.
                        If ShowLabelsRequested Then
                            If LabelCounter = 0 Then
                                inputstring2 &= "<tr><td style=""width:" & LabelWidth & "%;"">" & LabelStyleOptions
                            Else
                                inputstring2 &= "<td style=""width:" & LabelWidth & "%;"">" & LabelStyleOptions
                            End If
                        Else
                            ' A list appends one copy of the row template; letter mode starts the
                            ' buffer over from the full template, so it holds exactly one letter.
                            If ShowListRequested Then
                                inputstring2 &= ListStrStart
                            Else
                                inputstring2 = Input1
                            End If
                        End If

                        ' Text fields get < and > escaped as &lt; and &gt;. Data then cannot open
                        ' HTML tags or be taken for a merge tag by a later Replace in this loop.
                        ' Dates and IDs are copied unescaped.
                        If dr!Aktivitet Is DBNull.Value Then
                            Aktivitet2 = ExportSplitStr
                        Else
                            Aktivitet2 = dr!Aktivitet.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!Fullname Is DBNull.Value Then
                            Description = ExportSplitStr
                        Else
                            Description = dr!Fullname.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!PhoneNumber Is DBNull.Value Then
                            PhoneNumber = ExportSplitStr
                        Else
                            PhoneNumber = dr!PhoneNumber.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!Mobilephone Is DBNull.Value Then
                            MobilePhone = ExportSplitStr
                        Else
                            MobilePhone = dr!Mobilephone.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!StartDato Is DBNull.Value Then
                            StartDate = ExportSplitStr
                        Else
                            StartDate = dr!StartDato
                        End If
                        If dr!SlutDato Is DBNull.Value Then
                            EndDate = ExportSplitStr
                        Else
                            EndDate = dr!SlutDato
                        End If
                        If dr!ForNavne Is DBNull.Value Then
                            FirstName = ExportSplitStr
                        Else
                            FirstName = dr!ForNavne.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!EfterNavn Is DBNull.Value Then
                            LastName = ExportSplitStr
                        Else
                            LastName = dr!EfterNavn.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!IDFromAdministrativeSystem Is DBNull.Value Then
                            IDFromAdministrativeSystem = ExportSplitStr
                        Else
                            IDFromAdministrativeSystem = dr!IDFromAdministrativeSystem
                        End If
                        If dr!BirthDay Is DBNull.Value Then
                            Birthday = ExportSplitStr
                        Else
                            Birthday = dr!BirthDay
                        End If
                        If dr!ActivityDescription Is DBNull.Value Then
                            AktivitetsBeskrivelse = ExportSplitStr
                        Else
                            AktivitetsBeskrivelse = dr!ActivityDescription.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!Kort_Betegnelse Is DBNull.Value Then
                            ' The ActivityShortDescription parameter is overwritten here with each
                            ' row's Kort_Betegnelse.
                            ActivityShortDescription = ExportSplitStr
                        Else
                            ActivityShortDescription = dr!Kort_Betegnelse.replace("<", "&lt;").replace(">", "&gt;")
                        End If
                        If dr!Aktiviteter_StartDato Is DBNull.Value Then
                            Aktiviteter_StartDato = ExportSplitStr
                        Else
                            Aktiviteter_StartDato = dr!Aktiviteter_StartDato
                        End If
                        If dr!Aktiviteter_SlutDato Is DBNull.Value Then
                            Aktiviteter_SlutDato = ExportSplitStr
                        Else
                            Aktiviteter_SlutDato = dr!Aktiviteter_SlutDato
                        End If

                        ' IIf falls back to ExportSplitStr for empty values, so in CSV mode an
                        ' empty field still leaves a ";".
                        inputstring2 = Replace(inputstring2, "<Username>", IIf(UserID <> "", UserID, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Activity>", IIf(Aktivitet2 <> "", Aktivitet2, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Name>", IIf(Description <> "", Description, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ' A null SecretAddress counts as False. When it is True, address, city and
                        ' postal code all print as "-".
                        If CBool(IIf(Not dr!SecretAddress Is DBNull.Value, dr!SecretAddress, False)) = False Then

                            If dr!Adresse Is DBNull.Value Then
                                Adresse = ExportSplitStr
                            Else
                                Adresse = dr!Adresse.replace("<", "&lt;").replace(">", "&gt;")
                                Adresse = IIf(Adresse <> "", Adresse, ExportSplitStr)
                            End If
                            If dr!City Is DBNull.Value Then
                                City = ExportSplitStr
                            Else
                                City = dr!City.replace("<", "&lt;").replace(">", "&gt;")
                                City = IIf(City <> "", City, ExportSplitStr)
                            End If
                            If dr!PostNummer Is DBNull.Value Then
                                PostNummer = ExportSplitStr
                            Else
                                PostNummer = dr!PostNummer.replace("<", "&lt;").replace(">", "&gt;")
                                PostNummer = IIf(PostNummer <> "", PostNummer, ExportSplitStr)
                            End If
                        Else
                            Adresse = "-"
                            City = "-"
                            PostNummer = "-"
                        End If

                        inputstring2 = Replace(inputstring2, "<Address>", IIf(Adresse <> "", Adresse, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<City>", IIf(City <> "", City, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Postal code>", IIf(PostNummer <> "", PostNummer, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Phone>", IIf(PhoneNumber <> "", PhoneNumber, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<MobilePhone>", IIf(MobilePhone <> "", MobilePhone, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<StartDate>", IIf(StartDate <> "", StartDate, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<EndDate>", IIf(EndDate <> "", EndDate, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ' Repeated here because in letter mode the buffer is a fresh copy of
                        ' Input1, which still holds these tags.
                        inputstring2 = Replace(inputstring2, "<Date>", Now.Date, 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Time>", TimeOfDay, 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Firstname>", IIf(FirstName <> "", FirstName, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Lastname>", IIf(LastName <> "", LastName, ExportSplitStr), 1, -1, CompareMethod.Binary)

                        ' RowCount numbers every rendered row across the whole output, so the
                        ' third rendered user gets <RowCounter> 3. PageRowCount and PageRowCounter
                        ' restart at each label or list page break.
                        RowCount += 1
                        inputstring2 = Replace(inputstring2, "<RowCounter>", RowCount, 1, -1, CompareMethod.Binary)
                        NoOfRows += 1
                        PageRowCount += 1
                        PageRowCounter += 1
                        inputstring2 = Replace(inputstring2, "<PageRowCounter>", PageRowCounter, 1, -1, CompareMethod.Binary)

                        ' CPR fills <SSN> for students only with ShowSSN and for employees only
                        ' with ShowEmployeeSSN. Other record types and hidden cases print "-". A
                        ' null CPR becomes ExportSplitStr.
                        If ShowSSN And dr!RecordType.ToString.ToLower = "student" Then
                            SSN = IIf(dr!CPR Is DBNull.Value, "", dr!CPR)
                        Else
                            If ShowEmployeeSSN And dr!RecordType.ToString.ToLower = "employee" Then
                                SSN = IIf(dr!CPR Is DBNull.Value, "", dr!CPR)
                            Else
                                SSN = "-"

                            End If
                        End If
                        inputstring2 = Replace(inputstring2, "<SSN>", IIf(SSN <> "", SSN, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<IDFromAdministrativeSystem>", IIf(IDFromAdministrativeSystem <> "", IDFromAdministrativeSystem, ExportSplitStr), 1, -1, CompareMethod.Binary)

                        inputstring2 = Replace(inputstring2, "<BirthDay>", IIf(Birthday <> "", Birthday, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Activity description>", IIf(AktivitetsBeskrivelse <> "", AktivitetsBeskrivelse, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Activity short description>", IIf(ActivityShortDescription <> "", ActivityShortDescription, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Activity StartDate>", IIf(Aktiviteter_StartDato <> "", Aktiviteter_StartDato, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        inputstring2 = Replace(inputstring2, "<Activity EndDate>", IIf(Aktiviteter_SlutDato <> "", Aktiviteter_SlutDato, ExportSplitStr), 1, -1, CompareMethod.Binary)

                        ' The activity tags in the list wrapper and in Input1 are consumed on the
                        ' first rendered row, so text around the block keeps that row's activity
                        ' values for the whole output.
                        ListInStrStart = Replace(ListInStrStart, "<Date>", Now.Date, 1, -1, CompareMethod.Binary)
                        ListInStrStart = Replace(ListInStrStart, "<Activity>", IIf(Aktivitet2 <> "", Aktivitet2, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrStart = Replace(ListInStrStart, "<Activity description>", IIf(AktivitetsBeskrivelse <> "", AktivitetsBeskrivelse, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrStart = Replace(ListInStrStart, "<Activity short description>", IIf(ActivityShortDescription <> "", ActivityShortDescription, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrStart = Replace(ListInStrStart, "<Activity StartDate>", IIf(Aktiviteter_StartDato <> "", Aktiviteter_StartDato, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrStart = Replace(ListInStrStart, "<Activity EndDate>", IIf(Aktiviteter_SlutDato <> "", Aktiviteter_SlutDato, ExportSplitStr), 1, -1, CompareMethod.Binary)

                        ListInStrEnd = Replace(ListInStrEnd, "<Date>", Now.Date, 1, -1, CompareMethod.Binary)
                        ListInStrEnd = Replace(ListInStrEnd, "<Activity>", IIf(Aktivitet2 <> "", Aktivitet2, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrEnd = Replace(ListInStrEnd, "<Activity description>", IIf(AktivitetsBeskrivelse <> "", AktivitetsBeskrivelse, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrEnd = Replace(ListInStrEnd, "<Activity short description>", IIf(ActivityShortDescription <> "", ActivityShortDescription, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrEnd = Replace(ListInStrEnd, "<Activity StartDate>", IIf(Aktiviteter_StartDato <> "", Aktiviteter_StartDato, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        ListInStrEnd = Replace(ListInStrEnd, "<Activity EndDate>", IIf(Aktiviteter_SlutDato <> "", Aktiviteter_SlutDato, ExportSplitStr), 1, -1, CompareMethod.Binary)

                        Input1 = Replace(Input1, "<Date>", Now.Date, 1, -1, CompareMethod.Binary)
                        Input1 = Replace(Input1, "<Activity>", IIf(Aktivitet2 <> "", Aktivitet2, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        Input1 = Replace(Input1, "<Activity description>", IIf(AktivitetsBeskrivelse <> "", AktivitetsBeskrivelse, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        Input1 = Replace(Input1, "<Activity short description>", IIf(ActivityShortDescription <> "", ActivityShortDescription, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        Input1 = Replace(Input1, "<Activity StartDate>", IIf(Aktiviteter_StartDato <> "", Aktiviteter_StartDato, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        Input1 = Replace(Input1, "<Activity EndDate>", IIf(Aktiviteter_SlutDato <> "", Aktiviteter_SlutDato, ExportSplitStr), 1, -1, CompareMethod.Binary)


                        If ShowImageRequested Then
                            'Using relative path
                            Dim jpegFilename As String = System.AppDomain.CurrentDomain.SetupInformation.PrivateBinPath & "\..\Pictures\" & TagValue2
                            ' Pictures are looked up as <StudieNr>.jpg, then <StudieNr>.jpeg,
                            ' beside the bin folder. Embedded mode inlines the file bytes as a
                            ' base64 data URI, or writes the no_pict.png path when neither file
                            ' exists.
                            If Options.BurnImageIntoHtml Then
                                If System.IO.File.Exists(jpegFilename & ".jpg") Then
                                    inputstring2 = Replace(inputstring2, "<Picture>", "data:image/png;base64, " & Convert.ToBase64String(File.ReadAllBytes(jpegFilename & ".jpg")))
                                Else
                                    If System.IO.File.Exists(jpegFilename & ".jpeg") Then
                                        inputstring2 = Replace(inputstring2, "<Picture>", "data:image/png;base64, " & Convert.ToBase64String(File.ReadAllBytes(jpegFilename & ".jpeg")))
                                    Else
                                        inputstring2 = Replace(inputstring2, "<Picture>", System.AppDomain.CurrentDomain.SetupInformation.PrivateBinPath & "\..\Images\no_pict.png", 1, -1, CompareMethod.Binary)
                                    End If
                                End If
                            Else
                                ' Mail mode writes a cid: reference to a MIME part named after the
                                ' StudieNr, or "cid:nopicture" when no file exists. Otherwise the
                                ' picture is a URL from ServerURL and GetImage.
                                If Options.includeImagesInMails Then
                                    If System.IO.File.Exists(jpegFilename & ".jpg") Then
                                        inputstring2 = Replace(inputstring2, "<Picture>", "cid:" & TagValue2, 1, -1, CompareMethod.Binary)
                                    Else
                                        If System.IO.File.Exists(jpegFilename & ".jpeg") Then
                                            inputstring2 = Replace(inputstring2, "<Picture>", "cid:" & TagValue2, 1, -1, CompareMethod.Binary)
                                        Else
                                            inputstring2 = Replace(inputstring2, "<Picture>", "cid:nopicture", 1, -1, CompareMethod.Binary)
                                        End If
                                    End If
                                Else
                                    inputstring2 = Replace(inputstring2, "<Picture>", ServerURL & GetImage(PictureTypes.Employee, TagValue2, True), 1, -1, CompareMethod.Binary)
                                End If
                            End If
                        End If
                        ' The row's AddFirstChar2Path flag decides the output. For StudieNr
                        ' "ab123" AddFirstChar2Path gives "a" and AddLastChar2Path gives "3"; a
                        ' False flag writes ExportSplitStr.
                        If AddFirstChar2PathRequested Then
                            inputstring2 = Replace(inputstring2, "<AddFirstChar2Path>", If(dr!AddFirstChar2Path = True, Mid(TagValue2, 1, 1), ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If
                        If AddLastChar2PathRequested Then
                            inputstring2 = Replace(inputstring2, "<AddLastChar2Path>", If(dr!AddLastChar2Path = True, Mid(TagValue2, Len(TagValue2), 1), ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If

                        If ShowPasswordRequested Then
                            'User password
                            Dim DoEmpCorrect As Boolean = False
                            ' The generated password is shown for record types other than employee
                            ' and student, and whenever the CPR value of that type is shown. When
                            ' CPR is hidden, it is shown only if the PasswordComboBox column does
                            ' not mention "CPR"; otherwise <Password> becomes ExportSplitStr.
                            If dr!RecordType.ToString.ToLower <> "employee" And dr!RecordType.ToString.ToLower <> "student" Then DoEmpCorrect = True
                            If ShowSSN And dr!RecordType.ToString.ToLower = "student" Then DoEmpCorrect = True
                            If ShowEmployeeSSN And dr!RecordType.ToString.ToLower = "employee" Then DoEmpCorrect = True
                            If DoEmpCorrect = False Then
                                If Not ShowSSN And dr!RecordType.ToString.ToLower = "student" Then
                                    If Not dr!PasswordComboBox.ToString.Contains("CPR") Then DoEmpCorrect = True
                                Else
                                    If Not ShowEmployeeSSN And dr!RecordType.ToString.ToLower = "employee" Then
                                        If Not dr!PasswordComboBox.ToString.Contains("CPR") Then DoEmpCorrect = True
                                    End If
                                End If
                            End If

                            If DoEmpCorrect Then
                                If SingleUser = 1 Then
                                    Dim tPwd As String = CreatePasswordFromBusinessTables(TagValue2, False)
                                    inputstring2 = Replace(inputstring2, "<Password>", IIf(tPwd <> "", tPwd, ExportSplitStr), 1, -1, CompareMethod.Binary)
                                Else
                                    Dim tPwd As String = CreatePasswordFromStudentsTable(TagValue2, False)
                                    inputstring2 = Replace(inputstring2, "<Password>", IIf(tPwd <> "", tPwd, ExportSplitStr), 1, -1, CompareMethod.Binary)
                                End If
                            Else
                                inputstring2 = Replace(inputstring2, "<Password>", ExportSplitStr, 1, -1, CompareMethod.Binary)
                            End If
                        End If
                        If ShowCurrentPasswordRequested Then
                            'Current Password
                            Dim Password As String = ""
                            ' With DoNotShowCurrent the tag always becomes ExportSplitStr and no
                            ' decryption is attempted.
                            If Not Options.DoNotShowCurrent Then Password = GetDeCryptedPassword(TagValue2, False, cn)
                            inputstring2 = Replace(inputstring2, "<Current Password>", IIf(Password <> "", Password, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If

                        If ShowPasswordAsterisksRequested Then
                            'Password asterisks
                            Dim Password As String = ""
                            Dim Password2 As String
                            ' A library exception from the generator leaves Password empty instead
                            ' of stopping the merge.
                            Try
                                Password = If(SingleUser = 1, CreatePasswordFromBusinessTables(TagValue2, False), CreatePasswordFromStudentsTable(TagValue2, False))
                            Catch ex As ELDANOR.ELDANORException
                            End Try
                            Password2 = ""
                            Try
                                Password2 = GetDeCryptedPassword(TagValue2, True, cn)
                            Catch ex As ELDANOR.ELDANORException
                                ' If the stored password cannot be decrypted, the generated one is
                                ' used in its place, so the two compare equal. Other library
                                ' exception codes leave Password2 empty.
                                If ex.ExceptionCode = ELDANOR.ELDANORExceptionCode.CannotDecryptPassword Then Password2 = Password
                            End Try
                            ' If the generated password is "Abc123" and the stored one is also
                            ' "Abc123", the tag shows "Abc123"; if the stored one differs, it
                            ' shows "********". Two empty values count as equal and give
                            ' ExportSplitStr.
                            If Password = Password2 Then
                                inputstring2 = Replace(inputstring2, "<Password asterisks>", IIf(Password <> "", Password, ExportSplitStr), 1, -1, CompareMethod.Binary)
                            Else
                                inputstring2 = Replace(inputstring2, "<Password asterisks>", "********", 1, -1, CompareMethod.Binary)
                            End If
                        End If

                        If ShowDepartmentRequested Then
                            'afdeling
                            If dr!AfdelingsNavn Is DBNull.Value Then
                                ' The department name comes from the joined row. A null becomes
                                ' ExportSplitStr, and the name is escaped like the other text
                                ' fields.
                                afdelingsnavn = ExportSplitStr
                            Else
                                afdelingsnavn = dr!AfdelingsNavn.replace("<", "&lt;").replace(">", "&gt;")
                            End If
                            inputstring2 = Replace(inputstring2, "<Department>", IIf(afdelingsnavn <> "", afdelingsnavn, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If

                        If ShowLocationRequested Then
                            'lokation
                            If dr!Lokation Is DBNull.Value Then
                                lokation = ExportSplitStr
                            Else
                                lokation = dr!Lokation.replace("<", "&lt;").replace(">", "&gt;")
                            End If
                            inputstring2 = Replace(inputstring2, "<Location>", IIf(lokation <> "", lokation, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If

                        If ShowSystemsRequested Then
                            ' Systems are looked up by SLI_ID, not by the row, so every row gets
                            ' the same list. Without a numeric SLI_ID there are none.
                            Systems = If(IsNumeric(SLI_ID), GetSystemsForUser(CInt(SLI_ID)), "")
                            inputstring2 = Replace(inputstring2, "<Systems>", IIf(Systems <> "", Systems, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If


                        If ShowHomeDriveLetterRequested Or ShowHomeDrivePathRequested Or ShowEmailRequested Or ShowOfficeRequested Or ShowDescriptionRequested Or ShowProfilePathRequested Or ShowUPNRequested Or ShowNetBiosNameRequested Then

                            ' Domain credentials are read from DomainAccounts only when
                            ' FQDNAddUser changes, so consecutive users of one domain share a
                            ' single DirectoryEntry. When no account row exists, DA is left as it
                            ' was.
                            If TagValue <> dr!FQDNAddUser Then

                                SQLStr = "Select * from DomainAccounts Where (Domain = '" & dr!FQDNAddUser.ToString.Replace("'", "''") & "')"

                                Dim cmd2 As New SqlCommand(SQLStr, cn)
                                cmd2.CommandTimeout = CommandTimeOut
                                SR2 = cmd2.ExecuteReader
                                If SR2.HasRows Then
                                    SR2.Read()
                                    DA = Nothing
                                    DA = New DirectoryEntry("LDAP://" & SR2!Domain, SR2!Domain & "\" & SR2!DomainUser, SR2!DomainPassword)
                                End If
                                SR2.Close()
                                TagValue = dr!FQDNAddUser
                            End If

                        End If

                        ' NetBiosName is missing from this list because it needs only DA, not a
                        ' per-user search result.
                        If ShowHomeDriveLetterRequested Or ShowHomeDrivePathRequested Or ShowEmailRequested Or ShowOfficeRequested Or ShowDescriptionRequested Or ShowProfilePathRequested Or ShowUPNRequested Then
                            If Not DA Is Nothing Then
                                ' The directory search is keyed by the StudieNr. With no
                                ' DirectoryEntry, SR stays Nothing and every directory tag below
                                ' becomes ExportSplitStr.
                                SR = adwebclass.GetUserInfoNew(TagValue2, DA)
                            End If
                        End If

                        ' Each directory tag takes the first value of its attribute. A missing
                        ' attribute gives ExportSplitStr; only office, description and UPN values
                        ' are escaped.
                        If ShowHomeDriveLetterRequested Then
                            'HomeDrive letter
                            If SR Is Nothing Then
                                inputstring2 = Replace(inputstring2, "<HomeDriveLetter>", ExportSplitStr, 1, -1, CompareMethod.Binary)
                            Else
                                Dim HomeDriveLetter As String = ""
                                If SR.Properties("homeDrive").Count > 0 Then HomeDriveLetter = SR.Properties("homeDrive")(0)

                                inputstring2 = Replace(inputstring2, "<HomeDriveLetter>", IIf(HomeDriveLetter <> "", HomeDriveLetter, ExportSplitStr), 1, -1, CompareMethod.Binary)
                            End If
                        End If
                        If ShowHomeDrivePathRequested Then
                            'HomeDrive Path
                            If SR Is Nothing Then
                                inputstring2 = Replace(inputstring2, "<HomeDrivePath>", ExportSplitStr, 1, -1, CompareMethod.Binary)
                            Else
                                Dim HomeDrivePath As String = ""
                                If SR.Properties("homeDirectory").Count > 0 Then HomeDrivePath = SR.Properties("homeDirectory")(0)

                                inputstring2 = Replace(inputstring2, "<HomeDrivePath>", IIf(HomeDrivePath <> "", HomeDrivePath, ExportSplitStr), 1, -1, CompareMethod.Binary)
                            End If
                        End If
                        If ShowProfilePathRequested Then
                            'Profile path 
                            If SR Is Nothing Then
                                inputstring2 = Replace(inputstring2, "<ProfilePath>", ExportSplitStr, 1, -1, CompareMethod.Binary)
                            Else
                                Dim ProfilePath As String = ""
                                If SR.Properties("profilePath").Count > 0 Then ProfilePath = SR.Properties("profilePath")(0)

                                inputstring2 = Replace(inputstring2, "<ProfilePath>", IIf(ProfilePath <> "", ProfilePath, ExportSplitStr), 1, -1, CompareMethod.Binary)
                            End If
                        End If
                        If ShowEmailRequested Then
                            'Email
                            If SR Is Nothing Then
                                inputstring2 = Replace(inputstring2, "<Email>", ExportSplitStr, 1, -1, CompareMethod.Binary)
                            Else
                                Dim Email2 As String = ""
                                If SR.Properties("mail").Count > 0 Then Email2 = SR.Properties("mail")(0)

                                inputstring2 = Replace(inputstring2, "<Email>", IIf(Email2 <> "", Email2, ExportSplitStr), 1, -1, CompareMethod.Binary)
                            End If
                        End If
                        If ShowOfficeRequested Then
                            'Office
                            If SR Is Nothing Then
                                inputstring2 = Replace(inputstring2, "<Office>", ExportSplitStr, 1, -1, CompareMethod.Binary)
                            Else
                                Dim Office As String = ""
                                If SR.Properties("physicalDeliveryOfficeName").Count > 0 Then
                                    Office = SR.Properties("physicalDeliveryOfficeName")(0).replace("<", "&lt;").replace(">", "&gt;")
                                End If

                                inputstring2 = Replace(inputstring2, "<Office>", IIf(Office <> "", Office, ExportSplitStr), 1, -1, CompareMethod.Binary)
                            End If
                        End If
                        If ShowDescriptionRequested Then
                            'Description
                            If SR Is Nothing Then
                                inputstring2 = Replace(inputstring2, "<Description>", ExportSplitStr, 1, -1, CompareMethod.Binary)
                            Else
                                Dim FullName As String = ""
                                If SR.Properties("Description").Count > 0 Then
                                    FullName = SR.Properties("Description")(0).replace("<", "&lt;").replace(">", "&gt;")
                                End If

                                inputstring2 = Replace(inputstring2, "<Description>", IIf(FullName <> "", FullName, ExportSplitStr), 1, -1, CompareMethod.Binary)
                            End If
                        End If

                        If ShowUPNRequested And Not SR Is Nothing Then
                            'UserPrincipalName
                            Dim UPN2 As String = ""
                            ' UPN stays empty when the attribute is missing, which lets the
                            ' stored-attribute lookup below run.
                            If SR.Properties("userPrincipalName").Count > 0 Then
                                UPN2 = SR.Properties("userPrincipalName")(0).replace("<", "&lt;").replace(">", "&gt;")
                                UPN = UPN2
                            End If
                            inputstring2 = Replace(inputstring2, "<UPN>", IIf(UPN2 <> "", UPN2, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If

                        ' Cleared so the next row never reads this user's search result when no
                        ' new search is made.
                        SR = Nothing

                        If ShowNetBiosNameRequested Then
                            If Not DA Is Nothing Then
                                NetBiosName = adwebclass.GetNetBiosName(DA.Path, DA)
                            End If
                        End If

                        ' NetBiosName is not reset per row; when DA is Nothing it keeps the last
                        ' value found.
                        If ShowNetBiosNameRequested Then inputstring2 = Replace(inputstring2, "<NetBiosName>", IIf(NetBiosName <> "", NetBiosName, ExportSplitStr), 1, -1, CompareMethod.Binary)

                        ' Runs when the directory gave no UPN. The userPrincipalName stored in the
                        ' database is used wherever <UPN> is still in the buffer.
                        If ShowUPNRequested And UPN = "" Then
                            Dim tadaa As AD_Attribute = GetADAttributeFromDB(TagValue2, "userPrincipalName", "User")
                            If tadaa Is Nothing Then
                                UPN = ExportSplitStr
                            Else
                                UPN = tadaa.Value
                            End If
                            inputstring2 = Replace(inputstring2, "<UPN>", IIf(UPN <> "", UPN, ExportSplitStr), 1, -1, CompareMethod.Binary)
                        End If
                        ' One query per column tag and user reads the first non-empty value for
                        ' this StudieNr, limited to Aktivitet when given. Because of the ordering,
                        ' values '', 'B' and 'A' yield 'A'; with no value the tag becomes
                        ' ExportSplitStr.
                        If ShowTabelFieldRequested Then
                            Dim sb As New System.Text.StringBuilder
                            For Each str As String In MergeMailDataField
                                sb.Clear()
                                ' The column name comes from the result schema. The StringBuilder
                                ' is cleared each time so each tag gets its own query text.
                                sb.AppendLine("Select Top 1 " & str & " From Students Where (IsNull(" & str & ", '') <> '') ")
                                sb.AppendLine(" And (StudieNr = '" & TagValue2.Replace("'", "''") & "') ")
                                If Aktivitet <> "" Then sb.AppendLine(" And (Aktivitet = '" & Aktivitet.Replace("'", "''") & "') ")
                                sb.AppendLine(" Order By " & str)
                                Dim Cmd2 As New SqlClient.SqlCommand(sb.ToString, cn)
                                Cmd2.CommandTimeout = CommandTimeOut
                                SR5 = Cmd2.ExecuteReader
                                If SR5.HasRows Then
                                    SR5.Read()
                                    inputstring2 = Replace(inputstring2, "<" & str & ">", SR5.Item(str), 1, -1, CompareMethod.Binary)
                                Else
                                    inputstring2 = Replace(inputstring2, "<" & str & ">", ExportSplitStr, 1, -1, CompareMethod.Binary)
                                End If
                                SR5.Close()
                            Next
                        End If

                        ' Counts cells in the current label row. It is increased in every mode and
                        ' reset after each appended output.
                        LabelCounter += 1

                        If ShowLabelsRequested Then
                            inputstring2 &= "</td>"
                        Else
                            If ShowListRequested Then

                            Else
                                ' Letter mode stops here after one rendered user. Rendered lets
                                ' the code after the inner loop append this letter.
                                Rendered = True
                                Exit For
                            End If
                        End If
                        If ShowLabelsRequested Then
                            ' After LabelColumns cells the row is closed; after LabelRows full
                            ' rows the page is complete.
                            If LabelCounter = LabelColumns Then
                                inputstring2 &= "</tr>"
                                PageLabelCounter += 1
                                LabelCounter = 0
                                If PageLabelCounter = LabelRows Then
                                    ' A new page is opened only when rows remain, so the output
                                    ' never ends with an empty table.
                                    If n <> Dta.Tables(0).Rows.Count - 1 Then
                                        ' The finished page is closed, and a page break and a new
                                        ' table with the same width and attributes follow.
                                        ' <PageRowCount> tags on that page get its label count,
                                        ' for example 6 on a full 3 by 2 page.
                                        inputstring2 &= "</table>" & PageBreakStr & "<table style=""width:" & LabelTotalWidth & "%;"" " & TableStyleOptions & " > "
                                        inputstring2 = Replace(inputstring2, "<PageRowCount>", PageRowCount, 1, -1, CompareMethod.Binary)
                                        PageRowCounter = 0
                                        PageRowCount = 0
                                    End If
                                    PageLabelCounter = 0
                                End If
                            End If

                        End If

                        If ShowListRequested Then
                            RowCounter += 1
                            ' With Rows=20 and 45 users, breaks follow rows 20 and 40. Each break
                            ' closes with the wrapper text after the list and reopens with the
                            ' text before it, and the last page holds 5 rows.
                            If RowCounter = ListRowsCount Then
                                If n <> Dta.Tables(0).Rows.Count - 1 Then
                                    inputstring2 &= ListInStrEnd & PageBreakStr & ListInStrStart
                                    inputstring2 = Replace(inputstring2, "<PageRowCount>", PageRowCount, 1, -1, CompareMethod.Binary)
                                    PageRowCounter = 0
                                    PageRowCount = 0
                                End If
                                RowCounter = 0
                            End If
                        End If

                    End If
                End If
                ' Moves the outer index past the rows this pass has handled; in label and list
                ' mode this ends the outer loop.
                i = n
            Next
            ' A pass that only met duplicate rows ends with the same UserID as the previous pass,
            ' and one that only met users of other types renders nothing. These checks stop such a
            ' pass from appending the previous letter a second time.
            If TempRowCounter <> UserID And Rendered Then
                ' Records the user just appended so a later pass that ends on the same StudieNr
                ' does not append the output again.
                TempRowCounter = UserID

                If ShowLabelsRequested Then
                    ' The length check keeps Mid's start above zero; the last 5 characters are
                    ' compared with "</tr>", whose length is 5.
                    If inputstring2.Length > 4 Then
                        If Mid(inputstring2, Len(inputstring2) - 4) <> "</tr>" Then
                            ' An unfinished last row is padded with blank cells. Five labels in 2
                            ' columns leave one cell in the third row, so one blank cell is added.
                            While LabelCounter < LabelColumns
                                inputstring2 &= "<td style=""width:" & LabelWidth & "%;"">&nbsp;</td>"
                                LabelCounter += 1
                            End While
                            inputstring2 &= "</tr>"
                        End If
                    End If
                    ' The label body is wrapped in its first table tag here. Page breaks inside it
                    ' already closed and reopened tables with the same attributes.
                    inputstring2 = "<table style=""width:" & LabelTotalWidth & "%;"" " & TableStyleOptions & "> " & inputstring2 & "</table>"
                End If

                ' Label and list counters restart for the next pass. PageRowCount and RowCount
                ' carry on for the final tag replacement.
                PageLabelCounter = 0
                LabelCounter = 0
                RowCounter = 0
                ' <Pagebreak> tags written in the template become PageBreakStr in each output
                ' unit.
                inputstring2 = Replace(inputstring2, "<Pagebreak>", PageBreakStr, 1, -1, CompareMethod.Binary)
                ' With IncludePageBreaks a break precedes every appended unit, the first included.
                If IncludePageBreaks Then
                    ExportStr &= PageBreakStr
                End If
                ' Labels and lists are inserted into the wrapper template at their marker, while a
                ' letter is appended as it is.
                If ShowLabelsRequested Then
                    ExportStr &= Replace(Input1, "<TableInStr>", inputstring2)
                Else
                    If ShowListRequested Then
                        ExportStr &= Replace(Input1, "<ListInStr>", inputstring2)
                    Else
                        ExportStr &= inputstring2
                    End If
                End If
            End If
        Next
        cn.Close()

        ' Tags still left, such as those in list wrappers, get final values: <PageRowCounter> and
        ' <PageRowCount> the counts of the last page, and <RowCount> the total number of rendered
        ' rows, for example 45.
        ExportStr = Replace(ExportStr, "<PageRowCounter>", PageRowCounter, 1, -1, CompareMethod.Binary)
        ExportStr = Replace(ExportStr, "<PageRowCount>", PageRowCount, 1, -1, CompareMethod.Binary)
        ExportStr = Replace(ExportStr, "<RowCount>", RowCount, 1, -1, CompareMethod.Binary)

        ' HTML output with page breaks is prefixed with a style rule that defines the pagebreak
        ' class as page-break-after always; CSV output never gets it.
        If CSVExport = False And ExportStr <> "" And IncludePageBreaks Then
            ExportStr = "<p></p>" & "<style type=""text/css"">.pagebreak {   page-break-after: always;} </style>" & ExportStr
        End If

        Return ExportStr
    End Function
End Class

Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn
Imports UM = UserManagement.UserManagement

<Collection("Database")>
Public Class LetterTests
    ''' <summary>
    ''' Supplied by the "Database" collection fixture; every test calls Host.Start() for a manager
    ''' and then seeds the rows that test needs.
    ''' </summary>
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    ''' <summary>
    ''' Seeds one template, the students ann1 and bo2 (bo2 with a Null city), and three merge lists.
    ''' The tests address these lists as 1, 2 and 3 in insertion order: Welcome has only default
    ''' HTML, Velkommen has both default and second-language HTML, and Empty has neither.
    ''' </summary>
    Private Function StartSchool() As UM
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into ConfigurationTable (Template, FQDNAddUser, PasswordComboBox) Values ('Pupils', 'school.local', 'Username')
Insert Into Students (StudieNr, Fornavne, Efternavn, FullName, City, RecordType, Action, TemplateNumber, PrimaryTemplateNumber) Values
 ('ann1', 'Ann', 'Lee', 'Ann Lee', 'Aarhus', 'Student', 'Add', 1, 1), ('bo2', 'Bo', 'Berg', 'Bo Berg', Null, 'Student', 'Add', 1, 1)
Insert Into ActivitiesWebMergeLists (Name, HTMLCode, HTMLCodeDK) Values ('Welcome', '<p>Dear <Firstname> <Lastname> (<Username>), <City></p>', ''), ('Velkommen', '<p>Hi</p>', '<p>Hej <Firstname></p>'), ('Empty', '', '')")
        Return Manager
    End Function

    <Fact>
    Public Sub WelcomeLettersAreMergedPerUserInTheTemplatesLanguage()
        Dim Manager = StartSchool()
        ' With page breaks off, the letters are joined with nothing between them, so the Contains
        ' and Equal checks below can match exact HTML.
        Dim Options As New UM.MergeLetterOptions With {.IncludePageBreaks = False}
        ' The IDs are passed out of sort order and both letters must still appear. bo2's Null city
        ' merges as an empty string, giving "(bo2), </p>" on the next line.
        Dim Letters As String = Manager.GenerateWelcomeLetterV2({"bo2", "ann1"}, 1, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, Options)
        Assert.Contains("<p>Dear Ann Lee (ann1), Aarhus</p>", Letters)
        Assert.Contains("<p>Dear Bo Berg (bo2), </p>", Letters)
        ' List 2 with the ninth argument True and language 0 returns the second-language HTML, so
        ' <Firstname> becomes "Ann" inside "<p>Hej Ann</p>".
        Assert.Equal("<p>Hej Ann</p>", Manager.GenerateWelcomeLetterV2({"ann1"}, 2, "", "", False, False, False, False, True, 0, "", "", SortOrder.Fullname, Options))
        ' List 1 has an empty second-language code, so the same arguments fall back to its default
        ' HTML.
        Assert.Contains("<p>Dear Ann", Manager.GenerateWelcomeLetterV2({"ann1"}, 1, "", "", False, False, False, False, True, 0, "", "", SortOrder.Fullname, Options))
        ' List 3 has no HTML at all and list 9 has no row, and both give an empty string rather
        ' than an exception.
        Assert.Equal("", Manager.GenerateWelcomeLetterV2({"ann1"}, 3, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, Options))
        Assert.Equal("", Manager.GenerateWelcomeLetterV2({"ann1"}, 9, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, Options))
        ' Default options add page-break markup: the expected text is the empty "<p></p>" followed
        ' by the page-break style block.
        Dim Broken As String = Manager.GenerateWelcomeLetterV2({"ann1"}, 1, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, New UM.MergeLetterOptions)
        Assert.StartsWith("<p></p><style type=""text/css"">.pagebreak", Broken)
        ' Only list 2 carries both codes, so it reports languages 1 and 0. Lists with one code, or
        ' with no row like 9, report only 1.
        Assert.Equal({1, 0}, Manager.GetITRuleLanguages(2).Cast(Of Object)().Select(Function(L) CInt(L)))
        Assert.Equal({1}, Manager.GetITRuleLanguages(3).Cast(Of Object)().Select(Function(L) CInt(L)))
        Assert.Equal({1}, Manager.GetITRuleLanguages(9).Cast(Of Object)().Select(Function(L) CInt(L)))
    End Sub

    <Fact>
    Public Sub CsvExportGivesEverySeparatorForEmptyValues()
        Dim Manager = StartSchool()
        ' The seventh argument True selects CSV output. Each empty value becomes ";" and the
        ' template's own "|" separators stay, so bo2 with no UPN and no city gives "bo2|;|;".
        Dim Csv As String = Manager.ReplaceVariablesTags("<Username>|<UPN>|<City>" & vbCrLf, {"bo2"}, "", "", "", False, True, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions)
        Assert.Equal("bo2|;|;" & vbCrLf, Csv)
    End Sub

    <Fact>
    Public Sub LabelsAndListsBreakPagesAfterTheirRowCounts()
        Dim Manager = StartSchool()
        ' Adds cy3 as an employee, making three records. Sorted by surname they run cy3 (Ash), bo2
        ' (Berg), ann1 (Lee), which is the order the label checks expect.
        SqlServer.Execute(Manager, "Insert Into Students (StudieNr, Fornavne, Efternavn, FullName, RecordType, PrimaryTemplateNumber) Values ('cy3', 'Cy', 'Ash', 'Cy Ash', 'Employee', 1)")
        Dim Sort As SortOrder = SortOrder.SurName
        Dim Labels As String = Manager.ReplaceVariablesTags("<h1>Labels</h1><Labels Rows=1 Columns=2><Username> </Labels>", Nothing, "", "", "", False, False, False, False, 1, "", Sort, False, 0, New UM.MergeLetterOptions)
        ' Rows=1 Columns=2 puts two labels on a page, each cell 100/2 = 50% wide. The third label
        ' starts a new table after PageBreakStr, and the unused cell is filled with &nbsp;. The
        ' comparison is exact, so the second table's extra space before ">" matters.
        Assert.Equal("<h1>Labels</h1><table style=""width:100%;"" > <tr><td style=""width:50%;"">cy3 </td><td style=""width:50%;"">bo2 </td></tr></table>" & Manager.PageBreakStr & "<table style=""width:100%;""  > <tr><td style=""width:50%;"">ann1 </td><td style=""width:50%;"">&nbsp;</td></tr></table>", Labels)
        Dim List As String = Manager.ReplaceVariablesTags("<ul><List Rows=2><li><Username></li></List></ul>", Nothing, "", "", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions)
        ' Rows=2 sorted by full name puts ann1 and bo2 on the first page. cy3 follows
        ' PageBreakStr, and the <ul> wrapper is repeated around it.
        Assert.Equal("<ul><li>ann1</li><li>bo2</li></ul>" & Manager.PageBreakStr & "<ul><li>cy3</li></ul>", List)
        ' With a non-numeric Rows value the last argument changes which records are emitted. The
        ' test pins cy3 for 1, and bo2 then ann1 for 2, both in surname order.
        Assert.Equal("<li>cy3</li>", Manager.ReplaceVariablesTags("<ul><List Rows=x><li><Username></li></List></ul>", Nothing, "", "", "", False, False, False, False, 1, "", Sort, False, 1, New UM.MergeLetterOptions).Replace("<ul>", "").Replace("</ul>", ""))
        Assert.Equal("<li>bo2</li><li>ann1</li>", Manager.ReplaceVariablesTags("<ul><List Rows=x><li><Username></li></List></ul>", Nothing, "", "", "", False, False, False, False, 1, "", Sort, False, 2, New UM.MergeLetterOptions).Replace("<ul>", "").Replace("</ul>", ""))
        ' Text after </List> is kept as is after the merged rows.
        Assert.Equal("cy3,<p>end</p>", Manager.ReplaceVariablesTags("<List Rows=x><Username>,</List><p>end</p>", Nothing, "", "", "", False, False, False, False, 1, "", Sort, False, 1, New UM.MergeLetterOptions))
        ' Three columns give cells 33% wide and a table 99% wide, which is 3 × 33.
        Assert.Equal("<table style=""width:99%;"" > <tr><td style=""width:33%;"">cy3 </td><td style=""width:33%;"">bo2 </td><td style=""width:33%;"">ann1 </td></tr></table><p>end</p>", Manager.ReplaceVariablesTags("<Labels Rows=1 Columns=3><Username> </Labels><p>end</p>", Nothing, "", "", "", False, False, False, False, 1, "", Sort, False, 0, New UM.MergeLetterOptions))
        ' Without a List or Labels block, the whole template repeats once per record.
        Assert.Equal("<p>ann1</p><p>bo2</p>", Manager.ReplaceVariablesTags("<p><Username></p>", Nothing, "", "", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 2, New UM.MergeLetterOptions))
    End Sub

    <Fact>
    Public Sub LettersGoToOneEmployeeByIdOrToTheUsersOfAnActivity()
        Dim Manager = StartSchool()
        ' Adds employee dan4 with SLI id 1, linked through its extra-attribute row to mobile 5550.
        ' It also puts ann1 and bo2 in activity 1a with different start dates.
        SqlServer.Execute(Manager, "
Insert Into SLI (SLI_ID_Employee, Primary_Template_Employees) Values ('dan4', 'Pupils')
Insert Into Sygehus_Lokation (Lokation) Values ('North')
Insert Into Sygehus_Afdelinger (AfdelingsNavn, LokationsID) Values ('Ward', 1)
Insert Into Sygehus_Ekstra_Bruger_Attributer (SLI_ID, MobilTelefon, AfdelingsID) Values (1, '5550', 1)
Update Students Set Aktivitet = '1a', StartDato = '01-08-2020' Where StudieNr = 'ann1'
Update Students Set Aktivitet = '1a', StartDato = '01-08-2999' Where StudieNr = 'bo2'")
        Dim Template As String = "<p><Username> <MobilePhone></p>"
        ' A third argument of "1" resolves to the SLI row with id 1, so the employee's mobile
        ' number is merged. "bo2" resolves to a student who has no mobile, and "2" matches nothing
        ' and yields "".
        Assert.Equal("<p>dan4 5550</p>", Manager.ReplaceVariablesTags(Template, Nothing, "1", "", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
        Assert.Equal("<p>bo2 </p>", Manager.ReplaceVariablesTags(Template, Nothing, "bo2", "", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
        Assert.Equal("", Manager.ReplaceVariablesTags(Template, Nothing, "2", "", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
        ' Selecting by activity 1a returns only ann1 unless the sixth argument is True, which also
        ' brings in bo2.
        Assert.Equal("<p>ann1 </p>", Manager.ReplaceVariablesTags(Template, Nothing, "", "1a", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
        Assert.Equal("<p>ann1 </p><p>bo2 </p>", Manager.ReplaceVariablesTags(Template, Nothing, "", "1a", "", True, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
        ' <Systems> merges to nothing for this user.
        Assert.Equal("<p>ann1 </p>", Manager.ReplaceVariablesTags("<p><Username> <Systems></p>", Nothing, "", "1a", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
        ' An ID array holding a single Nothing produces no output.
        Assert.Equal("", Manager.ReplaceVariablesTags(Template, New String() {Nothing}, "", "", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
        SqlServer.Execute(Manager, "Update Students Set StartDato = '01-08-2999' Where StudieNr = 'ann1'")
        ' Once ann1 has bo2's start date, both users come back without the sixth argument.
        Assert.Equal("<p>ann1 </p><p>bo2 </p>", Manager.ReplaceVariablesTags(Template, Nothing, "", "1a", "", False, False, False, False, 1, "", SortOrder.Fullname, False, 0, New UM.MergeLetterOptions))
    End Sub
End Class

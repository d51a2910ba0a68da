Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn
Imports UM = UserManagement.UserManagement

<Collection("Database")>
Public Class LetterTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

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
        Dim Options As New UM.MergeLetterOptions With {.IncludePageBreaks = False}
        Dim Letters As String = Manager.GenerateWelcomeLetterV2({"bo2", "ann1"}, 1, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, Options)
        Assert.Contains("<p>Dear Ann Lee (ann1), Aarhus</p>", Letters)
        Assert.Contains("<p>Dear Bo Berg (bo2), </p>", Letters)
        Assert.Equal("<p>Hej Ann</p>", Manager.GenerateWelcomeLetterV2({"ann1"}, 2, "", "", False, False, False, False, True, 0, "", "", SortOrder.Fullname, Options))
        Assert.Contains("<p>Dear Ann", Manager.GenerateWelcomeLetterV2({"ann1"}, 1, "", "", False, False, False, False, True, 0, "", "", SortOrder.Fullname, Options))
        Assert.Equal("", Manager.GenerateWelcomeLetterV2({"ann1"}, 3, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, Options))
        Assert.Equal("", Manager.GenerateWelcomeLetterV2({"ann1"}, 9, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, Options))
        Dim Broken As String = Manager.GenerateWelcomeLetterV2({"ann1"}, 1, "", "", False, False, False, False, False, 1, "", "", SortOrder.Fullname, New UM.MergeLetterOptions)
        Assert.StartsWith("<p></p><style type=""text/css"">.pagebreak", Broken)
        Assert.Equal({1, 0}, Manager.GetITRuleLanguages(2).Cast(Of Object)().Select(Function(L) CInt(L)))
        Assert.Equal({1}, Manager.GetITRuleLanguages(3).Cast(Of Object)().Select(Function(L) CInt(L)))
        Assert.Equal({1}, Manager.GetITRuleLanguages(9).Cast(Of Object)().Select(Function(L) CInt(L)))
    End Sub

    <Fact>
    Public Sub CsvExportGivesEverySeparatorForEmptyValues()
        Dim Manager = StartSchool()
        Dim Csv As String = Manager.ReplaceVariablesTags("<Username>|<UPN>|<City>" & vbCrLf, {"bo2"}, "", "", "", False, True, False, False, 1, "", CType(SortOrder.Fullname, SqlClient.SortOrder), False, 0, New UM.MergeLetterOptions)
        Assert.Equal("bo2|;|;" & vbCrLf, Csv)
    End Sub
End Class

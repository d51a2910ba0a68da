Imports ELDANOR
Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn

<Collection("Database")>
Public Class PasswordTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    ''' <summary>
    ''' Every template wraps its core value in "Pre" and "!", so most expected passwords read Pre +
    ''' core + "!". Custom and Length feed the random-custom rules.
    ''' </summary>
    Private Shared Sub AddTemplate(Manager As Global.UserManagement.UserManagement, Template As String, Rule As String, Optional Custom As String = "", Optional Length As Integer = 0)
        SqlServer.Execute(Manager, "Insert Into ConfigurationTable (Template, FQDNAddUser, PasswordPreTextBox, PasswordComboBox, PasswordPostTextBox, PasswordRandomCustom, PasswordRandomCustomLength) Values ('" & Template & "', 'school.local', 'Pre', '" & Rule & "', '!', '" & Custom & "', " & Length & ")")
    End Sub

    ''' <summary>
    ''' Fixes the user data: ann1, Ann Lee, CPR "0102031234", birthday "010203" by default and admin
    ''' id "ADM-7".
    ''' </summary>
    Private Shared Function Generate(Manager As Global.UserManagement.UserManagement, Template As String, Optional Birthday As String = "010203", Optional Initial As String = "", Optional Reset As Boolean = False) As String
        Return Manager.GeneratePassword("ann1", "Ann", "Lee", "0102031234", Birthday, Initial, Template, "ADM-7", Reset)
    End Function

    <Fact>
    Public Sub EachRuleBuildsItsPassword()
        Dim Manager = Host.Start()
        ' Creates one "T-"-prefixed template per rule, all with custom characters "ab" and length
        ' 6.
        For Each Rule In {"", "Username", "FirstName", "SurName", "Birthday", "CPR-løbenummer", "CPR", "IDFromAdministrativeSystem", "InitialPassword", "UNI-C Initial password", "Random", "Random custom", "Random custom - every time", "Mobile"}
            AddTemplate(Manager, "T-" & Rule, Rule, "ab", 6)
        Next
        Assert.Equal("Pre!", Generate(Manager, "T-"))
        Assert.Equal("Preann1!", Generate(Manager, "T-Username"))
        Assert.Equal("PreAnn!", Generate(Manager, "T-FirstName"))
        Assert.Equal("PreLee!", Generate(Manager, "T-SurName"))
        Assert.Equal("Pre010203!", Generate(Manager, "T-Birthday"))
        ' An empty birthday under the Birthday rule throws.
        Assert.Throws(Of Exception)(Function() Generate(Manager, "T-Birthday", ""))
        ' The CPR-løbenummer rule keeps the last four digits of "0102031234", which gives "1234".
        Assert.Equal("Pre1234!", Generate(Manager, "T-CPR-løbenummer"))
        Assert.Equal("Pre0102031234!", Generate(Manager, "T-CPR"))
        Assert.Equal("PreADM-7!", Generate(Manager, "T-IDFromAdministrativeSystem"))
        Assert.Equal("PreOld!", Generate(Manager, "T-InitialPassword", Initial:="Old"))
        Assert.Equal("PreOld!", Generate(Manager, "T-UNI-C Initial password", Initial:="Old"))
        ' The UNI-C rule needs an initial password and throws without one.
        Assert.Throws(Of Exception)(Function() Generate(Manager, "T-UNI-C Initial password"))
        ' An existing initial password is returned as is, without "Pre" or "!". Mobile throws
        ' ArgumentException, and an unknown template throws.
        Assert.Equal("Old", Generate(Manager, "T-Random", Initial:="Old"))
        Assert.Equal("Old", Generate(Manager, "T-Random custom", Initial:="Old"))
        Assert.Throws(Of ArgumentException)(Function() Generate(Manager, "T-Mobile"))
        Assert.Throws(Of Exception)(Function() Generate(Manager, "No such template"))

        SqlServer.Execute(Manager, "Insert Into Students (StudieNr, UserDomain, InitialPassword) Values ('ann1', 'school.local', 'Old')")
        ' With a Students row and no initial password, Random builds Pre + 8 characters, none of
        ' which is I, l or O, + "!". The result is stored in both UserInitialPasswords and
        ' Students.
        Dim Random As String = Generate(Manager, "T-Random")
        Assert.Matches("^Pre[^IlO]{8}!$", Random)
        Assert.Equal(Random, SqlServer.Scalar(Manager, "Select Password From UserInitialPasswords Where UserName = 'ann1' And Domain = 'school.local'"))
        Assert.Equal(Random, SqlServer.Scalar(Manager, "Select InitialPassword From Students Where StudieNr = 'ann1'"))
        ' Passing the stored value back returns it unchanged.
        Assert.Equal(Random, Generate(Manager, "T-Random", Initial:=Random))
        Assert.Matches("^Pre[ab]{6}!$", Generate(Manager, "T-Random custom"))
        ' The every-time rule ignores the initial password only when Reset is True. Without Reset
        ' it returns "Old".
        Assert.Matches("^Pre[ab]{6}!$", Generate(Manager, "T-Random custom - every time", Initial:="Old", Reset:=True))
        Assert.Equal("Old", Generate(Manager, "T-Random custom - every time", Initial:="Old"))
        ' Only the Random call stored a row. The custom rules' passwords were not saved.
        Assert.Equal(1, SqlServer.Scalar(Manager, "Select Count(*) From UserInitialPasswords"))
    End Sub

    <Fact>
    Public Sub PasswordsComeFromTheUsersTableRow()
        Dim Manager = Host.Start()
        AddTemplate(Manager, "Pupils", "CPR")
        AddTemplate(Manager, "Staff", "Username")
        SqlServer.Execute(Manager, "
Insert Into Students (StudieNr, Fornavne, Efternavn, CPR, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber) Values ('bo2', 'Bo', 'Berg', '1111111111', 'Staff', 1, 2), ('bo2', 'Bo', 'Berg', '2222222222', 'Pupils', 1, 1)
Insert Into Students_Before_Criteria (StudieNr, Fornavne, CPR, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, RecordType) Values ('cy3', 'Cy', '3333333333', 'Pupils', 1, 1, 'Student'), ('cy3e', 'Cy', '3333333333', 'Staff', 1, 1, 'Employee')
Insert Into SLI (SLI_ID_Employee, Primary_Template_Employees, CPR) Values ('EMP9', 'Staff', '4444444444')
Insert Into Sygehus_Ekstra_Bruger_Attributer (SLI_ID, Fornavne, Efternavn) Values (1, 'Di', 'Dahl')")
        ' bo2 has two rows, and the CPR of the Pupils row, which has PrimaryTemplateNumber 1, is
        ' used.
        Assert.Equal("Pre2222222222!", Manager.CreatePasswordFromStudentsTable("bo2"))
        Assert.Throws(Of Exception)(Function() Manager.CreatePasswordFromStudentsTable("nobody"))
        ' Lookup is by CPR and user type. Student takes the Pupils CPR rule, and Employee takes
        ' the Staff Username rule, giving "cy3e".
        Assert.Equal("Pre3333333333!", Manager.CreatePasswordFromStudents_Before_Criteria_Table("3333333333", UserTypes.Student))
        Assert.Equal("Precy3e!", Manager.CreatePasswordFromStudents_Before_Criteria_Table("3333333333", UserTypes.Employee))
        ' The employee id EMP9 goes through the Staff Username rule. An unknown id throws.
        Assert.Equal("PreEMP9!", Manager.CreatePasswordFromBusinessTables("EMP9", False))
        Assert.Throws(Of Exception)(Function() Manager.CreatePasswordFromBusinessTables("EMP0", False))
    End Sub

    <Fact>
    Public Sub InitialPasswordsAreSavedAndDeleted()
        Dim Manager = Host.Start()
        AddTemplate(Manager, "Pupils", "Random")
        AddTemplate(Manager, "Unic", "UNI-C Initial password")
        SqlServer.Execute(Manager, "Insert Into Students (StudieNr, UserDomain, PrimaryTemplate) Values ('ann1', 'school.local', 'Pupils'), ('bo2', 'school.local', 'Unic')")
        Manager.SaveInitialPassword("ann1", "school.local", "It's-1")
        ' Saving again replaces the first value, and the apostrophe survives storage.
        Manager.SaveInitialPassword("ann1", "school.local", "It's-2")
        Manager.SaveInitialPassword("bo2", "school.local", "Unic-1")
        Assert.Equal("It's-2", SqlServer.Scalar(Manager, "Select Password From UserInitialPasswords Where UserName = 'ann1'"))
        Assert.Equal("It's-2", SqlServer.Scalar(Manager, "Select InitialPassword From Students Where StudieNr = 'ann1'"))
        ' Deleting removes both saved rows. ann1 (Random template) also has
        ' Students.InitialPassword cleared to NULL, while bo2 (UNI-C template) keeps it.
        Manager.DeleteSavedInitialPassword("ann1", "school.local")
        Manager.DeleteSavedInitialPassword("bo2", "school.local")
        Assert.Equal(0, SqlServer.Scalar(Manager, "Select Count(*) From UserInitialPasswords"))
        Assert.Equal(DBNull.Value, SqlServer.Scalar(Manager, "Select InitialPassword From Students Where StudieNr = 'ann1'"))
        Assert.Equal("Unic-1", SqlServer.Scalar(Manager, "Select InitialPassword From Students Where StudieNr = 'bo2'"))
    End Sub

    <Fact>
    Public Sub ChangedPasswordsAreStoredEncryptedOnce()
        Dim Manager = Host.Start()
        ' The password is encrypted with EnCryptedKey and then converted for the database.
        ' GetDeCryptedPassword reverses both steps.
        Dim Stored As String = Manager.EnCryptPasswordToDBString(Manager.CryptVBS("Sommer-24", Manager.EnCryptedKey))
        Dim Changed As New DateTime(2024, 6, 1, 12, 0, 0)
        Assert.True(Manager.InsertPasswordIntoDB("ann1", Stored, Changed, Manager.SQLDBConnection, True, PasswordSystemsName.ActiveDirectory))
        Assert.Equal("Sommer-24", Manager.GetDeCryptedPassword("ann1", True))
        ' A second insert for the same user still returns True, but the first row's time and
        ' ignored-system name remain.
        Assert.True(Manager.InsertPasswordIntoDB("ann1", Stored, Changed.AddDays(1), Manager.SQLDBConnection, True, PasswordSystemsName.None))
        Assert.Equal(Changed, SqlServer.Scalar(Manager, "Select ChangedDateTime From Passwords Where UserName = 'ann1'"))
        Assert.Equal("Active Directory", SqlServer.Scalar(Manager, "Select IgnoreSystemName From Passwords"))
        ' An unknown user returns "" when the second argument is False and throws UserNotFound
        ' when it is True.
        Assert.Equal("", Manager.GetDeCryptedPassword("nobody", False))
        Dim Missing = Assert.Throws(Of ELDANORException)(Function() Manager.GetDeCryptedPassword("nobody", True))
        Assert.Equal(ELDANORExceptionCode.UserNotFound, Missing.ExceptionCode)
    End Sub
End Class

Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn

<Collection("Database")>
Public Class DirectoryAttributeTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub AttributesAreBuiltFromTheTemplatesFields()
        Dim Manager = Host.Start()
        ' One attribute set is tied to the Pupils template: department adds the prefix D:,
        ' description uses HowToUpdate_ID 2 with the suffix !, and only extensionAttribute1 is
        ' marked for groups.
        SqlServer.Execute(Manager, "
Insert Into ADAttributesConfigurationTable (Name) Values ('Pupil attributes')
Insert Into ConfigurationTable (Template, ADAttributes_ID) Values ('Pupils', 1)
Insert Into ADAttributes (ADAttributeName, ADAttributeLength, ADAttributeType_ID) Values ('department', '', 1), ('description', '6', 1), ('extensionAttribute1', '', 2)
Insert Into ADAttributes_HowToUpdate_ConfigurationTable (ADAttributes_ID, ADAttribute_ID, HowToUpdate_ID, PreDBField, DBField, PostDBField, UpdateUserADAttribute, UpdateGroupADAttribute) Values
 (1, 1, 1, 'D:', 'AfdelingsNavn', '', 1, 0), (1, 2, 2, '', 'Aktivitet', '!', 1, 0), (1, 3, 1, '', 'CPR', '', 1, 1)
Insert Into Students (StudieNr, Template, PrimaryTemplate, Action, AfdelingsNavn, Aktivitet, CPR) Values
 ('ann1', 'Pupils', 'Pupils', 'Add', 'Math', '1a', '0101'), ('ann1', 'Pupils', 'Pupils', 'Add', 'Art', '1b', '0101'),
 ('bo2', 'Pupils', 'Other', 'Add', 'Music', '2a', Null), ('cy3', 'Extra', 'Pupils', 'Add', 'Drama', '3a', Null)")
        ' cy3's Template is Extra but its PrimaryTemplate is Pupils, and the lookup still finds
        ' the Pupils configuration, giving D: plus Drama.
        Dim Department = Manager.GetADAttributeFromDB("cy3", "department", "User")
        Assert.Equal({"department", "D:Drama", "AfdelingsNavn"}, {Department.Name, Department.Value, Department.DBField})
        Assert.Equal("0101", Manager.GetADAttributeFromDB("ann1", "extensionAttribute1", "Group").Value)
        ' department is not marked for groups, so asking with Group gives an empty value.
        Assert.Equal("", Manager.GetADAttributeFromDB("ann1", "department", "Group").Value)
        Dim All = Manager.GetADAttributesFromDB("ann1", {"department", "description", "extensionAttribute1"}, "User")
        ' ann1 has two rows: department takes the last one, Art, while description joins both
        ' Aktivitet values with a semicolon and adds the suffix, six characters in all, which
        ' equals the configured length.
        Assert.Equal({"department=D:Art", "description=1a;1b!", "extensionAttribute1=0101"}, All.Select(Function(A) A.Name & "=" & A.Value))
        Dim Other = Manager.GetADAttributesFromDB("bo2", {"department"}, "User")
        ' bo2 is matched through Template, even though its PrimaryTemplate is Other.
        Assert.Equal({"department=D:Music"}, Other.Select(Function(A) A.Name & "=" & A.Value))
        Assert.True(Manager.CheckIfADAttributeIsUsedOnTemplate("Pupils", "department", "User"))
        Assert.False(Manager.CheckIfADAttributeIsUsedOnTemplate("Pupils", "department", "Group"))
        Assert.False(Manager.CheckIfADAttributeIsUsedOnTemplate("Staff", "department", "User"))
    End Sub
End Class

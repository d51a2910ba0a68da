Imports System.Drawing
Imports System.IO
Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn

''' <summary>
''' The Collection attribute puts these tests in the "Database" collection, and xUnit never runs
''' tests of one collection in parallel. xUnit passes the constructor's Host argument in as a
''' fixture.
''' </summary>
<Collection("Database")>
Public Class PictureTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub PicturesAreFoundByCprUserNameOrStudentsColumn()
        ' A new GUID-named folder for each run means files from earlier runs can never match.
        Dim Root As String = Path.Combine(Path.GetTempPath(), "pics-" & Guid.NewGuid().ToString("N"))
        ' The files are empty because only their names are looked up. 10101.jpg also ends in
        ' "0101", yet 0101.jpg is expected, so the name must equal the CPR value. 0202.JPEG shows
        ' that an upper-case extension is still found.
        For Each Name In {"Pupils/0101.jpg", "Pupils/10101.jpg", "Pupils/0202.JPEG", "staff/teach.jpeg", "more/uni7.jpg"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Root, Name)))
            File.WriteAllText(Path.Combine(Root, Name), "")
        Next
        Dim Manager = Host.Start()
        ' The libraries get IDs 1, 2 and 3 in insert order. GetPicturePath's fourth argument
        ' selects the student library and its fifth selects the employee library. For example,
        ' (Student, …, 1, 0) uses library 1, which is looked up by CPR.
        SqlServer.Execute(Manager, "
Insert Into PictureLibraries (StudentsTableField2Use, UserName, Password, Domain) Values ('CPR', 'u', 'p', 'd'), ('StudieNr', 'u', 'p', 'd'), ('UniLogin', 'u', 'p', 'd')
Insert Into PictureLibraryPaths (PictureLibraries_ID, PictureLibraryPath) Values (1, '" & Root & "/Pupils'), (2, '" & Root & "/staff'), (3, '" & Root & "/more')
Insert Into Students (StudieNr, UniLogin, RecordType) Values ('cy3', 'uni7', 'Student'), ('dy4', 'uni8', 'Student')")
        Assert.Equal(Path.Combine(Root, "Pupils", "0101.jpg"), Manager.GetPicturePath(UserTypes.Student, "ann1", "0101", 1, 0))
        Assert.Equal(Path.Combine(Root, "Pupils", "0202.JPEG"), Manager.GetPicturePath(UserTypes.Student, "bo2", "0202", 1, 0))
        ' When the file is missing the result is Nothing, but an empty CPR gives "". Callers can
        ' tell the two apart.
        Assert.Null(Manager.GetPicturePath(UserTypes.Student, "bo2", "0303", 1, 0))
        Assert.Equal("", Manager.GetPicturePath(UserTypes.Student, "bo2", "", 1, 0))
        Assert.Equal(Path.Combine(Root, "staff", "teach.jpeg"), Manager.GetPicturePath(UserTypes.Employee, "teach", "", 0, 2))
        Assert.Equal("", Manager.GetPicturePath(UserTypes.Employee, "teach", "", 0, 0))
        ' Library ID 9 does not exist, so the result is "" even though 0101.jpg lies under library
        ' 1.
        Assert.Equal("", Manager.GetPicturePath(UserTypes.Student, "bo2", "0101", 9, 0))
        Assert.Equal("", Manager.GetPicturePath(UserTypes.Employee, "teach", "", 0, 9))
        ' The test expects ID 1 here to be the new UniLogin library. So this second Start works on
        ' tables that hold none of the rows above.
        Dim Other = Host.Start()
        SqlServer.Execute(Other, "
Insert Into PictureLibraries (StudentsTableField2Use, UserName, Password, Domain) Values ('UniLogin', 'u', 'p', 'd')
Insert Into PictureLibraryPaths (PictureLibraries_ID, PictureLibraryPath) Values (1, '" & Root & "/more')
Insert Into Students (StudieNr, UniLogin, RecordType) Values ('cy3', 'uni7', 'Student'), ('dy4', 'uni8', 'Student')")
        ' The user name is matched to StudieNr in Students, and that row's UniLogin is the file
        ' name. So "cy3" gives uni7.jpg, while "dy4" gives uni8, which has no file and so returns
        ' Nothing.
        Assert.Equal(Path.Combine(Root, "more", "uni7.jpg"), Other.GetPicturePath(UserTypes.Student, "cy3", "", 1, 0))
        Assert.Null(Other.GetPicturePath(UserTypes.Student, "dy4", "", 1, 0))
    End Sub

    <Fact>
    Public Sub ImagesAreStretchedToTheGivenSize()
        ' Resizing uses no database, so a plain instance is enough.
        Dim Manager As New Global.UserManagement.UserManagement
        Dim Source As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        Using Picture As New Bitmap(40, 20)
            Picture.Save(Source, Imaging.ImageFormat.Png)
        End Using
        Dim Target As String = Source & ".small.png"
        ' A 40×20 image has a 2:1 shape and the 8×6 target is 4:3. An exact 8×6 result shows that
        ' the image is stretched, not fitted.
        Manager.ResizeImageFromFileToFile(Source, Target, Imaging.ImageFormat.Png, 8, 6)
        Using Small = Image.FromFile(Target)
            Assert.Equal(New Size(8, 6), Small.Size)
        End Using
        Using Stream As New MemoryStream(File.ReadAllBytes(Source))
            ' Both the returned stream and the image decoded from it are disposed. The 4×10 target
            ' turns the wide source into a tall one.
            Using Result = Manager.ResizeImageFromStreamToStream(Stream, Imaging.ImageFormat.Png, 4, 10), Resized = Image.FromStream(Result)
                Assert.Equal(New Size(4, 10), Resized.Size)
            End Using
        End Using
    End Sub
End Class

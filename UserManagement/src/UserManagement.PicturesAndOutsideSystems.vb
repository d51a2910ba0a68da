' Collects helpers for the UserManagement class: splitting and reading delimited text, resizing
' images, finding user pictures in folder-based picture libraries, maintaining the
' ExportUserInfoToAdminSystems table, looking up proxy credentials, registry setup, Oracle
' connection strings and TNS files, and building image-handler URLs. Picture lookups run
' GetPicturePath, then FillPicturePathArr on the first request for a library ID, then FindPicture.
' FillPicturePathArr scans each library folder once and caches the file paths in the shared
' StudentPicturePathsArr and EmployeePicturePathsArr lists. The shown code only adds to those
' lists. The database methods run commands on SQLDBConnection with CommandTimeOut and never open
' it themselves, so it must already be open.
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Net.Dns
Imports System.Web.UI.WebControls

Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Policy

Imports Microsoft.Win32

Imports ELDANOR.Common

Imports ELDANOR.Data
Imports ELDANOR.Data.Models

Imports System.Drawing.Imaging
Imports System.DirectoryServices.ActiveDirectory
Imports System.Net

Imports System.ComponentModel

Partial Public Class UserManagement

  ''' <summary>
  ''' Splits expression on delimiter but skips delimiters inside qualifier-quoted runs, and the
  ''' qualifier characters stay in the fields. Example with delimiter "," and qualifier a double
  ''' quote, on a,"b,c",d: the comma at 1 adds "a"; the quote at 2 turns quoting on; the comma at 5
  ''' is skipped; the quote at 6 turns it off; the comma at 7 adds "b,c" with its quotes; the tail
  ''' adds "d".
  ''' </summary>
  Function SplitLine(ByVal expression As String, ByVal delimiter As String, ByVal qualifier As String, ByVal ignoreCase As Boolean) As String()
    Dim Quotes As Boolean = False
    Dim Ptr As Integer = 0
    Dim al As New ArrayList
    Dim _len As Integer
    Dim Arr() As String

    For i As Integer = 0 To expression.Length - 1
      ' A qualifier match only flips the quoted state, and the comparison follows ignoreCase just
      ' as the delimiter check does.
      If qualifier IsNot Nothing AndAlso String.Compare(expression.Substring(i, qualifier.Length), qualifier, ignoreCase) = 0 Then
        Quotes = Not Quotes
      ElseIf ((Not Quotes) And (delimiter IsNot Nothing) AndAlso (String.Compare(expression.Substring(i, delimiter.Length), delimiter, ignoreCase) = 0)) Then
        al.Add(expression.Substring(Ptr, i - Ptr))
        Ptr = i + 1
      End If
    Next

    ' Adds the last field when text remains after the last split, or when the text ends with the
    ' delimiter. For "a,b," the loop yields "a" and "b", and this adds "" as a third field.
    If Ptr < expression.Length OrElse expression <> "" AndAlso expression.Substring(expression.Length - delimiter.Length, delimiter.Length) = delimiter Then
      al.Add(expression.Substring(Ptr, expression.Length - Ptr))
    End If

    ' An empty expression gives Nothing, not an empty array.
    If al.Count = 0 Then Return Nothing

    _len = al.Count - 1
    ReDim Arr(_len)
    al.CopyTo(Arr)
    Return Arr
  End Function

  ''' <summary>
  ''' Walks SourceStr from StartIndex, which is ByRef so that repeated calls step through the buffer
  ''' line by line. A character equal to delimiter toggles QuoteNum, so line breaks inside those
  ''' marks stay in the line. Each pass reads two characters: Ch, then Previous, which despite its
  ''' name is the character after Ch.
  ''' </summary>
  Function ReadNextLine(ByRef SourceStr As System.Text.StringBuilder, ByRef StartIndex As Integer, ByVal delimiter As String) As String
    'Reads the next line if there is one, from a StringBuilder
    Dim CurrentLine As New System.Text.StringBuilder
    Dim Ch As String = ""
    Dim Previous As String = ""
    Dim QuoteNum As Integer = 0

    If SourceStr.Length = 0 Then Return Nothing

    ' Tracing "ab" CR LF "cd" from index 0: the first pass reads a and b. The second reads CR and
    ' LF, and the check after the second read stops at index 4 with "ab" returned. The next call
    ' returns "cd".
    Do Until StartIndex = SourceStr.Length
      Ch = SourceStr(StartIndex)
      If Ch = delimiter Then
        If QuoteNum = 0 Then QuoteNum = 1 Else QuoteNum = 0
      End If
      CurrentLine.Append(Ch)
      StartIndex += 1
      ' The break pair can straddle two passes. Previous from the last pass followed by Ch catches
      ' a CR LF that starts at an odd offset, and the end of the buffer also ends the line.
      If (Ch = vbCr And Previous = vbLf And QuoteNum = 0) Or (Previous = vbCr And Ch = vbLf And QuoteNum = 0) Or StartIndex = SourceStr.Length Then Exit Do

      Previous = SourceStr(StartIndex)
      If Previous = delimiter Then
        If QuoteNum = 0 Then QuoteNum = 1 Else QuoteNum = 0
      End If
      CurrentLine.Append(Previous)
      StartIndex += 1
      If (Ch = vbCr And Previous = vbLf And QuoteNum = 0) Or StartIndex = SourceStr.Length Then Exit Do
    Loop

    ' Nothing marks the end of the data. It is only returned when StartIndex already equalled the
    ' length on entry, because the loop appends at least one character otherwise.
    If CurrentLine.Length = 0 And StartIndex = SourceStr.Length Then Return Nothing

    Dim ReturnStr As String = CurrentLine.ToString
    ' Only a trailing CR LF is removed. A line that ended on an LF CR pair keeps both characters.
    If Right(ReturnStr, 2) = vbCr + vbLf Then ReturnStr = Left(ReturnStr, ReturnStr.Length - 2)

    Return ReturnStr
  End Function

  ''' <summary>
  ''' Stretches the whole source image to width by height, so the aspect ratio is not kept. The new
  ''' bitmap uses the source pixel format, and GDI+ cannot create a Graphics on an indexed pixel
  ''' format. The Using blocks release the file lock that Image.FromFile holds.
  ''' </summary>
  Public Sub ResizeImageFromFileToFile(ByVal fileName As String, imgFileName As String, ByVal format As System.Drawing.Imaging.ImageFormat, ByVal width As Integer, ByVal height As Integer)
    Using load As System.Drawing.Image = System.Drawing.Image.FromFile(fileName)
      Using thumb As System.Drawing.Image = New System.Drawing.Bitmap(width, height, load.PixelFormat)

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(thumb)

          g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
          g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
          g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic

          Dim rect As New System.Drawing.Rectangle(0, 0, width, height)

          g.DrawImage(load, rect)
          thumb.Save(imgFileName, format)
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Works like ResizeImageFromFileToFile but between streams. The caller keeps ownership of the
  ''' input stream and must dispose the returned one. After Save the returned stream is positioned
  ''' at its end, so the caller resets Position before reading it.
  ''' </summary>
  Public Function ResizeImageFromStreamToStream(ByVal fileName As System.IO.MemoryStream, ByVal format As System.Drawing.Imaging.ImageFormat, ByVal width As Integer, ByVal height As Integer) As System.IO.MemoryStream
    Dim memStream As New System.IO.MemoryStream()

    Using load As System.Drawing.Image = System.Drawing.Image.FromStream(fileName)

      Using thumb As System.Drawing.Image = New System.Drawing.Bitmap(width, height, load.PixelFormat)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(thumb)

          g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
          g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
          g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic

          Dim rect As New System.Drawing.Rectangle(0, 0, width, height)

          g.DrawImage(load, rect)
          thumb.Save(memStream, format)
        End Using
      End Using
    End Using

    Return memStream

  End Function

  ''' <summary>
  ''' Returns "" when the library ID is 0 or the library has no folder rows. It returns Nothing when
  ''' FindPicture matches no file. The key value comes from SSN, from Username, or from a Students
  ''' column named by the library's Field2Use.
  ''' </summary>
  Public Function GetPicturePath(UserType As UserTypes, Username As String, SSN As String, PictureLibraryStudents_ID As Integer, PictureLibraryEmployees_ID As Integer) As String
    'Get the path of the user's picture from the picture library.

    Dim SQLQueryString As String = ""
    Dim Pic_Path As String = ""
    Dim Field2Use_Value As String = ""
    Dim sqlCommand As SqlCommand
    Dim reader As SqlDataReader

    Select Case UserType
      Case UserTypes.Employee
        ' For an Integer, comparing with Nothing is comparing with 0, so ID 0 means no picture
        ' library.
        If PictureLibraryEmployees_ID = Nothing Then Return ""

        'Get field2Use
        Dim EmployeePictureLibrary As PictureLibrary = EmployeePicturePathsArr.Find(Function(libraryEntry) libraryEntry.ID = PictureLibraryEmployees_ID)
        If EmployeePictureLibrary Is Nothing Then
          FillPicturePathArr(PictureLibraryEmployees_ID, UserTypes.Employee)
          EmployeePictureLibrary = EmployeePicturePathsArr.Find(Function(libraryEntry) libraryEntry.ID = PictureLibraryEmployees_ID)
        End If
        ' A library with no folder rows has no pictures.
        If EmployeePictureLibrary Is Nothing Then Return ""
        ' The Case labels are lower case because FillPicturePathArr stores Field2Use lowered.
        Select Case EmployeePictureLibrary.Field2Use
          Case "cpr"
            If SSN <> "" Then Field2Use_Value = SSN
          Case "studienr"
            Field2Use_Value = Username
          Case Else
            ' Field2Use names a column, which a SQL parameter cannot supply, so it is placed into
            ' the text. Only the user name is passed as a parameter.
            SQLQueryString = vbCrLf & "Select Top 1 " & EmployeePictureLibrary.Field2Use & vbCrLf
            SQLQueryString &= "From Students" & vbCrLf
            SQLQueryString &= "Where" & vbCrLf
            SQLQueryString &= "(IsNull(" & EmployeePictureLibrary.Field2Use & ", '') <> '')" & vbCrLf
            SQLQueryString &= "And (StudieNr = @StudieNr)" & vbCrLf
            SQLQueryString &= "And (RecordType = 'Employee')" & vbCrLf

            sqlCommand = New SqlCommand(SQLQueryString, SQLDBConnection)
            sqlCommand.Parameters.AddWithValue("@StudieNr", If(Username, ""))
            sqlCommand.CommandTimeout = CommandTimeOut
            reader = sqlCommand.ExecuteReader()

            If reader.HasRows Then
              reader.Read()
              ' The IsNull filter keeps out NULL and empty values, so the assignment never
              ' receives DBNull.
              Field2Use_Value = reader.Item(EmployeePictureLibrary.Field2Use)
            End If
            ' The reader is closed before any further command runs, because SQLDBConnection can
            ' hold only one open reader unless MARS is enabled.
            reader.Close()

        End Select

        If Field2Use_Value <> "" And EmployeePicturePathsArr IsNot Nothing Then
          ' FindPicture searches every employee library loaded so far, not only
          ' PictureLibraryEmployees_ID. A file with the same key in another loaded library can
          ' therefore be returned first.
          Pic_Path = FindPicture(UserTypes.Employee, Field2Use_Value)
        End If
      ' Mirrors the employee branch with the student cache and RecordType 'Student'.
      Case UserTypes.Student
        If PictureLibraryStudents_ID = Nothing Then Return ""

        'Get field2Use
        Dim StudentPictureLibrary As PictureLibrary = StudentPicturePathsArr.Find(Function(libraryEntry) libraryEntry.ID = PictureLibraryStudents_ID)
        If StudentPictureLibrary Is Nothing Then
          FillPicturePathArr(PictureLibraryStudents_ID, UserTypes.Student)
          StudentPictureLibrary = StudentPicturePathsArr.Find(Function(libraryEntry) libraryEntry.ID = PictureLibraryStudents_ID)
        End If
        If StudentPictureLibrary Is Nothing Then Return ""
        Select Case StudentPictureLibrary.Field2Use
          Case "cpr"
            If SSN <> "" Then Field2Use_Value = SSN
          Case "studienr"
            Field2Use_Value = Username
          Case Else
            SQLQueryString = vbCrLf & "Select Top 1 " & StudentPictureLibrary.Field2Use & vbCrLf
            SQLQueryString &= "From Students" & vbCrLf
            SQLQueryString &= "Where" & vbCrLf
            SQLQueryString &= "(IsNull(" & StudentPictureLibrary.Field2Use & ", '') <> '')" & vbCrLf
            SQLQueryString &= "And (StudieNr = @StudieNr) " & vbCrLf
            SQLQueryString &= "And (RecordType = 'Student')" & vbCrLf

            sqlCommand = New SqlCommand(SQLQueryString, SQLDBConnection)
            sqlCommand.Parameters.AddWithValue("@StudieNr", If(Username, ""))
            sqlCommand.CommandTimeout = CommandTimeOut
            reader = sqlCommand.ExecuteReader()

            If reader.HasRows Then
              reader.Read()
              Field2Use_Value = reader.Item(StudentPictureLibrary.Field2Use)
            End If
            reader.Close()

        End Select

        If Field2Use_Value <> "" And StudentPicturePathsArr IsNot Nothing Then
          Pic_Path = FindPicture(UserTypes.Student, Field2Use_Value)
        End If
    End Select

    GetPicturePath = Pic_Path
  End Function

  ''' <summary>
  ''' Adds one PictureLibrary per path row of library ID to the shared list for LibraryType. Each
  ''' entry carries the library's Field2Use and logon details, and then gets the jpg and jpeg files
  ''' of its own folder.
  ''' </summary>
  Private Sub FillPicturePathArr(ID As Integer, LibraryType As UserTypes)
    'Fills a List with Classes containing info on the different picture libraries.
    Dim Impersonation As ImpersonateUser

    Dim sql As String = ""
    Dim sqlCommand As SqlCommand
    Dim reader As SqlDataReader
    Dim FoundFiles As New List(Of String)
    Dim UserPictureLibrary As New List(Of PictureLibrary)
    Dim picture As PictureLibrary

    sql = vbCrLf & "Select Distinct PictureLibraries.ID, PictureLibraries.StudentsTableField2Use, PictureLibraryPaths.ID As PictureLibraryPaths_ID, PictureLibraryPaths.PictureLibraryPath " & vbCrLf &
          ", PictureLibraries.UserName, PictureLibraries.Password, PictureLibraries.Domain " & vbCrLf &
          "From PictureLibraries" & vbCrLf &
          "Join PictureLibraryPaths On (PictureLibraries.ID = PictureLibraryPaths.PictureLibraries_ID) " & vbCrLf &
          "Where " & vbCrLf &
          "(PictureLibraries.ID = " & ID & ") " & vbCrLf &
          "Order By PictureLibraryPath, StudentsTableField2Use" & vbCrLf

    sqlCommand = New SqlCommand(sql, SQLDBConnection)
    sqlCommand.CommandTimeout = CommandTimeOut
    reader = sqlCommand.ExecuteReader()
    ' With no rows nothing is added, so the second Find in GetPicturePath returns Nothing and the
    ' caller returns "".
    If Not reader.HasRows Then
      reader.Close()
      Exit Sub
    End If
    Do While reader.Read()
      picture = New PictureLibrary()
      picture.ID = CType(reader.Item("ID"), Integer)
      picture.PictureLibraryPaths_ID = CType(reader.Item("PictureLibraryPaths_ID"), Integer)
      picture.Path = CType(reader.Item("PictureLibraryPath"), String)
      picture.Field2Use = reader.Item("StudentsTableField2Use").ToString.ToLower
      ' CType on a DBNull value throws, so the UserName, Password and Domain columns must hold
      ' values.
      picture.Username = CType(reader.Item("UserName"), String)
      picture.Password = CType(reader.Item("Password"), String)
      picture.Domain = CType(reader.Item("Domain"), String)

      Select Case LibraryType
        Case UserTypes.Student
          StudentPicturePathsArr.Add(picture)
        Case UserTypes.Employee
          EmployeePicturePathsArr.Add(picture)
      End Select
    Loop
    reader.Close()

    Select Case LibraryType
      Case UserTypes.Student
        ' UserPictureLibrary now refers to the shared list itself, so pictures added below land in
        ' the cached entries.
        UserPictureLibrary = StudentPicturePathsArr
      Case UserTypes.Employee
        UserPictureLibrary = EmployeePicturePathsArr
    End Select

    For Each UserFolder As PictureLibrary In UserPictureLibrary.FindAll(Function(libraryEntry) libraryEntry.ID = ID)
      If UserFolder Is Nothing Then Continue For
      If UserFolder.Path = "" Then Continue For
      ' Logs on with the library's stored account before the folder is read. Dispose in Finally
      ' ends the impersonation even when GetFiles throws, and that exception then reaches the
      ' caller with the entries already added left in the list.
      Impersonation = New ImpersonateUser(UserFolder.Username, UserFolder.Password, UserFolder.Domain, ImpersonateUser.LogonType.NewCredentials)
      Try

        ' Each folder's list holds only that folder's files.
        FoundFiles.Clear()
        ' GetFiles returns the top folder only and does not descend into subfolders.
        Dim FolderFiles As String() = Directory.GetFiles(UserFolder.Path)
        ' Extensions are matched in lower case, so ".JPG" is found too. Other image types are
        ' skipped.
        FoundFiles.AddRange(FolderFiles.Where(Function(File) File.ToLower.EndsWith(".jpg")))
        FoundFiles.AddRange(FolderFiles.Where(Function(File) File.ToLower.EndsWith(".jpeg")))


        If FoundFiles.Count <> 0 Then
          For Each strpicture2Add As String In FoundFiles
            ' Paths are stored as found; FindPicture compares them without regard to letter case.
            UserFolder.Pictures.Add(strpicture2Add)
          Next
        End If
      Finally
        Impersonation.Dispose()
      End Try

    Next
  End Sub

  ''' <summary>
  ''' Returns the first path, in list order, that contains the key followed by .jpg or .jpeg,
  ''' ignoring case. Entries are in the order they were added, which follows the query's ordering by
  ''' PictureLibraryPath. It returns Nothing when nothing matches or when the type has no list.
  ''' </summary>
  Private Function FindPicture(ByVal LibraryType As UserTypes, ByVal Record2Find As String) As String
    'Return Path to Picture

    Dim UserPictureLibrary As List(Of PictureLibrary) = Nothing
    Dim Path As String = Nothing

    Select Case LibraryType
      Case UserTypes.Student
        UserPictureLibrary = StudentPicturePathsArr
      Case UserTypes.Employee
        UserPictureLibrary = EmployeePicturePathsArr
    End Select

    If UserPictureLibrary IsNot Nothing Then
      ' The leading separator anchors the match to the start of a file name: "123" finds
      ' "...\123.jpg" or "...\123.jpeg" but not "...\0123.jpg".
      Record2Find = IO.Path.DirectorySeparatorChar & Record2Find.ToLower

      For Each UserFolder As PictureLibrary In UserPictureLibrary
        ' A key "AB12" becomes "\ab12", and the case-insensitive IndexOf matches a stored
        ' "...\Ab12.JPG".
        Path = UserFolder.Pictures.Find(Function(picturePath) picturePath.IndexOf(Record2Find & ".jpg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse picturePath.IndexOf(Record2Find & ".jpeg", StringComparison.OrdinalIgnoreCase) >= 0)
        If Path IsNot Nothing Then
          Return Path
        End If
      Next
    End If

    Return Path

  End Function

  ''' <summary>
  ''' Runs one batch. It inserts stamped copies of the rows whose AdminSystem and UserType are both
  ''' NULL, filling those two columns from the matching Students row. A copy is made only when the
  ''' user's template has account settings or one of the other two integrations is configured with a
  ''' matching TypeOfStudent and an enabled flag or complete connection settings. The batch then
  ''' deletes every row with both columns NULL. The insert must come first because it reads those
  ''' rows, and rows that did not qualify are removed without a copy.
  ''' </summary>
  Sub Populate_ExportUserInfoToAdminSystems()
    Dim sqlCommand As SqlCommand
    Dim SQLQuery As String = ""

    SQLQuery = " " & vbCrLf &
               "Insert Into ExportUserInfoToAdminSystems (DateTimeStamp, UserName, AdminSystem, UserType, WorkPhoneNumber, PrivateMobilePhone, PhoneNumber, PrivateMail, WorkMobilePhone, WorkMail, OtherInfo)" & vbCrLf &
               vbCrLf &
               "Select Distinct GetDate() As DateTimeStamp, ExportUserInfoToAdminSystems.UserName, Students.AdminSystem, Students.UserType" & vbCrLf &
               ", ExportUserInfoToAdminSystems.WorkPhoneNumber, ExportUserInfoToAdminSystems.PrivateMobilePhone, ExportUserInfoToAdminSystems.PhoneNumber, ExportUserInfoToAdminSystems.PrivateMail, ExportUserInfoToAdminSystems.WorkMobilePhone, ExportUserInfoToAdminSystems.WorkMail, ExportUserInfoToAdminSystems.OtherInfo" & vbCrLf &
               vbCrLf &
               "From ExportUserInfoToAdminSystems" & vbCrLf &
               "JOin Students On (ExportUserInfoToAdminSystems.username = Students.StudieNr)" & vbCrLf &
               "Join ConfigurationTable On (Students.TemplateNumber = ConfigurationTable.Number)" & vbCrLf &
               vbCrLf &
               "Where" & vbCrLf &
               "(" & vbCrLf &
               vbCrLf &
               "(ConfigurationTable.UNICAccountSettings_ID Is Not Null)  -- Easy or SIS" & vbCrLf &
               vbCrLf &
               "--************ Lectio ************" & vbCrLf &
               "Or ( (ConfigurationTable.GetUserLectio_ID Is Not Null)" & vbCrLf &
               "And ((TypeOfStudent = 'Lectio-student') Or (TypeOfStudent = 'Lectio-Teacher'))" & vbCrLf &
               "And ((Select LectioUploadExportUserInfoToAdminSystems From GetUserLectio Where (ID = ConfigurationTable.GetUserLectio_ID)) = 'True') ) " & vbCrLf &
               "--************ Lectio ************" & vbCrLf &
               vbCrLf &
               "--************ Ludus ************" & vbCrLf &
               "Or ( (ConfigurationTable.GetUserLUDUS_ID Is Not Null)" & vbCrLf &
               "And ((TypeOfStudent = 'Ludus-Student')" & vbCrLf &
               "Or (TypeOfStudent = 'Ludus-Employee') Or (TypeOfStudent = 'Ludus-Teacher') " & vbCrLf &
               ")" & vbCrLf &
               "And ((Select 'True' From GetUserLudus Where (ID = ConfigurationTable.GetUserLUDUS_ID)" & vbCrLf &
               "And (GetUserLUDUs.LudusUserName <> '') And (GetUserLUDUS.LudusPassword <> '') And (GetUserLUDUS.LudusServer <> '') And (GetUserLUDUS.LudusDatabase <> '')" & vbCrLf &
               "--And (URL <> '') And (WebserviceUserName <> '') And (WebservicePassword <> '')" & vbCrLf &
               ") = 'True') ) " & vbCrLf &
               "--************ Ludus ************" & vbCrLf &
               vbCrLf &
               ")" & vbCrLf &
               vbCrLf &
               "And (ExportUserInfoToAdminSystems.AdminSystem Is Null)" & vbCrLf &
               "And (ExportUserInfoToAdminSystems.UserType Is Null)" & vbCrLf &
               vbCrLf &
               vbCrLf &
               "Delete ExportUserInfoToAdminSystems" & vbCrLf &
               "Where (ExportUserInfoToAdminSystems.AdminSystem Is Null)" & vbCrLf &
               "And (ExportUserInfoToAdminSystems.UserType Is Null)" & vbCrLf

    sqlCommand = New SqlCommand(SQLQuery, SQLDBConnection)
    sqlCommand.CommandTimeout = CommandTimeOut
    ' Both statements go in one command and run in order.
    sqlCommand.ExecuteNonQuery()
  End Sub
  ''' <summary>
  ''' The first delete also removes rows with a NULL AdminSystem, because IsNull turns NULL into '',
  ''' which is not in the list. The second removes rows whose UserName matches no StudieNr. If any
  ''' StudieNr is NULL, NOT IN is never true, and that delete removes nothing.
  ''' </summary>
  Sub CleanUp_ExportUserInfoToAdminSystems()
    Dim sqlCommand As SqlCommand
    Dim SQLQuery As String = ""

    SQLQuery = vbCrLf &
               "Delete ExportUserInfoToAdminSystems Where (IsNull(ExportUserInfoToAdminSystems.AdminSystem, '') Not In ('Easy', 'SIS', 'Lectio', 'Ludus'))" & vbCrLf &
               "Delete ExportUserInfoToAdminSystems Where (UserName Not In (Select StudieNr From Students))" & vbCrLf

    sqlCommand = New SqlCommand(SQLQuery, SQLDBConnection)
    sqlCommand.CommandTimeout = CommandTimeOut
    sqlCommand.ExecuteNonQuery()
  End Sub

  ''' <summary>
  ''' The outputs are cleared first so that every path leaves them defined. False means the system
  ''' proxy returns the test address itself, which means no proxy applies. True means a proxy is in
  ''' use, and the credentials are filled only when DomainAccounts has a row for the current Windows
  ''' user name, otherwise they stay "".
  ''' </summary>
  Function GetProxyInformation(ByRef UserName As String, ByRef Password As String, ByRef Domain As String, ByRef proxyUri As String) As Boolean
    Dim SQLQueryString As String = ""
    Dim sqlCommand As SqlCommand
    Dim SQLDBConnection_LogServer As SqlConnection
    Dim reader As SqlDataReader

    UserName = ""
    Password = ""
    Domain = ""
    proxyUri = ""

    Dim ProxyTestAddress As String = "http://www.google.com/"
    Dim SystemProxy As Uri = WebRequest.GetSystemWebProxy.GetProxy(New Uri(ProxyTestAddress))

    If SystemProxy.AbsoluteUri = ProxyTestAddress Then
      Return False
    End If

    ' The lookup uses its own connection, which is closed before returning.
    SQLDBConnection_LogServer = Connect2SQLServerNoErrorHandling("")

    SQLQueryString = "Select * From DomainAccounts Where (DomainUser = @DomainUser)"
    sqlCommand = New SqlCommand(SQLQueryString, SQLDBConnection_LogServer)
    sqlCommand.Parameters.AddWithValue("@DomainUser", Environment.UserName)
    reader = sqlCommand.ExecuteReader()

    If reader.HasRows Then
      proxyUri = SystemProxy.AbsoluteUri
      reader.Read()
      UserName = CType(reader.Item("DomainUser"), String)
      Password = CType(reader.Item("DomainPassword"), String)
      Domain = CType(reader.Item("Domain"), String)
    End If
    reader.Close()

    SQLDBConnection_LogServer.Close()

    Return True


  End Function

  ''' <summary>
  ''' Looks for an uninstall entry whose DisplayName contains the text in the code, trailing space
  ''' included, ignoring case. Entries without a DisplayName don't match. On a match it makes sure
  ''' the per-user key exists, writes two values into it, and returns True.
  ''' </summary>
  Function CheckIfImacrosIsInstalled() As Boolean

    Dim SubKey As RegistryKey = Nothing
    Dim sKeyLoop As String
    Dim CurrentKey As RegistryKey
    Dim sProgName As Object
    Dim sRegValue As String
    Dim sName As String = ""
    Dim sNameLCase As String = ""

    sRegValue = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
    SubKey = Registry.LocalMachine.OpenSubKey(sRegValue)

    If Not SubKey Is Nothing Then
      For Each sKeyLoop In SubKey.GetSubKeyNames
        CurrentKey = SubKey.OpenSubKey(sKeyLoop)
        sProgName = CurrentKey.GetValue("DisplayName")
        CurrentKey.Close()
        If InStr(LCase(sProgName), "iMacros ".ToLower) Then
          ' The uninstall key is closed before SubKey is used for the per-user keys.
          SubKey.Close()
          Try
            ' OpenSubKey returns Nothing for a missing key, so Close throws and control moves to
            ' the Catch, which creates the keys.
            SubKey = Registry.CurrentUser.OpenSubKey("Software\Ipswitch\iMacros", True)
            SubKey.Close()
          Catch ex As Exception
            Try
              SubKey = Registry.CurrentUser.OpenSubKey("Software", True)
              SubKey.CreateSubKey("Ipswitch")
              SubKey.Close()
              SubKey = Registry.CurrentUser.OpenSubKey("Software\Ipswitch", True)
              SubKey.CreateSubKey("iMacros")
              SubKey.Close()
            Catch ex2 As Exception
              ' Reached when the parent key already exists, so only the child key is created.
              ' Failures here are ignored.
              Try
                SubKey = Registry.CurrentUser.OpenSubKey("Software\Ipswitch", True)
                SubKey.CreateSubKey("iMacros")
                SubKey.Close()

              Catch ex3 As Exception

              End Try
            End Try
          End Try
          'Set up license file
          SubKey = Registry.CurrentUser.OpenSubKey("Software\Ipswitch\iMacros", True)
          ' Stores the class's Path value joined directly to the file name, with no separator
          ' added.
          SubKey.SetValue("LicenseKey", Path & "iMacros_license.txt")
          SubKey.SetValue("InstalledSamples", "True")
          SubKey.Close()
          CheckIfImacrosIsInstalled = True
          Exit Function
        End If
      Next
      SubKey.Close()
    End If
    CheckIfImacrosIsInstalled = False

  End Function

  ''' <summary>
  ''' Both forms put SID where the service name goes. For example, Oracle_EZConnect with Server
  ''' "dbhost", PortNumber "1600" and SID "SVC" gives Data Source=dbhost:1600/SVC. Values are
  ''' inserted as given, and any other type throws.
  ''' </summary>
  Function MakeOracleConnectionString(UserName As String, Password As String, Server As String, PortNumber As String, SID As String, ConnectionStringType As ConnectionType) As String
    'https://www.connectionstrings.com/oracle/
    'https://docs.oracle.com/cd/E11882_01/win.112/e17732/featConnecting.htm#ODPNT228
    Select Case ConnectionStringType
      Case ConnectionType.Oracle_Standard
        Return "Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" & Server & ")(PORT=" & PortNumber & ")))(CONNECT_DATA=(SERVICE_NAME=" & SID & ")));User Id=" & UserName & ";Password=" & Password & ";Validate Connection=true;"
      Case ConnectionType.Oracle_EZConnect
        'Tcp protocol, hostname, port number, and service/instance name
        Return "User Id=" & UserName & ";Password=" & Password & ";Data Source=" & Server & ":" & PortNumber & "/" & SID
      Case Else
        Throw New Exception("Connection type not found")
    End Select

  End Function
  ''' <summary>
  ''' Overwrites TNSnames.ora in the TNS_ADMIN folder with one alias that connects by SID. A missing
  ''' variable also throws, because VB treats Nothing as equal to "". ASCII encoding writes any
  ''' non-ASCII character as '?'.
  ''' </summary>
  Sub CreateTNSNames_ORA(Server As String, PortNumber As String, SID As String)
    Dim tns_admin As String = Environment.GetEnvironmentVariable("TNS_ADMIN")
    If tns_admin <> "" Then
      Dim tns_ora_writer As New StreamWriter(tns_admin & "\TNSnames.ora", False, Encoding.ASCII)
      tns_ora_writer.WriteLine("EASYC = ")
      tns_ora_writer.WriteLine("(DESCRIPTION = ")
      tns_ora_writer.WriteLine("   (ADDRESS_LIST = ")
      tns_ora_writer.WriteLine("     (ADDRESS = (PROTOCOL = TCP)(Host = " & Server & ")(Port = " & PortNumber & ")) ")
      tns_ora_writer.WriteLine("   ) ")
      tns_ora_writer.WriteLine(" (CONNECT_DATA = ")
      tns_ora_writer.WriteLine("   (SID = " & SID & ") ")
      tns_ora_writer.WriteLine(" ) ")
      tns_ora_writer.WriteLine(") ")
      tns_ora_writer.Close()
    Else
      Throw New Exception("TNS_ADMIN Variable not found.")
    End If

  End Sub
  ''' <summary>
  ''' Writes the same file name as CreateTNSNames_ORA, so each call replaces the alias the other
  ''' wrote. SOURCE_ROUTE = YES makes the client pass through the fixed first address before
  ''' reaching Server:PortNumber, and CONNECT_DATA names a service rather than a SID.
  ''' </summary>
  Sub CreateTNSNames_ORA_SIS(Server As String, PortNumber As String, SID As String)
    Dim tns_admin As String = Environment.GetEnvironmentVariable("TNS_ADMIN")
    If tns_admin <> "" Then
      Dim tns_ora_writer As New StreamWriter(tns_admin & "\TNSnames.ora", False, Encoding.ASCII)
      tns_ora_writer.WriteLine("SIS = ")
      tns_ora_writer.WriteLine(" (DESCRIPTION = ")
      tns_ora_writer.WriteLine("     (SOURCE_ROUTE = YES) ")
      tns_ora_writer.WriteLine("    (ADDRESS = ")
      tns_ora_writer.WriteLine("      (PROTOCOL = TCP)(HOST = 203.0.113.10)(PORT = 1610) ")
      tns_ora_writer.WriteLine("    )  ")
      tns_ora_writer.WriteLine("   (ADDRESS_LIST = ")
      tns_ora_writer.WriteLine("     (ADDRESS = (PROTOCOL = TCP)(HOST = " & Server & ")(PORT = " & PortNumber & ")) ")
      tns_ora_writer.WriteLine("   ) ")
      tns_ora_writer.WriteLine(" (CONNECT_DATA = ")
      tns_ora_writer.WriteLine("   (SERVICE_NAME = " & SID & ") ")
      tns_ora_writer.WriteLine(" ) ")
      tns_ora_writer.WriteLine(") ")
      tns_ora_writer.Close()
    Else
      Throw New Exception("TNS_ADMIN Variable not found.")
    End If
  End Sub

  ''' <summary>
  ''' Builds a relative handler URL whose values are each encrypted with sPicHash. A '+' in the
  ''' encrypted text becomes %2b because a raw '+' decodes as a space in a query string.
  ''' returnDefault is sent as plain True or False, and with no declared return type the result is
  ''' an Object that holds the string.
  ''' </summary>
  Public Function GetImage(username As String, pictureType As ELDANOR.Common.PictureTypes, pictureID As String, Optional returnDefault As Boolean = True)
    Return "/webservices/getImage.ashx?id=" & PasswordCrypto.Encrypt(pictureID, sPicHash).Replace("+", "%2b") & "&type=" & PasswordCrypto.Encrypt(pictureType, sPicHash).Replace("+", "%2b") & "&username=" & PasswordCrypto.Encrypt(username, sPicHash).Replace("+", "%2b") & "&returndefault=" & returnDefault.ToString
  End Function
  ''' <summary>
  ''' Adds an encrypted picturesize parameter to the same URL.
  ''' </summary>
  Public Function GetImage(username As String, pictureType As ELDANOR.Common.PictureTypes, pictureID As String, pictureSize As ELDANOR.Common.PictureSize, Optional returnDefault As Boolean = True)
    Return "/webservices/getImage.ashx?id=" & PasswordCrypto.Encrypt(pictureID, sPicHash).Replace("+", "%2b") & "&type=" & PasswordCrypto.Encrypt(pictureType, sPicHash).Replace("+", "%2b") & "&username=" & PasswordCrypto.Encrypt(username, sPicHash).Replace("+", "%2b") & "&picturesize=" & PasswordCrypto.Encrypt(pictureSize, sPicHash).Replace("+", "%2b") & "&returndefault=" & returnDefault.ToString
  End Function

  ''' <summary>
  ''' Leaves out the username parameter, so the handler receives only id, type and returndefault.
  ''' </summary>
  Public Function GetImage(pictureType As ELDANOR.Common.PictureTypes, pictureID As String, Optional returnDefault As Boolean = True)
    Return "/webservices/getImage.ashx?id=" & PasswordCrypto.Encrypt(pictureID, sPicHash).Replace("+", "%2b") & "&type=" & PasswordCrypto.Encrypt(pictureType, sPicHash).Replace("+", "%2b") & "&returndefault=" & returnDefault.ToString
  End Function
  ''' <summary>
  ''' Same as the overload above, plus an encrypted picturesize.
  ''' </summary>
  Public Function GetImage(pictureType As ELDANOR.Common.PictureTypes, pictureID As String, pictureSize As ELDANOR.Common.PictureSize, Optional returnDefault As Boolean = True)
    Return "/webservices/getImage.ashx?id=" & PasswordCrypto.Encrypt(pictureID, sPicHash).Replace("+", "%2b") & "&type=" & PasswordCrypto.Encrypt(pictureType, sPicHash).Replace("+", "%2b") & "&picturesize=" & PasswordCrypto.Encrypt(pictureSize, sPicHash).Replace("+", "%2b") & "&returndefault=" & returnDefault.ToString
  End Function

  ''' <summary>
  ''' Same parameters as GetImage, but the URL points to the WebServicesAnonymous handler path.
  ''' </summary>
  Public Function GetImageAnonymous(username As String, pictureType As ELDANOR.Common.PictureTypes, pictureID As String, Optional returnDefault As Boolean = True)
    Return "/WebServicesAnonymous/getImage.ashx?id=" & PasswordCrypto.Encrypt(pictureID, sPicHash).Replace("+", "%2b") & "&type=" & PasswordCrypto.Encrypt(pictureType, sPicHash).Replace("+", "%2b") & "&username=" & PasswordCrypto.Encrypt(username, sPicHash).Replace("+", "%2b") & "&returndefault=" & returnDefault.ToString
  End Function
  ''' <summary>
  ''' Anonymous handler path with username and picturesize, encoded like the other overloads.
  ''' </summary>
  Public Function GetImageAnonymous(username As String, pictureType As ELDANOR.Common.PictureTypes, pictureID As String, pictureSize As ELDANOR.Common.PictureSize, Optional returnDefault As Boolean = True)
    Return "/WebServicesAnonymous/getImage.ashx?id=" & PasswordCrypto.Encrypt(pictureID, sPicHash).Replace("+", "%2b") & "&type=" & PasswordCrypto.Encrypt(pictureType, sPicHash).Replace("+", "%2b") & "&username=" & PasswordCrypto.Encrypt(username, sPicHash).Replace("+", "%2b") & "&picturesize=" & PasswordCrypto.Encrypt(pictureSize, sPicHash).Replace("+", "%2b") & "&returndefault=" & returnDefault.ToString
  End Function

End Class

' Loads one student's contact and enrollment details from the Students table into a serializable
' object and writes edited details back. The loading constructor runs one parameterized query that
' may return several rows for the same student. It merges those rows so that the first non-empty
' value found for each field is kept. SaveInfo builds a single SQL batch that updates the Students
' row and upserts into ExportUserInfoToAdminSystems and ActivitiesSMSPhoneNumbers. In that batch,
' a contact field left as Nothing is omitted from the SET lists, so its stored value is left
' unchanged.
Imports System.Data.SqlClient
Imports System.Text
Imports ELDANOR.Common
Imports System.Xml.Serialization

<XmlRoot("UserInfo", IsNullable:=True)> Public Class UserInfo
    ''' <summary>
    ''' The contact fields from here to OtherInfo default to Nothing instead of "". SaveInfo treats
    ''' Nothing as "not supplied" and skips the column, while "" overwrites the stored value with an
    ''' empty string.
    ''' </summary>
    Public WorkPhoneNumber As String = Nothing
    Public MobilePhone As String = Nothing
    Public PrivateMobilePhone As String = Nothing
    Public PhoneNumber As String = Nothing
    Public PrivateMail As String = Nothing
    Public WorkMobilePhone As String = Nothing
    Public WorkMail As String = Nothing
    Public OtherInfo As String = Nothing
    ''' <summary>
    ''' The remaining text fields default to "". The constructor relies on this: it fills one of
    ''' them only while it is still "".
    ''' </summary>
    Public Username As String = ""
    Public UNILogin As String = ""
    Public Domain As String = ""
    Public FirstName As String = ""
    Public LastName As String = ""
    Public Adress As String = ""
    Public Place As String = ""
    Public ZipCode As String = ""
    Public City As String = ""
    Public StartDate As String = ""
    Public EndDate As String = ""
    Public BirthDay As String = ""
    Public SchoolCommunityHomeRoomNumber As String = ""
    Public SchoolCommunityHomeStartDate As String = ""
    Public SchoolCommunityHomeEndDate As String = ""
    Public RecordType As UserTypes
    Public NeverReceiveSMS As Boolean = False
    Public PicturePrivacySetting As Int32 = 0
    ''' <summary>
    ''' Used only by SaveInfo, which writes it when it inserts a new ActivitiesSMSPhoneNumbers row.
    ''' </summary>
    Public LanguageID As LanguageTypes = LanguageTypes.da_DK

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds the object from every Students row whose StudieNr equals UserName. If no row matches,
    ''' all fields keep their defaults, and only Username is set.
    ''' </summary>
    Public Sub New(ByRef localSQLDBConnection As SqlConnection, ByVal UserName As String)
        Dim SQLQ As String = ""
        ' Every column is wrapped in IsNull, so the reader never returns DBNull. Missing text
        ' comes back as "" and missing dates as 1900-01-01, which the loop below treats as "no
        ' date". STARTDATO and SLUTDATO are converted with style 105 (dd-mm-yyyy). StartDate is
        ' the earliest value over the student's rows. For EndDate, each null is mapped to
        ' 1900-01-01 before MAX is taken, so the result stays at 1900-01-01 only when every row is
        ' null. The Schoolhome join matches a row only while today lies between its start and end
        ' dates; otherwise both of those dates come back as 1900-01-01.
        SQLQ = "
Declare @username as nvarchar(200) = @UserNameValue

Select Distinct
IsNull(WorkPhoneNumber, '') As WorkPhoneNumber, IsNull(MobilePhone, '') As MobilePhone
, IsNull(PrivateMobilePhone, '') As PrivateMobilePhone, IsNull(PhoneNumber, '') As PhoneNumber
, IsNull(PrivateMail, '') As PrivateMail, IsNull(WorkMobilePhone, '') As WorkMobilePhone
, IsNull(WorkMail, '') As WorkMail, IsNull(OtherInfo, '') As OtherInfo
, IsNull(FORNAVNE, '') As FirstName, IsNull(EFTERNAVN, '') As LastName
, IsNull(Adresse, '') As Adresse, IsNull(Sted, '') As Sted
, IsNull(PostNummer, '') As PostNummer, IsNull(City, '') As City
, IsNull(PicturePrivacySetting, 0) As PicturePrivacySetting
, IsNull(UNILogin, '') As UNILogin
, IsNull(NeverReceiveSMS, 'False') As NeverReceiveSMS
, isNull(SchoolCommunityHomeRoomNumber, '') as SchoolCommunityHomeRoomNumber
, IsNull(Current_Education_StartDate, '1900-01-01') as Current_Education_StartDate, IsNull(current_education_enddate, '1900-01-01') as current_education_enddate
, IsNull(Schoolhome.SchoolCommunityHomeStartDate, '1900-01-01') as SchoolCommunityHomeStartDate, ISNULL(Schoolhome.SchoolCommunityHomeEndDate, '1900-01-01') as SchoolCommunityHomeEndDate
, IsNull(Current_SchoolPeriod_StartDate, '1900-01-01') as Current_SchoolPeriod_StartDate, IsNull(Current_SchoolPeriod_EndDate, '1900-01-01') as Current_SchoolPeriod_EndDate
, IsNull(BirthDay, '') as BirthDay
, (select IsNull(min(Convert(datetime2, STARTDATO, 105)), '1900-01-01') from students where studienr = @username) as StartDate
, (select max(IsNull(Convert(datetime2, SLUTDATO, 105), '1900-01-01')) from students where studienr = @username) as EndDate
From
Students

Left Join (Select Top 1 Studienr, SchoolCommunityHomeStartDate, SchoolCommunityHomeEndDate 
From Students
Where
Convert(Date, GetDate()) Between SchoolCommunityHomeStartDate And SchoolCommunityHomeEndDate
And StudieNr = @username
) As Schoolhome On Students.STUDIENR = Schoolhome.STUDIENR 

Where
Students.StudieNr = @username
"
        Dim InfoCommand As New SqlCommand(SQLQ.ToString, localSQLDBConnection)
        ' If UserName is Nothing, "" is sent instead, so the query simply matches no student.
        InfoCommand.Parameters.AddWithValue("@UserNameValue", If(UserName, ""))
        Dim UserInfoQueryReader As SqlDataReader = InfoCommand.ExecuteReader
        Try
            ' The query can return more than one row for a student. Each field is set only while
            ' it still has its default, so the first row with a non-empty value wins, and later
            ' rows only fill gaps.
            While UserInfoQueryReader.Read
                ' Comparing against "" works here because the query returns '' instead of NULL.
                If UserInfoQueryReader("WorkPhoneNumber") <> "" And Me.WorkPhoneNumber Is Nothing Then Me.WorkPhoneNumber = UserInfoQueryReader("WorkPhoneNumber")
                If UserInfoQueryReader("MobilePhone") <> "" And Me.MobilePhone Is Nothing Then Me.MobilePhone = UserInfoQueryReader("MobilePhone")
                If UserInfoQueryReader("PrivateMobilePhone") <> "" And Me.PrivateMobilePhone Is Nothing Then Me.PrivateMobilePhone = UserInfoQueryReader("PrivateMobilePhone")
                If UserInfoQueryReader("PhoneNumber") <> "" And Me.PhoneNumber Is Nothing Then Me.PhoneNumber = UserInfoQueryReader("PhoneNumber")
                If UserInfoQueryReader("PrivateMail") <> "" And Me.PrivateMail Is Nothing Then Me.PrivateMail = UserInfoQueryReader("PrivateMail")
                If UserInfoQueryReader("WorkMobilePhone") <> "" And Me.WorkMobilePhone Is Nothing Then Me.WorkMobilePhone = UserInfoQueryReader("WorkMobilePhone")
                If UserInfoQueryReader("WorkMail") <> "" And Me.WorkMail Is Nothing Then Me.WorkMail = UserInfoQueryReader("WorkMail")
                If UserInfoQueryReader("OtherInfo") <> "" And Me.OtherInfo Is Nothing Then Me.OtherInfo = UserInfoQueryReader("OtherInfo")
                If UserInfoQueryReader("FirstName") <> "" And Me.FirstName = "" Then Me.FirstName = UserInfoQueryReader("FirstName")
                If UserInfoQueryReader("LastName") <> "" And Me.LastName = "" Then Me.LastName = UserInfoQueryReader("LastName")
                If UserInfoQueryReader("Adresse") <> "" And Me.Adress = "" Then Me.Adress = UserInfoQueryReader("Adresse")
                If UserInfoQueryReader("Sted") <> "" And Me.Place = "" Then Me.Place = UserInfoQueryReader("Sted")
                If UserInfoQueryReader("PostNummer") <> "" And Me.ZipCode = "" Then Me.ZipCode = UserInfoQueryReader("PostNummer")
                If UserInfoQueryReader("City") <> "" And Me.City = "" Then Me.City = UserInfoQueryReader("City")
                ' DateDiff against 1900-01-01 is zero exactly when the query substituted its
                ' placeholder date, so the placeholder is never stored. For example, 2021-08-15
                ' gives a non-zero difference and is kept as the reader's DateTime formatted by
                ' ToString.
                If DateDiff(DateInterval.Day, CDate(UserInfoQueryReader("StartDate")).Date, #1/1/1900#) <> 0 And Me.StartDate = "" Then Me.StartDate = UserInfoQueryReader("StartDate").ToString
                If DateDiff(DateInterval.Day, CDate(UserInfoQueryReader("EndDate")).Date, #1/1/1900#) <> 0 And Me.EndDate = "" Then Me.EndDate = UserInfoQueryReader("EndDate").ToString
                If DateDiff(DateInterval.Day, CDate(UserInfoQueryReader("SchoolCommunityHomeStartDate")).Date, #1/1/1900#) <> 0 And Me.SchoolCommunityHomeStartDate = "" Then Me.SchoolCommunityHomeStartDate = UserInfoQueryReader("SchoolCommunityHomeStartDate").ToString
                If DateDiff(DateInterval.Day, CDate(UserInfoQueryReader("SchoolCommunityHomeEndDate")).Date, #1/1/1900#) <> 0 And Me.SchoolCommunityHomeEndDate = "" Then Me.SchoolCommunityHomeEndDate = UserInfoQueryReader("SchoolCommunityHomeEndDate").ToString
                If UserInfoQueryReader("BirthDay") <> "" And Me.BirthDay = "" Then Me.BirthDay = UserInfoQueryReader("BirthDay")
                If UserInfoQueryReader("SchoolCommunityHomeRoomNumber") <> "" And Me.SchoolCommunityHomeRoomNumber = "" Then Me.SchoolCommunityHomeRoomNumber = UserInfoQueryReader("SchoolCommunityHomeRoomNumber")
                ' Works as a sticky OR: once any row has True, the field stays True.
                If UserInfoQueryReader("NeverReceiveSMS") = True And Not Me.NeverReceiveSMS Then Me.NeverReceiveSMS = UserInfoQueryReader("NeverReceiveSMS")
                ' Zero is treated as "unset", so the first non-zero setting across the rows is
                ' kept.
                If UserInfoQueryReader("PicturePrivacySetting") <> 0 And Me.PicturePrivacySetting = 0 Then Me.PicturePrivacySetting = UserInfoQueryReader("PicturePrivacySetting")
                ' This field has no "still empty" check, so each non-empty value overwrites the
                ' last and the last matching row wins.
                If UserInfoQueryReader("UNILogin") <> "" Then Me.UNILogin = UserInfoQueryReader("UNILogin")
            End While
        Finally
            ' The reader is closed, also when a value can't be read, so the same connection can run
            ' further commands.
            UserInfoQueryReader.Close()
        End Try
        ' Assigned after the loop from the parameter rather than from the database, so it holds
        ' the name exactly as passed.
        Me.Username = UserName
    End Sub
    ''' <summary>
    ''' Every value is read from UserInfoObject, not from the instance the method is called on. All
    ''' statements run as one batch through a single ExecuteNonQuery.
    ''' </summary>
    Public Sub SaveInfo(ByVal UserInfoObject As UserInfo, ByRef localSQLDBConnection As SqlConnection, ByVal ExportToAdminSystem As Boolean)
        Dim sqlq As New StringBuilder

        ' newset is True when at least one of the seven contact fields checked here is not
        ' Nothing. MobilePhone is not among them. When newset is False, only the SMS and picture
        ' settings are written, and the export table is not touched at all.
        Dim newset As Boolean = True
        If UserInfoObject.WorkPhoneNumber Is Nothing And UserInfoObject.PrivateMobilePhone Is Nothing And UserInfoObject.PhoneNumber Is Nothing And UserInfoObject.PrivateMail Is Nothing And UserInfoObject.WorkMobilePhone Is Nothing And UserInfoObject.WorkMail Is Nothing And UserInfoObject.OtherInfo Is Nothing Then
            newset = False
        End If

        ' Performs an upsert. The UPDATE matches on UserName; if @@ROWCOUNT shows no row changed,
        ' the INSERT adds one. Because newset guarantees at least one optional column, each list
        ' below ends in a comma that the Remove calls can strip.
        If ExportToAdminSystem And newset Then
            sqlq.AppendLine("Update ExportUserInfoToAdminSystems SET")
            sqlq.AppendLine("DateTimeStamp = GETDATE(),")
            ' The column order here must match the INSERT column list and the VALUES list below.
            ' Otherwise values land in the wrong columns.
            If Not UserInfoObject.WorkPhoneNumber Is Nothing Then sqlq.AppendLine("WorkPhoneNumber = @WorkPhoneNumber,")
            If Not UserInfoObject.PrivateMobilePhone Is Nothing Then sqlq.AppendLine("PrivateMobilePhone = @PrivateMobilePhone,")
            If Not UserInfoObject.PhoneNumber Is Nothing Then sqlq.AppendLine("PhoneNumber = @PhoneNumber,")
            If Not UserInfoObject.PrivateMail Is Nothing Then sqlq.AppendLine("PrivateMail = @PrivateMail,")
            If Not UserInfoObject.WorkMobilePhone Is Nothing Then sqlq.AppendLine("WorkMobilePhone = @WorkMobilePhone,")
            If Not UserInfoObject.WorkMail Is Nothing Then sqlq.AppendLine("WorkMail = @WorkMail,")
            If Not UserInfoObject.OtherInfo Is Nothing Then sqlq.AppendLine("OtherInfo = @OtherInfo,")
            ' AppendLine ends each line with Environment.NewLine, so the character before it is the
            ' trailing comma of the last line. Example: "OtherInfo = @OtherInfo,\r\n" loses the comma.
            sqlq.Remove(sqlq.Length - Environment.NewLine.Length - 1, 1)
            sqlq.AppendLine("Where UserName = @Username")
            sqlq.AppendLine("IF @@ROWCOUNT=0 ")
            sqlq.AppendLine("INSERT INTO ExportUserInfoToAdminSystems")
            sqlq.AppendLine("(DateTimeStamp,")
            sqlq.AppendLine("UserName,")
            If Not UserInfoObject.WorkPhoneNumber Is Nothing Then sqlq.AppendLine("WorkPhoneNumber,")
            If Not UserInfoObject.PrivateMobilePhone Is Nothing Then sqlq.AppendLine("PrivateMobilePhone,")
            If Not UserInfoObject.PhoneNumber Is Nothing Then sqlq.AppendLine("PhoneNumber,")
            If Not UserInfoObject.PrivateMail Is Nothing Then sqlq.AppendLine("PrivateMail,")
            If Not UserInfoObject.WorkMobilePhone Is Nothing Then sqlq.AppendLine("WorkMobilePhone,")
            If Not UserInfoObject.WorkMail Is Nothing Then sqlq.AppendLine("WorkMail,")
            If Not UserInfoObject.OtherInfo Is Nothing Then sqlq.AppendLine("OtherInfo,")
            sqlq.Remove(sqlq.Length - Environment.NewLine.Length - 1, 1)
            sqlq.AppendLine(")")
            sqlq.AppendLine("VALUES")
            sqlq.AppendLine("(GETDATE(),")
            sqlq.AppendLine("@Username,")
            If Not UserInfoObject.WorkPhoneNumber Is Nothing Then sqlq.AppendLine("@WorkPhoneNumber,")
            If Not UserInfoObject.PrivateMobilePhone Is Nothing Then sqlq.AppendLine("@PrivateMobilePhone,")
            If Not UserInfoObject.PhoneNumber Is Nothing Then sqlq.AppendLine("@PhoneNumber,")
            If Not UserInfoObject.PrivateMail Is Nothing Then sqlq.AppendLine("@PrivateMail,")
            If Not UserInfoObject.WorkMobilePhone Is Nothing Then sqlq.AppendLine("@WorkMobilePhone,")
            If Not UserInfoObject.WorkMail Is Nothing Then sqlq.AppendLine("@WorkMail,")
            If Not UserInfoObject.OtherInfo Is Nothing Then sqlq.AppendLine("@OtherInfo,")
            sqlq.Remove(sqlq.Length - Environment.NewLine.Length - 1, 1)
            sqlq.AppendLine(")")
        End If

        ' The SET list needs no comma trimming, because the NeverReceiveSMS assignment is always
        ' appended last.
        sqlq.AppendLine("UPDATE Students SET ")
        If newset Then
            If Not UserInfoObject.WorkPhoneNumber Is Nothing Then sqlq.AppendLine("WorkPhoneNumber = @WorkPhoneNumber,")
            If Not UserInfoObject.PrivateMobilePhone Is Nothing Then
                ' A supplied PrivateMobilePhone is written to both the MobilePhone and
                ' PrivateMobilePhone columns.
                sqlq.AppendLine("MobilePhone = @PrivateMobilePhone,")
                sqlq.AppendLine("PrivateMobilePhone = @PrivateMobilePhone,")
            End If

            If Not UserInfoObject.PhoneNumber Is Nothing Then sqlq.AppendLine("PhoneNumber = @PhoneNumber,")
            If Not UserInfoObject.PrivateMail Is Nothing Then sqlq.AppendLine("PrivateMail = @PrivateMail,")
            If Not UserInfoObject.WorkMobilePhone Is Nothing Then sqlq.AppendLine("WorkMobilePhone = @WorkMobilePhone,")
            If Not UserInfoObject.WorkMail Is Nothing Then sqlq.AppendLine("WorkMail = @WorkMail,")
            If Not UserInfoObject.OtherInfo Is Nothing Then sqlq.AppendLine("OtherInfo = @OtherInfo,")
        End If

        ' CStr on the Boolean yields "True" or "False", which SQL Server converts when storing
        ' into a bit column. PicturePrivacySetting is written as a quoted number.
        sqlq.AppendLine(" NeverReceiveSMS = '" & CStr(UserInfoObject.NeverReceiveSMS) & "', PicturePrivacySetting = '" & CStr(UserInfoObject.PicturePrivacySetting) & "' WHERE STUDIENR=@Username")

        ' Same upsert pattern as the export table, keyed on UserName. Only the mobile number and
        ' private mail are synchronized here.
        sqlq.AppendLine("UPDATE ActivitiesSMSPhoneNumbers SET ")
        If newset Then
            If Not UserInfoObject.PrivateMobilePhone Is Nothing Then sqlq.AppendLine("PhoneNumber=@PrivateMobilePhone,")
            If Not UserInfoObject.PrivateMail Is Nothing Then sqlq.AppendLine("Email=@PrivateMail,")
        End If

        sqlq.AppendLine("NeverReceiveSMS='" & CStr(UserInfoObject.NeverReceiveSMS) & "', " & "PicturePrivacySetting=" & CStr(UserInfoObject.PicturePrivacySetting) & " WHERE UserName=@Username")
        sqlq.AppendLine("IF @@ROWCOUNT=0 ")
        ' The INSERT always uses @PrivateMobilePhone and @PrivateMail. If either was Nothing, the
        ' new row gets "" for it. LanguageID is inserted through CStr, which gives the enum's
        ' underlying numeric value.
        sqlq.AppendLine("INSERT INTO ActivitiesSMSPhoneNumbers (UserName, PhoneNumber, Email, Language, NeverReceiveSMS, PicturePrivacySetting) VALUES (@Username, @PrivateMobilePhone, @PrivateMail," & CStr(UserInfoObject.LanguageID) & ",'" & CStr(UserInfoObject.NeverReceiveSMS) & "', " & CStr(UserInfoObject.PicturePrivacySetting) & ");")
        Dim NewStudentInfoObject As New SqlCommand(sqlq.ToString, localSQLDBConnection)
        ' Every parameter is bound whether or not the batch text refers to it. Nothing is sent as
        ' "", so no parameter is left without a value.
        NewStudentInfoObject.Parameters.AddWithValue("@Username", If(UserInfoObject.Username, ""))
        NewStudentInfoObject.Parameters.AddWithValue("@WorkPhoneNumber", If(UserInfoObject.WorkPhoneNumber, ""))
        NewStudentInfoObject.Parameters.AddWithValue("@PrivateMobilePhone", If(UserInfoObject.PrivateMobilePhone, ""))
        NewStudentInfoObject.Parameters.AddWithValue("@PhoneNumber", If(UserInfoObject.PhoneNumber, ""))
        NewStudentInfoObject.Parameters.AddWithValue("@PrivateMail", If(UserInfoObject.PrivateMail, ""))
        NewStudentInfoObject.Parameters.AddWithValue("@WorkMobilePhone", If(UserInfoObject.WorkMobilePhone, ""))
        NewStudentInfoObject.Parameters.AddWithValue("@WorkMail", If(UserInfoObject.WorkMail, ""))
        NewStudentInfoObject.Parameters.AddWithValue("@OtherInfo", If(UserInfoObject.OtherInfo, ""))
        NewStudentInfoObject.ExecuteNonQuery()
    End Sub

End Class

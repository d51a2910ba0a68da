Imports System.Security.Cryptography
Imports System.Text
Imports ELDANOR.Common
Imports Xunit
Imports UM = UserManagement.UserManagement

''' <summary>
''' These classes have no Collection attribute and use a UserManagement made with New rather than
''' one from Host.Start.
''' </summary>
Public Class ConversionTests
    Private ReadOnly Manager As New UM

    <Fact>
    Public Sub DatesBecomeTheirSqlTexts()
        Dim Value As New DateTime(2024, 3, 5, 7, 8, 9)
        ' Style 105 puts the day before the month and zero-pads both, but hour, minute and second
        ' are not padded, giving 7:8:9.
        Assert.Equal("05-03-2024 7:8:9", Manager.ConvertDateToSQL105String(Value))
        ' The other helpers write year first, with either T or a space between date and time, or
        ' give the date part alone.
        Assert.Equal("2024-03-05T07:08:09", Manager.ConvertDateToSQLDefaultString(Value))
        Assert.Equal("2024-03-05 07:08:09", Manager.ConvertDateTime2SQLDateTimeString(Value))
        Assert.Equal("2024-03-05", Manager.ConvertDateToSQLDefaultDateString(Value))
        Assert.Equal("05-03-2024", Manager.ConvertDateToSQL105DateString(Value))
        ' Parsing expects day-month-year and accepts parts without leading zeros.
        Assert.Equal(New DateTime(2024, 3, 5), Manager.ConvertStringToDate("5-3-2024"))
    End Sub

    <Fact>
    Public Sub BadDateTextThrows()
        ' Only two parts lead to IndexOutOfRangeException and a non-numeric day to
        ' InvalidCastException, and each surfaces as that exact type.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Manager.ConvertStringToDate("05-2024"))
        Assert.Throws(Of InvalidCastException)(Function() Manager.ConvertStringToDate("aa-03-2024"))
    End Sub

    <Fact>
    Public Sub XmlEscapingRoundTrips()
        Dim Escaped As String = Manager.ConvertString2XML("<a href=""x"">Tom & Jerry's</a>")
        ' All five XML special characters are escaped, and the ampersand is escaped only once.
        Assert.Equal("&lt;a href=&quot;x&quot;&gt;Tom &amp; Jerry&apos;s&lt;/a&gt;", Escaped)
        Assert.Equal("<a href=""x"">Tom & Jerry's</a>", Manager.ConvertXML2String(Escaped))
        ' Unescaping goes one level only: &amp;lt; becomes &lt;, not <.
        Assert.Equal("&lt;", Manager.ConvertXML2String("&amp;lt;"))
    End Sub

    <Fact>
    Public Sub SplitLineKeepsQualifiedDelimiters()
        ' A delimiter inside the qualifier does not split the field, and the qualifier characters
        ' stay in it.
        Assert.Equal(New String() {"a", """b,c""", "d"}, Manager.SplitLine("a,""b,c"",d", ",", """", False))
        ' A trailing delimiter yields a final empty field, a Nothing qualifier splits at every
        ' delimiter, and empty input returns Nothing rather than an empty array.
        Assert.Equal(New String() {"a", ""}, Manager.SplitLine("a,", ",", """", False))
        Assert.Equal(New String() {"a", "b"}, Manager.SplitLine("a,b", ",", Nothing, False))
        Assert.Null(Manager.SplitLine("", ",", """", False))
    End Sub

    <Fact>
    Public Sub ReadNextLineWalksLinesOutsideQuotes()
        Dim Source As New StringBuilder("a,b" & vbCrLf & """x" & vbCrLf & "y""" & vbCrLf & "c")
        Dim Index As Integer = 0
        ' ReadNextLine returns the line without its CR LF and moves Index past it: a,b is 3
        ' characters plus CR and LF, so Index becomes 5.
        Assert.Equal("a,b", Manager.ReadNextLine(Source, Index, """"))
        Assert.Equal(5, Index)
        ' A CR LF inside quotes is part of the line, so the quoted field spans two physical lines;
        ' past the end of the text, Nothing comes back.
        Assert.Equal("""x" & vbCrLf & "y""", Manager.ReadNextLine(Source, Index, """"))
        Assert.Equal("c", Manager.ReadNextLine(Source, Index, """"))
        Assert.Null(Manager.ReadNextLine(Source, Index, """"))
    End Sub
End Class

Public Class HostFreePasswordTests
    Private ReadOnly Manager As New UM

    <Fact>
    Public Sub CustomPasswordUsesOnlyGivenCharacters()
        Dim Password As String = Manager.GenerateCustomPassword(12, "ab")
        Assert.Equal(12, Password.Length)
        ' Trimming both allowed characters leaves nothing, which shows only a and b were used; a
        ' length of 0 gives an empty string, and an empty character set throws.
        Assert.True(Password.Trim("a"c, "b"c) = "")
        Assert.Equal("", Manager.GenerateCustomPassword(0, "ab"))
        Assert.Throws(Of Exception)(Function() Manager.GenerateCustomPassword(3, ""))
    End Sub

    <Fact>
    Public Sub StrongPasswordHasEveryCharacterGroup()
        ' The length lands between the bounds, inclusive, and every group appears: lower case,
        ' upper case, a digit and one of the listed symbols; equal bounds fix the length, and a
        ' minimum above the maximum returns Nothing.
        Dim Password As String = Manager.GenerateRandomStrongPassword(8, 10)
        Assert.InRange(Password.Length, 8, 10)
        Assert.Contains(Password, Function(C) Char.IsLower(C))
        Assert.Contains(Password, Function(C) Char.IsUpper(C))
        Assert.Contains(Password, Function(C) Char.IsDigit(C))
        Assert.Contains(Password, Function(C) "*$-+?_&=!%{}/".Contains(C))
        Assert.Equal(6, Manager.GenerateRandomStrongPassword(6, 6).Length)
        Assert.Null(Manager.GenerateRandomStrongPassword(6, 3))
    End Sub

    <Fact>
    Public Sub DBStringRoundTripsThroughCryptVBS()
        ' The DB string lists each character code in decimal, separated by spaces, so A gives 65
        ' and B gives 66.
        Assert.Equal("65 66", Manager.EnCryptPasswordToDBString("AB"))
        ' Stored holds the CryptVBS output in that form, and DeCryptPasswordFromDBString undoes
        ' both steps to return the clear text; an empty string stays empty.
        Dim Stored As String = Manager.EnCryptPasswordToDBString(Manager.CryptVBS("Secret1!", Manager.EnCryptedKey))
        Assert.NotEqual("Secret1!", Manager.CryptVBS("Secret1!", Manager.EnCryptedKey))
        Assert.Equal("Secret1!", Manager.DeCryptPasswordFromDBString(Stored))
        Assert.Equal("", Manager.DeCryptPasswordFromDBString(""))
    End Sub
End Class

Public Class ExchangeStringTests
    Private ReadOnly Manager As New UM

    <Fact>
    Public Sub SettingNamesMapBothWays()
        ' Name lookup ignores case; the reverse lookup gives the canonical spelling, an unknown
        ' name gives None, and None gives an empty string.
        Assert.Equal(ExchangeSetting.Exchange_2013_Remote_Mailbox, Manager.GetExchangeSetting("EXCHANGE 2013 - remote mailbox"))
        Assert.Equal("Exchange 2013 - Remote mailbox", Manager.GetExchangeSetting(ExchangeSetting.Exchange_2013_Remote_Mailbox))
        Assert.Equal(ExchangeSetting.None, Manager.GetExchangeSetting("Exchange 2019"))
        Assert.Equal("", Manager.GetExchangeSetting(ExchangeSetting.None))
        ' Office_365 and Exchange_2003 both answer False.
        Assert.True(Manager.IsExchange2007OrHigher(ExchangeSetting.Exchange_2016_Private_Mail))
        Assert.False(Manager.IsExchange2007OrHigher(ExchangeSetting.Exchange_2003))
        Assert.False(Manager.IsExchange2007OrHigher(ExchangeSetting.Office_365))
    End Sub

    <Fact>
    Public Sub ConnectionScriptsQuoteCredentials()
        ' The password goes into a single-quoted PowerShell string with its quote doubled, and the
        ' user name is prefixed by the domain and a backslash.
        Dim Exchange As String = Manager.BuildExchangeConnectionString("adm", "pa'ss", "DOM", "mail.dom.local")
        Assert.Contains("ConvertTo-SecureString -String 'pa''ss'", Exchange)
        Assert.Contains("-argumentlist 'DOM\adm', $Password", Exchange)
        Assert.Contains("-ConnectionUri http://mail.dom.local/powershell -AllowRedirection -Credential $ConnectionCred", Exchange)
        ' With empty credentials no credential object is built, and the session opens with the
        ' host alone.
        Dim Skype As String = Manager.BuildSkypeConnectionString("", "", "", "lync.dom.local")
        Assert.DoesNotContain("$ConnectionCred", Skype)
        Assert.Contains("New-PSSession -ConnectionUri Http://lync.dom.local/ocspowershell -AllowRedirection" & vbCrLf, Skype)
    End Sub

    <Fact>
    Public Sub CommandWrappersTrackSuccessByObjectName()
        ' Spaces, apostrophes, hyphens and double quotes are removed to form the name part of a
        ' variable.
        Assert.Equal("JohnOBrien", Manager.GenerateExchangeSuccessString("John O'Brien-"""))
        ' The object name a.b loses its dot to give $Success_ab; both a 'True' and a 'False'
        ' assignment appear around the command, which is indented four spaces.
        Dim Command As String = Manager.MakeEchangeCommandString("Enable-Mailbox x", "a.b", True)
        Assert.Contains("$Success_ab = 'True'", Command)
        Assert.Contains("    Enable-Mailbox x", Command)
        Assert.Contains("$Success_ab = 'False'", Command)
        ' The retry wrapper tests the same variable and compares $Retrycount with the count 3;
        ' with False, no success variable is written at all.
        Dim Retry As String = Manager.MakeExchangeRetryString("Get-Mailbox x", "a.b", True, 3)
        Assert.Contains("If ($Success_ab -eq 'True') {", Retry)
        Assert.Contains("If ($Retrycount -eq 3)", Retry)
        Assert.DoesNotContain("$Success_", Manager.MakeExchangeRetryString("Get-Mailbox x", "a.b", False))
    End Sub
End Class

Public Class PictureLinkTests
    Private ReadOnly Manager As New UM

    ''' <summary>
    ''' Decrypts with AES using the SHA-256 hash of sPicHash as the key and its 16-byte MD5 hash as
    ''' the IV; %2b is turned back into + before Base64 decoding.
    ''' </summary>
    Private Function Decrypt(Value As String) As String
        Using Cipher As Aes = Aes.Create(), KeyHash As SHA256 = SHA256.Create(), IVHash As MD5 = MD5.Create()
            Cipher.Key = KeyHash.ComputeHash(Encoding.UTF8.GetBytes(Manager.sPicHash))
            Cipher.IV = IVHash.ComputeHash(Encoding.UTF8.GetBytes(Manager.sPicHash))
            Dim Bytes As Byte() = Convert.FromBase64String(Value.Replace("%2b", "+"))
            Return Encoding.UTF8.GetString(Cipher.CreateDecryptor().TransformFinalBlock(Bytes, 0, Bytes.Length))
        End Using
    End Function

    <Fact>
    Public Sub ImageLinksCarryEncryptedValues()
        Dim Link As String = Manager.GetImage("anna", PictureTypes.Original, "42", PictureSize.Small, False)
        Assert.StartsWith("/webservices/getImage.ashx?id=", Link)
        ' Each pair is split at its first = only, so Base64 padding at the end of a value stays in
        ' the value.
        Dim Query = Link.Substring(Link.IndexOf("?") + 1).Split("&"c).Select(Function(P) P.Split(New Char() {"="c}, 2)).ToDictionary(Function(P) P(0), Function(P) P(1))
        ' id, type, username and picturesize are encrypted, type and size carrying the numeric
        ' enum value, while returndefault is plain text.
        Assert.Equal("42", Decrypt(Query("id")))
        Assert.Equal(CStr(CInt(PictureTypes.Original)), Decrypt(Query("type")))
        Assert.Equal("anna", Decrypt(Query("username")))
        Assert.Equal(CStr(CInt(PictureSize.Small)), Decrypt(Query("picturesize")))
        Assert.Equal("False", Query("returndefault"))
        ' The anonymous variant differs in its path.
        Assert.StartsWith("/WebServicesAnonymous/getImage.ashx?id=", Manager.GetImageAnonymous("anna", PictureTypes.Original, "42"))
    End Sub
End Class

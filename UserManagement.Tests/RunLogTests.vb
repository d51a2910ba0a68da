Imports System.IO
Imports Xunit
Imports UM = UserManagement.UserManagement

Public Class RunLogTests
    ''' <summary>
    ''' Path ends with a separator because the log file path is built by plain concatenation: Path
    ''' &amp; ScriptName &amp; ".Log".
    ''' </summary>
    Private Shared Function NewManager() As UM
        Dim Manager As New UM
        Manager.Path = Path.Combine(Path.GetTempPath(), "um-log-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Manager.Path)
        Return Manager
    End Function

    <Fact>
    Public Sub LogFileHoldsEntriesAndErrorsReachMailBody()
        Dim Manager = NewManager()
        ' Each line ends with " - " and the entry. A second text is placed after three tabs, and
        ' an empty first text leaves only the second one.
        Manager.CreateLogFile()
        Manager.Write2LogFile("Starting", "")
        Manager.Write2LogFile("Import", "3 rows", False)
        Manager.Write2LogFile("Import", "Row 2 failed", True)
        Manager.Write2LogFile("", "plain")
        Manager.CloseLogFile()
        ' The second CloseLogFile adds nothing, so there is a single "Program Finished Running"
        ' line and 5 lines in all.
        Manager.CloseLogFile()
        Dim Lines As String() = File.ReadAllLines(Manager.Path & Manager.ScriptName & ".Log")
        Assert.Equal(5, Lines.Length)
        Assert.EndsWith(" - Starting", Lines(0))
        Assert.EndsWith(" - Import" & vbTab & vbTab & vbTab & "3 rows", Lines(1))
        Assert.EndsWith(" - Import" & vbTab & vbTab & vbTab & "Row 2 failed", Lines(2))
        Assert.EndsWith(" - plain", Lines(3))
        Assert.EndsWith(" - Program Finished Running", Lines(4))
        ' Only the entry marked True goes into the mail body, followed by a newline.
        Assert.Equal("Import" & vbTab & vbTab & vbTab & "Row 2 failed" & vbNewLine, Manager.GlobalProgramErrorMailBody)
    End Sub

    <Fact>
    Public Sub WithoutLogFileOnlyErrorsWithTextAreKept()
        Dim Manager = NewManager()
        ' With file logging off, no file is written. Only errors that have a text reach the mail
        ' body, so "Empty" is dropped.
        Manager.UseLogFile = False
        Manager.CreateLogFile()
        Manager.Write2LogFile("Note", "not an error")
        Manager.Write2LogFile("Empty", "", True)
        Manager.Write2LogFile("Failed", "reason", True)
        Manager.CloseLogFile()
        Assert.False(File.Exists(Manager.Path & Manager.ScriptName & ".Log"))
        Assert.Equal("Failed" & vbTab & vbTab & vbTab & "reason" & vbNewLine, Manager.GlobalProgramErrorMailBody)
    End Sub

    <Fact>
    Public Sub UnwritableLogFolderSwitchesFileLoggingOff()
        Dim Manager = NewManager()
        ' The "missing" subfolder is never created. CreateLogFile then turns UseLogFile off
        ' instead of throwing, and errors are still collected.
        Manager.Path = Manager.Path & "missing" & Path.DirectorySeparatorChar
        Manager.CreateLogFile()
        Assert.False(Manager.UseLogFile)
        Manager.Write2LogFile("Failed", "kept", True)
        Assert.Equal("Failed" & vbTab & vbTab & vbTab & "kept" & vbNewLine, Manager.GlobalProgramErrorMailBody)
    End Sub
End Class

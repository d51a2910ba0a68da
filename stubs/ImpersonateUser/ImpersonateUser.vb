''' <summary>
''' Stand-in for the Windows logon that the suite's ImpersonateUser performs (a sign-in service is
''' not rebuilt here). It keeps the credentials it is given; the folders are then read with the
''' process's own rights.
''' </summary>
Public Class ImpersonateUser
    Implements IDisposable

    Public Enum LogonType
        Interactive = 2
        Network = 3
        NewCredentials = 9
    End Enum

    Public ReadOnly UserName As String
    Public ReadOnly Domain As String
    Public ReadOnly Type As LogonType
    Private Password As String

    Public Sub New(ByVal UserName As String, ByVal Password As String, ByVal Domain As String, ByVal Type As LogonType)
        Me.UserName = UserName
        Me.Password = Password
        Me.Domain = Domain
        Me.Type = Type
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Password = Nothing
    End Sub
End Class

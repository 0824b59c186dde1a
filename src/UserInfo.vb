''' <summary>
''' Holds an account name and password as one pair, set together by the constructor or SetUserInfo
''' and read back through read-only properties; frmMain builds one to supply Exchange credentials
''' and the autodiscovery address.
''' </summary>
Public Class UserInfo

    Private accountInfo As String = Nothing
    Private pwdInfo As String = Nothing

    Public Sub New(ByVal accountName As String, ByVal Password As String)
        SetUserInfo(accountName, Password)
    End Sub

    Public Sub SetUserInfo(ByVal accountName As String, ByVal Password As String)
        Me.accountInfo = accountName
        Me.pwdInfo = Password
    End Sub

    Public ReadOnly Property Account() As String
        Get
            Return Me.accountInfo
        End Get
    End Property

    Public ReadOnly Property Pwd() As String
        Get
            Return Me.pwdInfo
        End Get
    End Property
End Class

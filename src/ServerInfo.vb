' One relay server, kept in a setting as Enabled|Name|URL|RelayUsers.
Public Class ServerInfo
    Public Enabled As Boolean
    Public Name As String
    Public URL As String
    Public RelayUsers As Integer
    Public Listeners As Integer

    ' Throws on a value that doesn't hold all four parts, or whose flag or number don't parse.
    Public Sub New(ByVal setting As String)
        Dim parts() As String = setting.Split("|"c)
        If parts.Length <> 4 Then Throw New FormatException("Not a server setting: " & setting)
        Enabled = Boolean.Parse(parts(0))
        Name = parts(1)
        URL = parts(2)
        RelayUsers = Integer.Parse(parts(3))
    End Sub
End Class

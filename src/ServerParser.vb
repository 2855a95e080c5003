Public Class ServerParser
    ' Sums the listeners of all mounts on the Icecast server's status page. A server that can't be
    ' reached or read, or streams nothing, counts 0, so that the poll goes on.
    Public Shared Function Parse(ByVal s As ServerInfo) As Integer
        Try
            Using client As New WebClient
                Dim stats = New JavaScriptSerializer().DeserializeObject(client.DownloadString(s.URL & "/status-json.xsl"))("icestats")
                ' One mount gives one source object, several give an array of them.
                Dim sources = stats("source")
                If TypeOf sources Is IDictionary Then sources = {sources}
                Dim total As Integer = 0
                For Each source In sources
                    total += source("listeners")
                Next
                Return total
            End Using
        Catch
            Return 0
        End Try
    End Function
End Class

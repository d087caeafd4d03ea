' Starts the site with ./serve, as a user does, waits until it answers, and stops it afterwards.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Computed once and shared, so the tests can read the site's files from disk.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Http As New HttpClient()
    Private ReadOnly server As Process

    Public Sub New()
        server = Process.Start(Path.Combine(Root, "serve"))
        ' Polls up to 240 times, 500 ms apart (about two minutes); a refused connection surfaces
        ' as AggregateException and counts as not ready.
        For attempt As Integer = 1 To 240
            Try
                If Http.GetAsync("http://localhost/tv/l/default.aspx").Result.IsSuccessStatusCode Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        ' Stops the started server before failing, so a failed start leaves no process behind.
        Dispose()
        Throw New TimeoutException("The site did not answer.")
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "serve"))
            ' The trailing slash is trimmed first, because GetDirectoryName would otherwise just
            ' strip it and return the same folder.
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends kill, then waits for the server process itself to exit.
        Process.Start("kill", server.Id.ToString()).WaitForExit()
        server.WaitForExit()
    End Sub
End Class

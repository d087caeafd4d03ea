Imports System.Web

''' <summary>
''' The season folder is the tvpath setting joined to the listing parameter with no separator added,
''' so one of the two must supply it.
''' </summary>
Class tv_l_m3u_playlist_responser
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from the current request when the page object is built, so playlist URLs point back at
    ''' the host name the client used.
    ''' </summary>
    Private host As String = HttpContext.Current.Request.Url.Host()

    Private phyPath As String
    Private listing As String
    Private mediaTitle As String
    Private sd As String

    ''' <summary>
    ''' Each file found adds two lines after this header: an #EXTINF line, then its URL.
    ''' </summary>
    Private m3u_content As String = "#EXTM3U"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        phyPath = System.Configuration.ConfigurationManager.AppSettings("tvpath").ToString()
        listing = Request.QueryString("listing")
        mediaTitle = Request.QueryString("mediaTitle")
        sd = Request.QueryString("sd")

        ' The same files, in the same order, as the season's list on the series page.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(phyPath + listing, FileIO.SearchOption.SearchTopLevelOnly, "*.*")
            Dim fileName As String = My.Computer.FileSystem.GetName(foundFile)

            ' Playlist files in the folder are left out, so a playlist never lists itself.
            If fileName.EndsWith(".m3u") Then
                Continue For
            End If

            ' A duration of -1 marks the length as unknown; mediaTitle "示例剧集", sd "第一季" and file
            ' "Show.S01E01.mkv" give "#EXTINF:-1,示例剧集 第一季 Show.S01E01.mkv".
            m3u_content += vbNewLine & "#EXTINF:-1," & mediaTitle & " " & sd & " " & fileName
            ' Backslashes become slashes, so a listing of "Show\S01" maps to
            ' "/access_res_tv/Show/S01/".
            m3u_content += vbNewLine & "http://" + host + "/access_res_tv/" + listing.Replace("\", "/") + "/" + fileName
        Next

        Response.Clear()
        Response.ContentType = "audio/x-mpegurl"
        Response.ContentEncoding = System.Text.Encoding.UTF8
        ' The filename* form carries the name percent-encoded as UTF-8, so non-ASCII titles
        ' survive, such as "示例剧集 第一季.m3u".
        Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" + Uri.EscapeDataString(mediaTitle + " " + sd + ".m3u"))
        Response.Write(m3u_content & vbNewLine)
        ' Ending here keeps the page's markup out of the playlist.
        Response.End()
    End Sub

End Class

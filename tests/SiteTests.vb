''' <summary>
''' Checks the running site end to end over HTTP: the series page for id 0, the empty page for
''' missing or bad ids, and the season playlist linked from that page. xUnit builds one Site for the
''' whole class and hands it to the constructor, so every test shares one server and one HttpClient.
''' GetText asserts a 200 status before returning the body, so a call whose result is discarded
''' still proves that the URL is served.
''' </summary>
Public Class SiteTests
    Implements IClassFixture(Of Site)

    Private ReadOnly site As Site

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    Private Function GetText(url As String) As String
        Dim response As HttpResponseMessage = site.Http.GetAsync(url).Result
        Assert.Equal(200, CInt(response.StatusCode))
        Return response.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub SeriesPageShowsEachSeasonWithItsEpisodes()
        Dim page As String = GetText("http://localhost/tv/l/default.aspx?id=0")

        Assert.Contains("<title>示例剧集</title>", page)
        Assert.Contains("<p>一部用来演示的剧集。</p>", page)
        Assert.Contains("background: url(./../../res/blank.gif)", page)
        Assert.Contains("<li><a href=""#section-linebox-0""><span>第一季</span></a></li>", page)
        Assert.Contains("<li><a href=""#section-linebox-1""><span>第二季</span></a></li>", page)
        ' Seven is the five first-season files plus two second-season ones, with the S01 playlist
        ' not counted.
        Assert.Contains("共 2 季，7 个文件", page)

        ' Section 1 is the first season's, section 2 the second's.
        Dim sections As String() = page.Split("<section id=""section-linebox-")
        ' Keys are paths under Show and values are the expected labels: E01, EP02, 第03集 and C04
        ' all yield a 第NN集 label, while Extra.mkv, which has no number, keeps its file name.
        Dim episodes As New Dictionary(Of String, String) From {
            {"S01/Show.S01E01.mkv", "第01集"}, {"S01/Show.S01EP02.mkv", "第02集"}, {"S01/Show.第03集.mkv", "第03集"},
            {"S01/Show.C04.mkv", "第04集"}, {"S01/Extra.mkv", "Extra.mkv"},
            {"S02/Show.S02E01.mkv", "第01集"}, {"S02/Show.S02E02.mkv", "第02集"}}
        For Each episode As KeyValuePair(Of String, String) In episodes
            Dim section As Integer = If(episode.Key.StartsWith("S01"), 1, 2)
            Assert.Contains("<p><a href=""/access_res_tv/Show/" & episode.Key & """>[下载] </a>" & episode.Value & "</p>", sections(section))
        Next
        ' Counting the download links proves that no file beyond these seven is listed.
        Assert.Equal(episodes.Count, Regex.Matches(page, "\[下载\]").Count)
        Assert.DoesNotContain("S01.m3u", page)

        ' The download link must serve the file, including a non-ASCII name.
        GetText("http://localhost/access_res_tv/Show/S01/Show.第03集.mkv")
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("?id=abc")>
    <InlineData("?id=1")>
    <InlineData("?id=-1")>
    Public Sub MissingNonNumericOrUnknownIdGivesEmptyPage(query As String)
        Dim page As String = GetText("http://localhost/tv/l/default.aspx" & query)

        Assert.DoesNotContain("<li>", page)
        Assert.DoesNotContain("<section", page)
    End Sub

    <Fact>
    Public Sub SeasonM3uLinkGivesThePlaylistOfItsFiles()
        Dim page As String = GetText("http://localhost/tv/l/default.aspx?id=0")
        ' The link is taken from the page rather than built here, so the query the page writes is
        ' what gets tested.
        Dim link As String = Regex.Match(page, "<a href=""([^""]*m3u_playlist_responser[^""]*)""").Groups(1).Value

        Dim response As HttpResponseMessage = site.Http.GetAsync(link).Result
        Assert.Equal("audio/x-mpegurl", response.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment", response.Content.Headers.ContentDisposition.DispositionType)
        ' Lines are split on CRLF, as the page writes vbNewLine; dropping empty entries removes
        ' the trailing line break.
        Dim lines As String() = response.Content.ReadAsStringAsync().Result.Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries)

        ' Expected entries come from the files on disk, with .m3u skipped as the page does.
        Dim files As IEnumerable(Of String) = Directory.GetFiles(Path.Combine(Site.Root, "src/access_res_tv/Show/S01")).
            Select(Function(file) Path.GetFileName(file)).Where(Function(name) Not name.EndsWith(".m3u"))
        Dim expected As IEnumerable(Of String) = files.Select(Function(name) "#EXTINF:-1,示例剧集 第一季 " & name & vbLf & "http://localhost/access_res_tv/Show/S01/" & name)
        Assert.Equal("#EXTM3U", lines(0))
        ' Lines after the header are paired as title and URL; both sides are sorted, so only
        ' content is compared, not order.
        Assert.Equal(expected.Order(), lines.Skip(1).Chunk(2).Select(Function(entry) entry(0) & vbLf & entry(1)).Order())

        ' Element 2 is the first entry's URL, so fetching it shows the playlist points at a served
        ' file.
        GetText(lines(2))
    End Sub
End Class

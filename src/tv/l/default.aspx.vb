' An ASP.NET page that shows one TV series from an XML library, chosen by its zero-based position
' given in the id query parameter. Page_Load reads the title, image and description, then
' baseInfoLoader and seasonsDataLoader fill phyPath, eleMedia and the season table. writeBgStyle,
' creatTabs and writePanel write HTML straight to the response from that state. writePanel depends
' on getListResult, which lists each season's folder and also sets m3u_dl as a side effect.
Imports System.Xml
Imports System.Web

Class tv_l_Default
    Inherits System.Web.UI.Page

    Private tvFile As New XmlDocument
    Private eleMedia As XmlElement

    Private composeString As String
    Private seasonsCount As Integer

    ''' <summary>
    ''' Read while the page object is built, from the current request; it becomes the host of the
    ''' absolute M3U link.
    ''' </summary>
    Private host As String = HttpContext.Current.Request.Url.Host()

    Public readId As Integer
    Public mediaTitle As String
    Public seasonTags As Integer
    Public imgPath As String
    Public tagInfo As String
    Public styleString As String
    ''' <summary>
    ''' One row per season cfg: column 0 is the list text (tab label and sd parameter), 1 the
    ''' description, 2 the scandir folder appended to phyPath.
    ''' </summary>
    Public seasonsData(,) As String
    Public phyPath As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        tvFile.Load(Me.Page.MapPath("/config/tvseries.xml"))

        Try
            ' A missing id throws on ToString and a non-numeric one fails the Integer conversion,
            ' so both cases set -1 and stop loading.
            readId = Request.QueryString("id").ToString()
        Catch
            readId = -1
            Exit Sub
        End Try

        ' An id with no media entry leaves the page empty in the same way.
        If tvFile.SelectSingleNode("TvMediaLib").SelectNodes("media").Item(readId) Is Nothing Then
            ' XmlNodeList.Item returns Nothing for any out-of-range index, so negative ids also
            ' end here.
            readId = -1
            Exit Sub
        End If

        mediaTitle = tvFile.SelectSingleNode("TvMediaLib").SelectNodes("media").Item(readId).SelectSingleNode("info").SelectSingleNode("title").InnerText
        ' Backslashes become forward slashes so the path works inside the CSS url() in
        ' writeBgStyle.
        imgPath = tvFile.SelectSingleNode("TvMediaLib").SelectNodes("media").Item(readId).SelectSingleNode("info").SelectSingleNode("img").InnerText.Replace("\", "/")
        tagInfo = tvFile.SelectSingleNode("TvMediaLib").SelectNodes("media").Item(readId).SelectSingleNode("info").SelectSingleNode("desc").InnerText

        baseInfoLoader()
        seasonsDataLoader()
    End Sub

    Private Sub baseInfoLoader()
        phyPath = System.Configuration.ConfigurationManager.AppSettings("tvpath").ToString()

        eleMedia = tvFile.SelectSingleNode("TvMediaLib").SelectNodes("media").Item(readId).SelectSingleNode("seasons")
        ' Gives the same number as seasonsCount, which seasonsDataLoader counts again.
        seasonTags = eleMedia.SelectNodes("cfg").Count
    End Sub

    Private Sub seasonsDataLoader()
        seasonsCount = eleMedia.SelectNodes("cfg").Count
        ' The second bound 2 gives three columns, indexes 0 to 2.
        ReDim seasonsData(0 To seasonsCount - 1, 2)

        For i As Integer = 0 To seasonsCount - 1
            seasonsData(i, 0) = eleMedia.SelectNodes("cfg").Item(i).SelectSingleNode("list").InnerText
            seasonsData(i, 1) = eleMedia.SelectNodes("cfg").Item(i).SelectSingleNode("desc").InnerText
            seasonsData(i, 2) = eleMedia.SelectNodes("cfg").Item(i).SelectSingleNode("scandir").InnerText
        Next
    End Sub

    Protected Sub writeBgStyle()
        Response.Write("style=""position: relative;background: url(./../../res/" + imgPath + ") no-repeat bottom center;background-attachment: fixed;background-size: cover;text-align: center;""")
    End Sub

    Protected Sub creatTabs()
        ' composeString is shared with writePanel, so it is cleared before tabs are appended.
        composeString = ""

        For i As Integer = 0 To seasonsCount - 1
            ' Anchor section-linebox-i matches the section id that writePanel writes for the same
            ' season.
            composeString += "<li><a href=""#section-linebox-" & i & """><span>" & seasonsData(i, 0) & "</span></a></li>" & vbNewLine
        Next

        Response.Write(composeString)
    End Sub

    Protected Sub writePanel()
        For i As Integer = 0 To seasonsCount - 1
            ' Must run before the section is built, since it sets m3u_dl, which the download link
            ' below uses.
            fileList = getListResult(seasonsData(i, 2), i) + vbNewLine

            composeString = "<section id=""section-linebox-" & i & """>" & vbNewLine
            composeString += "<span class=""byline"">" + eleMedia.SelectNodes("cfg").Item(i).SelectSingleNode("desc").InnerText + "</span><br />" & vbNewLine
            composeString += "<span class=""byline""><a href=""" + m3u_dl + """ target=""_blank"">下载本季 M3U 播放列表（所有播放器通用）</a></span><br /><hr />" & vbNewLine
            composeString += fileList
            composeString += "</section>" & vbNewLine

            Response.Write(composeString)
        Next


    End Sub

    Public Function getListResult(ByVal scanPath As String, ByVal idx As Integer) As String
        Dim tmpString As String = ""

        ' phyPath and scanPath are joined as they stand, so a separator has to come from one of
        ' them.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(phyPath + scanPath, FileIO.SearchOption.SearchTopLevelOnly, "*.*")
            Try
                episodeLabel = My.Computer.FileSystem.GetName(foundFile)
                fileName = episodeLabel

                ' Playlist files are left out of the episode list.
                If fileName.EndsWith(".m3u") Then
                    Continue For
                End If

                ' Takes the first match, so S01E05.mkv gives E05 and then 第05集, and Show.EP03.mkv
                ' gives EP03 and then 第03集.
                regx = System.Text.RegularExpressions.Regex.Match(episodeLabel, "EP[0-9]+|E[0-9]+|第[0-9]+集|C[0-9]+").Value
                If (regx <> "") Then
                    ' A match in the 第n集 form is already a label and is kept unchanged.
                    If (Not regx.Contains("第")) And (Not regx.Contains("集")) Then
                        If regx.Contains("EP") Then
                            regx = regx.Replace("EP", "第")
                        End If
                        If regx.Contains("E") Then
                            regx = regx.Replace("E", "第")
                        End If
                        If regx.Contains("C") Then
                            regx = regx.Replace("C", "第")
                        End If
                        regx = regx & "集"
                    End If
                    episodeLabel = regx
                End If

                ' The href uses the real file name, while the visible label is the episode text.
                tmpString += "<p><a href=""/access_res_tv/" + scanPath.Replace("\", "/") + "/" + fileName + """>[下载] </a>" + episodeLabel + "</p>"

                ' Counts listed files across every season of the request, since it is never reset
                ' here.
                scanCount += 1
            Catch ex As Exception

            End Try

        Next


        ' Built after the loop from this season's folder, the series title and row idx's label,
        ' each URL-encoded.
        m3u_dl = "http://" + host + "/tv/l/m3u_playlist_responser.aspx?listing=" + HttpUtility.UrlEncode(scanPath) + "&mediaTitle=" + HttpUtility.UrlEncode(mediaTitle) + "&sd=" + HttpUtility.UrlEncode(seasonsData(idx, 0))

        getListResult = tmpString
    End Function

    Private fileList As String

    Private strFile As String
    Private episodeLabel As String
    Private fileName As String
    Private regx As String

    Public scanCount As Integer = 0

    Public kmplaylist_path As String
    Public kmplaylist_content As String = "[playlist]"

    Private m3u_dl As String
    Private m3u_content As String = "#EXTM3U"

End Class

' Talks HTTP to the site that ./start.sh serves on this machine.
Public Class PlaylistTests
    Private Shared ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://localhost/")}

    <Fact>
    Public Async Function AnswersThePlaylistOfAFolder() As Task
        ' The config path climbs four folders from the test output to the site's source. The first
        ' appSettings value is joined to "test-show" with no separator, so it must end in one.
        Dim config = XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/Web.config"))
        Dim show = config.Root.<appSettings>.<add>.@value & "test-show"
        ' Keys are the files to create and values are the titles the playlist must show. E01, EP12
        ' and C07 each become 第NN集, while names without a marker stay whole.
        Dim titles As New Dictionary(Of String, String) From {
            {"a.E01.mp4", "第01集"}, {"b.EP12.mp4", "第12集"}, {"c.C07.mkv", "第07集"},
            {"第3集.mp4", "第3集"}, {"plain.mp4", "plain.mp4"}}
        IO.Directory.CreateDirectory(show)
        Try
            For Each name In titles.Keys.Append("list.m3u")
                IO.File.WriteAllText(IO.Path.Combine(show, name), "")
            Next
            ' mediaTitle is 好 percent-encoded as UTF-8.
            Dim answer = Await Client.GetAsync("m3u_playlist_responser.aspx?listing=test-show&mediaTitle=%E5%A5%BD&sd=S1")
            Assert.EndsWith("filename=" & Web.HttpUtility.UrlEncode("好S1.m3u", Text.Encoding.UTF8), answer.Content.Headers.GetValues("Content-Disposition").Single())
            Dim lines = (Await answer.Content.ReadAsStringAsync()).Split(vbCrLf)
            Assert.Equal("#EXTM3U", lines(0))
            ' Five media files give 1 + 2 × 5 = 11 lines, so list.m3u must not appear.
            Assert.Equal(1 + 2 * titles.Count, lines.Length)
            For Each pair In titles
                Dim link = Array.IndexOf(lines, "http://localhost/access_res_tv/test-show/" & pair.Key)
                ' Each URL line must follow an EXTINF line that has a numeric duration and the
                ' title 好 S1.
                Assert.Matches("^#EXTINF:\d+,好 S1 - " & pair.Value & "$", lines(link - 1))
                Assert.True((Await Client.GetAsync(lines(link))).IsSuccessStatusCode)
            Next
            Assert.Contains("/access_res_tv/test-show/plain.mp4", Await Client.GetStringAsync("m3u_playlist_responser.aspx?listing=test-show"))
        Finally
            ' The Finally block removes the folder even when an assertion fails.
            IO.Directory.Delete(show, True)
        End Try
    End Function

    <Fact>
    Public Async Function RefusesAListingOutsideTvPath() As Task
        ' The listing "../" tries to climb out of the TV folder.
        Dim answer = Await Client.GetAsync("m3u_playlist_responser.aspx?listing=../&mediaTitle=t&sd=s")
        Assert.False(answer.IsSuccessStatusCode)
        Assert.DoesNotContain("#EXTM3U", Await answer.Content.ReadAsStringAsync())
    End Function
End Class

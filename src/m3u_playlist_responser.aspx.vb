' Builds an M3U playlist from the files in a folder chosen by the query string and sends it as a
' download. Page_LoadComplete reads listing, mediaTitle and sd, then uses IsUnderBase to check
' that the folder stays under the configured tvpath root. For each file it appends an #EXTINF line
' and a URL line to m3u_content, numbering entries with scanCount. Finally it encodes the text and
' writes it as an attachment.
Partial Class tv_l_m3u_playlist_responser
    Inherits System.Web.UI.Page

    Dim quStr As String
    Dim phyPath As String
    Dim entryTitle As String
    Dim mediaFileName As String
    Dim regx As String
    Dim m3u_content As String = "#EXTM3U"

    Public scanCount As Integer = 0

    Dim mediaTitle As String
    Dim sd As String

    ''' <summary>
    ''' Read from the current request when the page object is constructed, so the links point back
    ''' at the host the client used.
    ''' </summary>
    Private host As String = System.Web.HttpContext.Current.Request.Url.Host

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        If Not Request.QueryString("listing") Is Nothing Then
            quStr = System.Web.HttpUtility.UrlDecode(Request.QueryString("listing"))

            mediaTitle = System.Web.HttpUtility.UrlDecode(Request.QueryString("mediaTitle"))
            sd = System.Web.HttpUtility.UrlDecode(Request.QueryString("sd"))
            phyPath = System.Configuration.ConfigurationManager.AppSettings("tvpath").ToString()

            ' Stops listing values that resolve outside the root, such as ones that climb out with
            ' "..".
            If Not IsUnderBase(phyPath, phyPath & quStr) Then
                Throw New System.Web.HttpException(400, "Bad Request")
            End If


            For Each strFile As String In My.Computer.FileSystem.GetFiles(phyPath & quStr, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                Try
                    entryTitle = My.Computer.FileSystem.GetName(strFile)
                    mediaFileName = entryTitle
                    If mediaFileName.EndsWith(".m3u") Then
                        Continue For
                    End If
                    ' Only the first episode tag is taken, so "Show.EP12.mp4" gives "EP12".
                    regx = System.Text.RegularExpressions.Regex.Match(entryTitle, "EP[0-9]+|E[0-9]+|第[0-9]+集|C[0-9]+").Value
                    If Not regx = "" Then
                        ' Normalises the tag to the 第N集 form: "EP12" becomes "第12" and then
                        ' "第12集", and "C3" becomes "第3集". Tags already written as 第N集 are kept
                        ' unchanged.
                        If Not regx.Contains("第") And Not regx.Contains("集") Then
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
                        entryTitle = regx
                    End If
                    '#EXTINF:1234,第一集 允许下载
                    '第二行链接
                    m3u_content = m3u_content & vbCrLf & "#EXTINF:" & scanCount & "," & mediaTitle & " " & sd & " - " & entryTitle
                    ' Backslashes in the folder path are turned into forward slashes so the path
                    ' forms a valid URL under /access_res_tv/.
                    m3u_content = m3u_content & vbCrLf & "http://" & host & "/access_res_tv/" & quStr.Replace("\", "/") & "/" & mediaFileName

                    ' Incremented only after both lines are appended, and its value fills the
                    ' EXTINF duration field.
                    scanCount = scanCount + 1
                Catch ex As Exception
                End Try
            Next
        End If

        Dim filename As String = mediaTitle & sd & ".m3u"
        Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(m3u_content)

        Response.ContentType = "application/octet-stream"

        ' The filename is URL-encoded as UTF-8 so that non-ASCII titles survive in the header.
        Response.AddHeader("Content-Disposition", "attachment;  filename=" & System.Web.HttpUtility.UrlEncode(filename, System.Text.Encoding.UTF8))

        Response.BinaryWrite(bytes)
        Response.Flush()
        Response.End()
    End Sub

    Private Shared Function IsUnderBase(ByVal basePath As String, ByVal target As String) As Boolean
        Dim sep As Char = System.IO.Path.DirectorySeparatorChar
        Dim root As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(basePath), ".", basePath)).TrimEnd(sep, System.IO.Path.AltDirectorySeparatorChar)
        Dim full As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(target), ".", target)).TrimEnd(sep, System.IO.Path.AltDirectorySeparatorChar)
        ' Appending the separator stops a sibling such as "tv2" from matching a root "tv". Empty
        ' inputs resolve to the current directory.
        Return String.Equals(full, root, StringComparison.OrdinalIgnoreCase) OrElse full.StartsWith(root & sep, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

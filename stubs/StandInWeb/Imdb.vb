' Stand-in for www.imdb.com and its poster host ia.media-imdb.com (IMDB, DownloadExtraDetails): the
' title search, each film's title page and the poster image. A film whose castrows is "open" gets cast
' rows without their optional </tr>.
Module Imdb
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host = "ia.media-imdb.com" Then
            Dim poster As XElement = ask.Listings.<film>.FirstOrDefault(Function(f) If(f.@posters, "").Contains("imdb") AndAlso ask.Path = "/images/M/MV5B" & f.@imdb & "@@.jpg")
            Return If(poster Is Nothing, Nothing, WebAnswer.Jpeg())
        End If
        If ask.Host <> "www.imdb.com" Then Return Nothing
        If ask.IsAt("www.imdb.com", "/find") Then
            ' The query is "tt=on;nm=on;mx=20;q=<title>" followed by the "&N=N" pair.
            Dim q As String = ask.RawQuery.Split(";"c, "&"c).Where(Function(p) p.StartsWith("q=")).Select(Function(p) Web.HttpUtility.UrlDecode(p.Substring(2))).FirstOrDefault()
            Dim rows As New StringBuilder()
            For Each f In ask.Listings.<film>.Where(Function(x) q <> "" AndAlso x.@imdb IsNot Nothing AndAlso x.@title.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0)
                rows.Append("<tr><td><a href=""/title/" & f.@imdb & "/"">" & f.@title & "</a> (" & f.@year & ")</td></tr>" & vbLf)
            Next
            Return WebAnswer.Html("<html><head><title>IMDb Search</title></head><body><h1>IMDb Search</h1>" & vbLf &
                                  If(rows.Length = 0, "<p>No Matches.</p>", "<p><b>Popular Titles</b><table>" & vbLf & rows.ToString() & "</table></p>") & "</body></html>")
        End If
        Dim film As XElement = ask.Listings.<film>.FirstOrDefault(Function(f) ask.Path.TrimEnd("/"c) = "/title/" & f.@imdb)
        If film Is Nothing Then Return Nothing
        Dim page As New StringBuilder("<html><head><title>" & film.@title & " (" & film.@year & ")</title></head><body>" & vbLf)
        page.Append(If(If(film.@posters, "").Contains("imdb"), "<img src=""http://ia.media-imdb.com/images/M/MV5B" & film.@imdb & "@@._V1._SX94_SY140_.jpg"">",
                                                       "<img src=""http://i.media-imdb.com/images/intl/en/title_noposter.gif"">") & vbLf)
        ' Every director here links to /name/nm1/, and further down every actor links to
        ' /name/nm2/, whereas IMDb gives each person a name page under their own nm id.
        page.Append("<div class=""info""><h5>Director:</h5><a href=""/name/nm1/"">" & film.@director & "</a><br/></div>" & vbLf)
        Dim genres = film.@genre.Split({", "}, StringSplitOptions.None).Select(Function(g) "<a href=""/Sections/Genres/" & g & "/"">" & g & "</a>")
        page.Append("<div class=""info""><h5>Genre:</h5>" & String.Join(" / ", genres) & " <a href=""/keywords"">more</a></div>" & vbLf)
        page.Append("<div class=""info""><h5>Plot:</h5>" & film.Value & " | <a href=""/plotsummary"">full summary</a></div>" & vbLf)
        page.Append("<div class=""info""><h5>User Rating:</h5> <b>" & film.@userrating & "/10</b></div>" & vbLf)
        page.Append("<div>(Cast overview, first billed only)</div><table>" & vbLf)
        For Each actor In film.@actors.Split({", "}, StringSplitOptions.None)
            page.Append("<tr><td><a href=""/name/nm2/"">" & actor & "</a></td><td> ... </td><td></td>" & If(film.@castrows = "open", "", "</tr>") & vbLf)
        Next
        page.Append("</table><a href=""fullcredits"">more</a></form></div>" & vbLf)
        page.Append("<div class=""info""><h5>Runtime:</h5>" & film.@runtime & " min</div>" & vbLf)
        page.Append("<div class=""info""><h5><a href=""/mpaa"">MPAA</a>:</h5>Rated " & film.@rating & " for some scenes.</div>" & vbLf)
        Return WebAnswer.Html(page.ToString() & "</body></html>")
    End Function
End Module

' Stand-in for Yahoo! Singapore Movies (sg.movies.yahoo.com): every cinema's films and showtimes
' for today (/Showtimes/cinemas), tomorrow (-tomorrow) and the day after (-day-after-tomorrow);
' the site knows no location. Also the film pages (the layout of YahooAU.FilmPage) and the posters
' they link (movies.yahoo.com.sg) (YahooSingaporeTheaterList, YahooSingapore).
Module YahooSG
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host = "movies.yahoo.com.sg" AndAlso ask.Path.EndsWith(".jpg") Then Return WebAnswer.Jpeg()
        If ask.Host <> "sg.movies.yahoo.com" Then Return Nothing
        Dim country As XElement = ask.Country("Singapore")
        If ask.Path.StartsWith("/movie/") AndAlso ask.Path.EndsWith("/info") Then
            Return YahooAU.FilmPage(ask, country, ask.Path.Split("/"c)(2), "http://movies.yahoo.com.sg/img/")
        End If
        Dim day As Integer = Array.IndexOf({"/Showtimes/cinemas", "/Showtimes/cinemas-tomorrow", "/Showtimes/cinemas-day-after-tomorrow"}, ask.Path)
        If day < 0 Then Return Nothing
        Dim theaters As List(Of XElement) = country...<theater>.ToList()
        Dim page As New StringBuilder("<html><body><form><b>Date:</b> " & WebAsk.Day(day).ToString("ddd d MMM") & "</form>" & vbLf & "<p>")
        page.Append(String.Join(" | ", theaters.Select(Function(t, i) "<a href=""#c" & i & """>" & t.@name & "</a>")) & "</p>" & vbLf)
        For i As Integer = 0 To theaters.Count - 1
            page.Append("<a name=""c" & i & """></a>" & vbLf & "<table class=""cinema""><tr><td><h1 class=""c"">" & theaters(i).@name & "</h1></td><td>" & theaters(i).@address & "</td><td>" & theaters(i).@phone & "</td><td>Map</td></tr>" & vbLf)
            For Each s In theaters(i).<show>.Where(Function(x) CInt(x.@day) = day)
                Dim f As XElement = ask.Film(s.@film)
                Dim n As Integer = YahooAU.Number(ask, f)
                page.Append("<tr><td class=""film""><a href=movie/" & n & "/info""#top""><img src=""/img/" & n & ".gif""></a><a class=""mv_st_h3"" href=""/movie/" & n & "/"">" & f.@title & "</a><br>Showtimes: " & s.@times & "</td></tr>" & vbLf)
            Next
            page.Append("</table>" & vbLf)
        Next
        ' Each cinema's block ends at the next anchor, so the last one is followed by one too.
        Return WebAnswer.Html(page.ToString() & "<a name=""bottom""></a></body></html>")
    End Function
End Module

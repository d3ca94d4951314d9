' Stand-in for Yahoo!7 Movies Australia (au.movies.yahoo.com): a location's cinemas with their
' films, rating, runtime and screening times for one date, the film pages, and the posters they
' link (movies.yahoo.com.au) (YahooAustraliaTheaterList, YahooAustralia). The film page layout is
' shared with Yahoo! Singapore (YahooSG). A country's <details film=".." distributor=".."
' critics="n" users="n"/> give the distributor and the star grades.
Module YahooAU
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host = "movies.yahoo.com.au" AndAlso ask.Path.EndsWith(".jpg") Then Return WebAnswer.Jpeg()
        If ask.Host <> "au.movies.yahoo.com" Then Return Nothing
        Dim country As XElement = ask.Country("Australia")
        If ask.Path.StartsWith("/movie/") AndAlso ask.Path.EndsWith("/details") Then
            Return FilmPage(ask, country, ask.Path.Split("/"c)(2), "http://movies.yahoo.com.au/img/")
        End If
        If ask.Path <> "/Screening+Times/cinemas/" Then Return Nothing
        Dim day As Integer = (Date.ParseExact(ask.Query("d"), "yyyy-MM-dd", Nothing) - Date.Today).Days
        Dim theaters = (From c In country.<city> Where String.Equals(c.@name, ask.Query("s"), StringComparison.OrdinalIgnoreCase) From t In c.<theater> Select t).ToList()
        Dim page As New StringBuilder("<html><body><p><a href=""/Screening+Times/cinemas/"">Change Location</a></p>" & vbLf & "<div class=""cinemas"">")
        page.Append(String.Join(" | ", theaters.Select(Function(t, i) "<a href=""#c" & i & """ onClick=""go(" & i & ")"">" & t.@name & "</a>")) & "</div>" & vbLf)
        For i As Integer = 0 To theaters.Count - 1
            ' The name is followed by a space and the suburb, which tells the block from the list link.
            page.Append("<table class=""cinema""><tr><td class=""name""><a name=""c" & i & """>" & theaters(i).@name & " (" & theaters(i).@suburb & ")</a></td><td>" & theaters(i).@address & "</td></tr>" & vbLf)
            For Each s In theaters(i).<show>.Where(Function(x) CInt(x.@day) = day)
                Dim f As XElement = ask.Film(s.@film)
                page.Append("<tr><td class=""film""><a class=""title"" href=""http://au.movies.yahoo.com/movie/" & Number(ask, f) & "/details"">" & f.@title & "</a><div><small>" & f.@rating & " - " & f.@runtime & " mins</small></div>Screening Times: " & s.@times & "</td></tr>" & vbLf)
            Next
            page.Append("</table>" & vbLf)
        Next
        Return WebAnswer.Html(page.ToString() & "</body></html>")
    End Function

    ''' <summary>A film's number in the sites' links: its place in listings.xml, from 1.</summary>
    Friend Function Number(ask As WebAsk, film As XElement) As Integer
        Return ask.Listings.<film>.ToList().IndexOf(film) + 1
    End Function

    ''' <summary>The Yahoo film page of the film with this number, with the country's details.</summary>
    Friend Function FilmPage(ask As WebAsk, country As XElement, number As String, posters As String) As WebAnswer
        Dim f As XElement = ask.Listings.<film>.ElementAtOrDefault(CInt(Val(number)) - 1)
        If f Is Nothing Then Return Nothing
        Dim d As XElement = country.<details>.FirstOrDefault(Function(x) x.@film = f.@id)
        Dim page As New StringBuilder("<html><body><img src=""" & posters & f.@id & ".jpg"">" & vbLf & "<table>")
        page.Append("<tr><td><b>Release Date:</b></td><td>" & f.@year & "</td></tr><tr><td><b>Details:</b></td><td>" & f.@runtime & " mins, " & f.@rating & ", " & f.@genre & "</td></tr>" & vbLf)
        page.Append("<tr><td><b>Starring:</b></td><td>" & f.@actors & "&nbsp;[full cast]</td></tr><tr><td><b>Directed by:</b></td><td>" & f.@director & "</td></tr>" & vbLf)
        If d IsNot Nothing Then
            page.Append("<tr><td><b>Local Distributors:</b></td><td>" & d.@distributor & "</td></tr></table>" & vbLf)
            page.Append("<table><tr><td><b>FILMINK</b></td><td>" & Stars(d.@critics) & "</td></tr></table>" & vbLf)
            page.Append("<table><tr><td>User Reviews</td><td>" & Stars(d.@users) & "</td></tr></table>" & vbLf)
        Else
            page.Append("</table>" & vbLf)
        End If
        Return WebAnswer.Html(page.ToString() & "</body></html>")
    End Function

    Private Function Stars(grade As String) As String
        Return String.Concat(Enumerable.Range(1, 5).Select(Function(n) If(n <= CInt(grade), "<img src=""s_on.gif"">", "<img src=""s_off.gif"">")))
    End Function
End Module

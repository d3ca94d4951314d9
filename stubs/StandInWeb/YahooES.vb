' Stand-in for Yahoo! España Cine (es.movies.yahoo.com): a postal code's cinema list (sp=sel), a
' cinema's films and times for one date (sp=mov), the film pages, and the posters they link
' (eur.i1.yimg.com) (YahooSpainTheaterList, YahooSpain). A showing with link="no" names its film
' without a link; a country's <details film=".." distributor=".." critics="n" poster=".."/> give the
' distributor, the critics' stars and a poster address on another host.
Module YahooES
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host = "eur.i1.yimg.com" AndAlso ask.Path.EndsWith(".jpg") Then Return WebAnswer.Jpeg()
        If ask.Host <> "es.movies.yahoo.com" Then Return Nothing
        Dim country As XElement = ask.Country("Spain")
        If ask.Path.StartsWith("/peliculas/") AndAlso ask.Path.EndsWith("/info.html") Then Return FilmPage(ask, country, ask.Path.Split("/"c)(2))
        If ask.Path <> "/cinemas/index.html" Then Return Nothing
        Dim zip As String = ask.Query("zip")
        Dim theaters = (From c In country.<city> Where c.@name = zip From t In c.<theater> Select t).ToList()
        If ask.Query("sp") = "sel" Then
            Return WebAnswer.Html("<html><body><form><select name=""cid""><option value="""">Todos los cines</option>" &
                                  String.Concat(theaters.Select(Function(t) "<option value=""" & t.@id & """>" & t.@name & "</option>")) & "</select></form></body></html>")
        End If
        Dim theater As XElement = theaters.FirstOrDefault(Function(t) t.@id = ask.Query("cid"))
        If ask.Query("sp") <> "mov" OrElse theater Is Nothing Then Return Nothing
        Dim day As Integer = (Date.ParseExact(ask.Query("dt"), "yyyy-MM-dd", Nothing) - Date.Today).Days
        ' Exactly two "en <strong>" headings: the postal code, then the cinema.
        Dim page As New StringBuilder("<html><body><h1>Cines en <strong>" & zip & "</strong></h1>" & vbLf & "<h2>Cartelera en <strong>" & theater.@name & "</strong></h2>" & vbLf)
        For Each s In theater.<show>.Where(Function(x) CInt(x.@day) = day)
            Dim f As XElement = ask.Film(s.@film)
            Dim title As String = If(s.@link = "no", "<b>" & f.@title & "</b>", "<a href=""/peliculas/" & YahooAU.Number(ask, f) & "/info.html"">" & f.@title & "</a>")
            ' Two rows per film; the times table has cells but no row.
            page.Append("<table class=""peli""><tr><td class=""cintbl"">" & title & "<p>" & f.@genre & "</p></td></tr>" & vbLf & "<tr><td><table class=""hor"">" &
                        String.Concat(s.@times.Split(" "c).Select(Function(x) "<td>" & x & "</td>")) & "</table></td></tr></table>" & vbLf)
        Next
        Return WebAnswer.Html(page.ToString() & "</body></html>")
    End Function

    Private Function FilmPage(ask As WebAsk, country As XElement, number As String) As WebAnswer
        Dim f As XElement = ask.Listings.<film>.ElementAtOrDefault(CInt(Val(number)) - 1)
        If f Is Nothing Then Return Nothing
        Dim d As XElement = If(country.<details>.FirstOrDefault(Function(x) x.@film = f.@id), <details/>)
        Dim page As New StringBuilder("<html><body><dl><dt class='flnone'>" & f.@title & "</dt></dl>" & vbLf)
        page.Append("<img src=""" & If(d.@poster, "http://eur.i1.yimg.com/eur.yimg.com/es/" & f.@id & ".jpg") & """ alt=""" & f.@title & " cartel"">" & vbLf)
        page.Append("<p><em>Los críticos dicen:</em> " & If(d.@critics Is Nothing, "-", "<img class=""" & d.@critics & "stars"" src=""/i/s.gif"">") & "</p>" & vbLf)
        page.Append("<dl><dt>Estreno</dt><dd>" & f.@year & "</dd><dt>Distribuidora</dt><dd><a href=""/d/1"">" & d.@distributor & "</a></dd><dt>Duración</dt><dd>" & f.@runtime & " min.</dd>")
        page.Append("<dt>Reparto</dt><dd><a href=""/a/1"">" & f.@actors & "</a></dd><dt>Director</dt><dd>" & f.@director & "</dd></dl>" & vbLf)
        Return WebAnswer.Html(page.ToString() & "<div class=""sin""><h3>Sinopsis</h3><p>" & f.Value & "</p></div></body></html>")
    End Function
End Module

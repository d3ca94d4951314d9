' Stand-in for www.allocine.fr (France): the theater search in result pages, each theater's weekly
' page and each film's page (AlloCineFRTheaterList, AlloCineFR), with the poster images
' (images.allocine.fr) and the trailer movies (hd.fr.mediaplayer.allocine.fr).
Module AlloCine
    ' Theaters per search result page.
    Private Const PAGE_SIZE As Integer = 2

    Public Function Answer(ask As WebAsk) As WebAnswer
        If Not ask.Host.EndsWith("allocine.fr") Then Return Nothing
        Dim country As XElement = ask.Country("France")
        If ask.IsAt("www.allocine.fr", "/recherche/default.html") AndAlso ask.Query("motcle") IsNot Nothing Then Return Search(country, ask.Query("motcle"), CInt(ask.Query("page")))
        Dim code As String = ask.Path.Split("="c).Last().Replace(".html", "")
        If ask.Host = "www.allocine.fr" AndAlso ask.Path.StartsWith("/seance/salle_gen_csalle=") Then
            Dim theater As XElement = country...<theater>.FirstOrDefault(Function(t) t.@id = code)
            Return If(theater Is Nothing, Nothing, TheaterPage(theater))
        End If
        Dim film As XElement = country.<film>.FirstOrDefault(Function(f) ask.Path.Contains("/" & f.@code & "/") OrElse code = f.@code)
        If film Is Nothing Then Return Nothing
        If ask.Host = "www.allocine.fr" AndAlso ask.Path.StartsWith("/film/fichefilm_gen_cfilm=") Then Return FilmPage(ask, film)
        If ask.IsAt("images.allocine.fr", "/medias/nmedia/18/" & film.@code & "/affiche.jpg") Then Return WebAnswer.Jpeg()
        If ask.IsAt("hd.fr.mediaplayer.allocine.fr", "/nmedia/18/" & film.@code & "/ba_hd.flv") AndAlso film.@trailer IsNot Nothing Then Return WebAnswer.Movie(film.@code)
        Return Nothing
    End Function

    ''' <summary>One page of theaters whose name, address or town holds the searched word; rows read "Name - address, Town".</summary>
    Private Function Search(country As XElement, word As String, page As Integer) As WebAnswer
        Dim found = country...<theater>.Where(Function(t) (t.@name & " " & t.@address & " " & t.Parent.@name).IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        Dim html As New StringBuilder("<html><body><div class=""titre"">Cinémas <h4>" & found.Count & " résultats</h4></div><table>" & vbLf)
        For Each t In found.Skip((page - 1) * PAGE_SIZE).Take(PAGE_SIZE)
            html.Append("<tr><td colspan=""2"" valign=""top""><a href=""/seance/salle_gen_csalle=" & t.@id & ".html"">" & t.@name & "</a> - " & t.@address & ", " & t.Parent.@name & "</td></tr><tr><td colspan=""2""><hr /></td></tr>" & vbLf)
        Next
        html.Append("</table><p>")
        For n As Integer = 1 To (found.Count + PAGE_SIZE - 1) \ PAGE_SIZE
            html.Append("<a href=""/recherche/default.html?motcle=" & Web.HttpUtility.UrlEncode(word) & "&rub=3&page=" & n & """>" & n & "</a> ")
        Next
        Return WebAnswer.Html(html.ToString() & "<img src=""fleche.gif"" class=""flechejauneinv""/></p>" & vbLf & "<h3><b>Rechercher :</b></h3><form></form></body></html>")
    End Function

    ''' <summary>The week's program: a menu of the films, then per film its times in one hidden div per weekday (Sunday = 1).</summary>
    Private Function TheaterPage(theater As XElement) As WebAnswer
        Dim french = Function(film As String) theater.Parent.Parent.<film>.First(Function(f) f.@ref = film)
        Dim week = theater.<show>.Where(Function(s) CInt(s.@day) >= 0 AndAlso CInt(s.@day) < 7).GroupBy(Function(s) s.@film).ToList()
        Dim html As New StringBuilder("<html><body><h1>" & theater.@name & "</h1>" & vbLf & "<table><tr><td width=""220"" valign=""top""><ul>")
        For Each group In week
            html.Append("<li><a href=""#" & french(group.Key).@code & """ class=""menu"">" & french(group.Key).@title & "</a></li>")
        Next
        html.Append("</ul></td></tr></table><script>var menu = 1;</script>" & vbLf)
        For Each group In week
            Dim code As String = french(group.Key).@code
            html.Append("<table><tr><td><table><tr><td><a href=""/film/fichefilm_gen_cfilm=" & code & ".html"">" & french(group.Key).@title & "</a> <a href=""/seance/film_gen_csalle=" & theater.@id & "&cfilm=" & code & ".html"">séances</a><div>" & vbLf)
            For Each s In group
                html.Append("<h5><div id=""f" & code & "_jour" & (CInt(WebAsk.Day(s.@day).DayOfWeek) + 1) & """  style=""display:none;padding:2px""><a href=""#"" onMouseOut=""endRollover();""><b>" & s.@times.Replace(" ", "&nbsp;|") & "</b></a></div></h5>" & vbLf)
            Next
            html.Append("</div></td></tr></table></td></tr><tr><td></td></tr></table>" & vbLf)
        Next
        Return WebAnswer.Html(html.ToString() & "</body></html>")
    End Function

    Private Function FilmPage(ask As WebAsk, site As XElement) As WebAnswer
        Dim film As XElement = ask.Film(site.@ref)
        Dim runtime As Integer = CInt(film.@runtime)
        Dim actors As String = String.Join(", ", film.@actors.Split({", "}, StringSplitOptions.None).Select(Function(a) "<a href=""/personne/"">" & a & "</a>"))
        Dim html As New StringBuilder("<html><body><h1>" & site.@title & "</h1><table><tr>" & vbLf)
        html.Append("<td valign=""top"" width=""120""><img src=""http://images.allocine.fr/medias/nmedia/18/" & site.@code & "/affiche.jpg"" border=""0""></td><td>" & vbLf)
        html.Append("<div><h3 class=""SpProse"">Titre original : <i>" & film.@title & "</i></h3></div>" & vbLf)
        html.Append("<div><h3 class=""SpProse"">Réalisé par <a href=""/personne/"">" & film.@director & "</a></h3></div>" & vbLf)
        html.Append("<div><h3 class=""SpProse"">Avec " & actors & "&nbsp;&nbsp;<img src=""plus.gif""></h3></div>" & vbLf)
        html.Append("<div><h3 class=""SpProse"">Durée :&nbsp;" & runtime \ 60 & "h " & (runtime Mod 60).ToString("00") & "min.</h3></div><div><h3 class=""SpProse"">Genre :&nbsp;" & film.@genre & "</h3></div>" & vbLf)
        html.Append("<div><h3 class=""SpProse"">Distribué par <a href=""/societe/"">" & site.@distributor & "</a></h3></div></td></tr></table>" & vbLf)
        html.Append("<table><tr><td><h2>Synopsis</h2></td></tr><tr><td><div><h4>" & film.Value & "</h4></div></td></tr></table>" & vbLf)
        html.Append("<table><tr><td><h5><a href=""#"">Spectateurs</a></h5></td><td><img class=""etoile_" & site.@grade & """ src=""etoile.gif""></td></tr></table>" & vbLf)
        If site.@trailer IsNot Nothing Then
            html.Append("<!-- debut bloc 0 --><a href=""/video/""><img src=""http://img5.allocine.fr/acmedia/medias/nmedia/18/" & site.@code & "/ba.jpg"" alt="""">Bande-annonce (" & site.@trailer & ")</a><!-- fin bloc 0 -->" & vbLf)
        End If
        Return WebAnswer.Html(html.ToString() & "</body></html>")
    End Function
End Module

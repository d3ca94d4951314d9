' Stand-in for www.mymovies.it (Italy): each city's page of theaters, each theater's page of
' today's films and times, and each film's review page (MyMoviesItalyTheaterList, MyMoviesItaly),
' with the poster images and the trailer movies (trailer.mymovies.it).
Module MyMovies
    Private Const CELL As String = "<td style=""width:250px; text-align:left; font-size:90%;"">"

    Public Function Answer(ask As WebAsk) As WebAnswer
        If Not ask.Host.EndsWith("mymovies.it") Then Return Nothing
        Dim country As XElement = ask.Country("Italy")
        Dim parts As String() = ask.Path.Trim("/"c).Split("/"c)
        If ask.Host = "www.mymovies.it" AndAlso parts(0) = "cinema" AndAlso parts.Length = 2 Then
            Dim city As XElement = country.<city>.FirstOrDefault(Function(c) c.@name.ToLower().Replace(" ", "").Replace("'", "") = parts(1))
            Return If(city Is Nothing, Nothing, CityPage(city))
        End If
        If ask.Host = "www.mymovies.it" AndAlso parts(0) = "cinema" AndAlso parts.Length = 3 Then
            Dim theater As XElement = country...<theater>.FirstOrDefault(Function(t) t.@id = parts(2))
            Return If(theater Is Nothing, Nothing, TheaterPage(ask, theater))
        End If
        If ask.IsAt("www.mymovies.it", "/dizionario/recensione.asp") Then
            Dim site As XElement = country.<film>.FirstOrDefault(Function(f) f.@review = ask.Query("id"))
            Return If(site Is Nothing, Nothing, ReviewPage(ask, site))
        End If
        If ask.Host = "www.mymovies.it" AndAlso parts(0) = "filmclub" AndAlso {"imm.jpg", "locandina.jpg"}.Contains(parts.Last()) AndAlso
           country.<film>.Any(Function(f) f.@review = parts(2)) Then Return WebAnswer.Jpeg()
        If ask.Host = "trailer.mymovies.it" AndAlso parts.Length = 3 AndAlso parts(2) = "trailer.flv" AndAlso
           country.<film>.Any(Function(f) f.@trailer = parts(1)) Then Return WebAnswer.Movie(parts(1))
        Return Nothing
    End Function

    ''' <summary>One cell per theater of the city, then a cell for the films shown in other cities.</summary>
    Private Function CityPage(city As XElement) As WebAnswer
        Dim path As String = "http://www.mymovies.it/cinema/" & city.@name.ToLower().Replace(" ", "").Replace("'", "") & "/"
        Dim html As New StringBuilder("<html><body><h1>Cinema a " & city.@name & "</h1><table>" & vbLf)
        For Each t In city.<theater>
            html.Append("<tr>" & CELL & "<a href=""" & path & t.@id & "/"">" & t.@name & "<font color=""#999999""> - " & t.@address & "</font></a></td></tr>" & vbLf)
        Next
        Dim others As Integer = city.Parent...<show>.Where(Function(s) s.Parent.Parent IsNot city).Select(Function(s) s.@film).Distinct().Count()
        If others > 0 Then html.Append("<tr>" & CELL & "<a href=""" & path & "altri/"">" & others & " film in altri cinema</a></td></tr>" & vbLf)
        Return WebAnswer.Html(html.ToString() & "</table></body></html>")
    End Function

    ''' <summary>Today's films: per film its title, one row per showing (times, then the hall) and the review link.</summary>
    Private Function TheaterPage(ask As WebAsk, theater As XElement) As WebAnswer
        Dim html As New StringBuilder("<html><body><h1>" & theater.@name & "</h1>" & vbLf)
        For Each group In theater.<show>.Where(Function(s) CInt(s.@day) = 0).GroupBy(Function(s) s.@film)
            Dim film As XElement = ask.Film(group.Key), site As XElement = theater.Parent.Parent.<film>.First(Function(f) f.@ref = group.Key)
            html.Append("<table><tr><td><h2><a href=""http://www.mymovies.it/film/" & film.@year & "/" & film.@id & "/"">" & site.@title & "</a></h2></td></tr>" & vbLf)
            html.Append("<tr><td colspan=""3""><div style=""height:3px;""></div></td></tr>" & vbLf)
            For Each s In group
                html.Append("<tr>" & CELL & s.@times & "</td>" & CELL & "<span class=""sala"">" & s.@info & "</span></td></tr>" & vbLf)
            Next
            html.Append("<tr><td><a href=""http://www.mymovies.it/dizionario/recensione.asp?id=" & site.@review & """>recensione</a></td></tr></table>" & vbLf)
            html.Append("<div class=""linkgrigio"" style=""height:17px; letter-spacing:1px;"">altri cinema</div>" & vbLf)
        Next
        Return WebAnswer.Html(html.ToString() & "</body></html>")
    End Function

    Private Function ReviewPage(ask As WebAsk, site As XElement) As WebAnswer
        Dim film As XElement = ask.Film(site.@ref)
        Dim actors As String = String.Join(", ", film.@actors.Split({", "}, StringSplitOptions.None).Select(Function(a) "<a href=""#"">" & a & "</a>"))
        Dim html As New StringBuilder("<html><body><h1>" & site.@title & "</h1>" & vbLf)
        html.Append("<a title=""Locandina " & site.@title & """ href=""#""><img border=""0"" src=""http://www.mymovies.it/filmclub/" & film.@year & "/" & site.@review & "/imm.jpg"" /></a>" & vbLf)
        html.Append("<div style=""margin:0px"" class=""linkblu"">Un film di <a href=""#"">" & film.@director & "</a>. Con " & actors & " <a href=""#"">continua&raquo;</a><br />")
        html.Append("Titolo originale <em>" & film.@title & "</em>. " & film.@genre & ", durata " & film.@runtime & " min. - " & film.@year & ". - " & site.@distributor & " <strong>data uscita</strong> " & site.@release & "</div>" & vbLf)
        html.Append("<div style=""margin:0px 3px 0px 5px; text-align:right;"">scheda</div>" & vbLf)
        html.Append("<i>mymonetro</i> " & site.@grade & " stelle" & vbLf)
        html.Append("<p style=""text-align:justify;"">" & film.Value & "</p>" & vbLf)
        If site.@trailer IsNot Nothing Then
            html.Append("<script type=""text/javascript"" src=""http://www.mymovies.it/v7/ajax/videotrailer_centrale.asp?codicefilm=" & site.@trailer & "&amp;t=x""></script>" & vbLf)
        End If
        Return WebAnswer.Html(html.ToString() & "</body></html>")
    End Function
End Module

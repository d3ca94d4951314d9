' Stand-in for program.filmweb.no and www.filmweb.no (Norway): the one program page that holds
' every theater in its script and every day's showings in a table under the day's heading, and a
' film's page with its poster (FilmwebNorwayTheaterList, FilmwebNorway; the film pages are asked
' for through MSXML2.ServerXMLHTTP).
Module Filmweb
    Private ReadOnly WeekDays As String() = {"Søndag", "Mandag", "Tirsdag", "Onsdag", "Torsdag", "Fredag", "Lørdag"}

    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> "program.filmweb.no" AndAlso ask.Host <> "www.filmweb.no" Then Return Nothing
        If ask.IsAt("program.filmweb.no", "/kinoprogram/kinoprogram.aspx") Then
            Dim theaters As XElement() = ask.Country("Norway")...<theater>.ToArray()
            Dim html As New StringBuilder("<html><body><script>" & vbLf & "function AddTheatersToArray()" & vbLf & "{" & vbLf)
            For i As Integer = 0 To theaters.Length - 1
                html.Append("theaterNames[" & i & "] = """ & Name(theaters(i)) & """;" & vbLf & "theaterUniqueIds[" & i & "] = """ & theaters(i).@id & "*1"";" & vbLf)
            Next
            html.Append("}" & vbLf & "</script>" & vbLf)
            For Each g In theaters.<show>.GroupBy(Function(s) CInt(s.@day)).OrderBy(Function(x) x.Key)
                html.Append("<h2>" & WeekDays(WebAsk.Day(g.Key).DayOfWeek) & " " & WebAsk.Day(g.Key).ToString("dd.MM.yyyy") & "</h2>" & vbLf &
                            "<table class=""program""><tr><th>FILMTITTEL</th><th>KINO</th><th>TIDER</th></tr>" & vbLf)
                For Each s In g
                    Dim f As XElement = ask.Film(s.@film)
                    html.Append("<tr><td><a href='javascript:InfoLinkWithMovieTitle(""" & f.@title & """,""http://www.filmweb.no/film/article" & Number(f) & ".ece"")'>" & f.@title & "</a></td><td>" & Name(s.Parent) & "</td><td>" &
                                String.Join(" ", s.@times.Split(" "c).Select(Function(t) "<a href='javascript:BuyLinkWithTime(""" & t & """,""1"")'>" & t & "</a>")) & "</td></tr>" & vbLf)
                Next
                html.Append("</table>" & vbLf)
            Next
            Return WebAnswer.Html(html.ToString() & "</body></html>")
        End If
        For Each f In ask.Listings.<film>
            If ask.Path = "/multimedia/" & Number(f) & ".jpg" Then Return WebAnswer.Jpeg()
            If ask.Path <> "/film/article" & Number(f) & ".ece" Then Continue For
            Return WebAnswer.Html("<html><body><h1>" & f.@title & "</h1>" & vbLf &
                                  "<div class=""filmplakat""><img src=""http://www.filmweb.no/multimedia/" & Number(f) & ".jpg"" /></div>" & vbLf &
                                  "<p><b>Regi:</b> " & f.@director & "<br /><b>Genre:</b> " & f.@genre & "<br /><b>Skuespillere:</b> " & f.@actors & "<br />" & vbLf &
                                  "<b>Lengde:</b> " & CInt(f.@runtime) \ 60 & " t " & CInt(f.@runtime) Mod 60 & " min<br /><b>Sensur:</b> " & f.@rating & "<br /></p>" & vbLf & "</body></html>")
        Next
        Return Nothing
    End Function

    ''' <summary>The theater's name as the site writes it: "Colosseum 1, Oslo".</summary>
    Private Function Name(theater As XElement) As String
        Return theater.@name & ", " & theater.Parent.@name
    End Function

    Private Function Number(film As XElement) As Integer
        Return film.ElementsBeforeSelf("film").Count() + 1001
    End Function
End Module

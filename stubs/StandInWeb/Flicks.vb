' Stand-in for www.flicks.co.nz (New Zealand): the home page's theater drawers per city, a
' theater's page with a table per weekday ("today" for today), a theater's sessions page for the
' showings whose times cell only links there, and a film's page (its origin in place of a missing
' rating) with its trailer file (FlicksNZTheaterList, FlicksNZ).
Module Flicks
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> "www.flicks.co.nz" Then Return Nothing
        Dim country As XElement = ask.Country("New Zealand")
        If ask.IsAt("www.flicks.co.nz", "/") Then
            Return Page(String.Concat(country.<city>.Select(Function(c) "<a class=""drawer-handle "">" & c.@name & "</a><div class=""drawer""><ul>" & vbLf &
                        String.Concat(c.<theater>.Select(Function(t) "<li><a href=""/cinema/" & t.@id & "/"">" & t.@name & "</a></li>")) & vbLf & "</ul></div>" & vbLf)))
        End If
        Dim theater As XElement = country...<theater>.FirstOrDefault(Function(t) ask.Path = "/cinema/" & t.@id & "/")
        If theater IsNot Nothing Then
            Dim html As New StringBuilder("<h1>" & theater.@name & "</h1>" & vbLf)
            For d As Integer = 0 To 6
                html.Append("<div id=""" & If(d = 0, "today", WebAsk.Day(d).DayOfWeek.ToString()) & """><table>" & vbLf)
                For Each s In theater.<show>.Where(Function(x) CInt(x.@day) = d)
                    Dim f As XElement = ask.Film(s.@film)
                    html.Append("<tr><td class=""title""><a href=""/movie/" & f.@id & "/"">" & f.@title & "</a></td><td class=""movie-session-times"">" &
                                If(s.@linked = "true", "<a href=""/cinema/" & theater.@id & "/sessions/"">Playing today, click for times</a>", s.@times.Replace(" ", ", ")) & "</td></tr>" & vbLf)
                Next
                html.Append("</table></div>" & vbLf)
            Next
            Return Page(html.ToString())
        End If
        theater = country...<theater>.FirstOrDefault(Function(t) ask.Path = "/cinema/" & t.@id & "/sessions/")
        If theater IsNot Nothing Then
            Dim html As New StringBuilder("<h1>" & theater.@name & "</h1>" & vbLf)
            For Each g In theater.<show>.Where(Function(x) x.@linked = "true").GroupBy(Function(x) x.@film)
                Dim f As XElement = ask.Film(g.Key)
                html.Append("<table class=""sessions""><tr><td><a href=""/movie/" & f.@id & "/"">" & f.@title & "</a>" & vbLf & "<table>" & vbLf)
                For Each s In g
                    html.Append("<tr><td class=""SessionDay"">" & WebAsk.Day(s.@day).DayOfWeek.ToString().Substring(0, 3) & " " & WebAsk.Day(s.@day).Day & "</td><td><table><tr>" &
                                String.Join(" ", s.@times.Split(" "c).Select(Function(t) "<td>" & t & "</td>")) & "</tr></table></td></tr>" & vbLf)
                Next
                html.Append("</table>" & vbLf & Space(16) & "</td>" & vbLf & Space(14) & "</tr>" & vbLf & Space(12) & "</table>" & vbLf)
            Next
            Return Page(html.ToString())
        End If
        For Each f In ask.Listings.<film>
            If ask.Path = "/trailers/" & f.@id & ".flv" Then Return WebAnswer.Movie(f.@title)
            If ask.Path <> "/movie/" & f.@id & "/" Then Continue For
            Dim review As XElement = country.<review>.FirstOrDefault(Function(r) r.@film = f.@id)
            Return Page("<h1>" & f.@title & "</h1>" & vbLf &
                        If(review Is Nothing, "", "<span class=""rating""><a href=""#reviews"">The People's Reviews</a> " & review.@stars & " stars</span>" & vbLf) &
                        "<div class=""left""><p>" & f.Value & " [source: Flicks]</p></div>" & vbLf &
                        "<p><strong>Directed by</strong> <a>" & f.@director & "</a></p>" & vbLf &
                        "<p><strong>Starring</strong> " & f.@actors & "</p>" & vbLf &
                        "<p class=""details"">" & f.@genre & " | " & CInt(f.@runtime) \ 60 & "h " & CInt(f.@runtime) Mod 60 & "m | " & If(f.@rating, "Origin: " & f.@origin) & " | " & f.@year & "</p>" & vbLf &
                        "<script>so[""Trailer""] = {file:""http://www.flicks.co.nz/trailers/" & f.@id & ".flv""}</script>")
        Next
        Return Nothing
    End Function

    Private Function Page(body As String) As WebAnswer
        Return WebAnswer.Html("<html><body>" & vbLf & body & "</body></html>")
    End Function
End Module

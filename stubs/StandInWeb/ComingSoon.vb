' Stand-in for www.comingsoon.it (Italian HD trailers): the trailer search and each video's page
' with its QuickTime links (CSTrailers), and the trailer movies (video.comingsoon.it).
Module ComingSoon
    Public Function Answer(ask As WebAsk) As WebAnswer
        If Not ask.Host.EndsWith("comingsoon.it") Then Return Nothing
        Dim films = ask.Country("Italy").<film>.Where(Function(f) f.@trailer IsNot Nothing)
        If ask.IsAt("www.comingsoon.it", "/trailer.asp") AndAlso ask.Query("Film") IsNot Nothing Then
            Return Search(films.Where(Function(f) f.@title.IndexOf(ask.Query("Film"), StringComparison.OrdinalIgnoreCase) >= 0).ToList())
        End If
        Dim parts As String() = ask.Path.Trim("/"c).Split("/"c)
        If ask.Host = "www.comingsoon.it" AndAlso parts.Length = 4 AndAlso parts(0) = "film" AndAlso parts(3) = "video" Then
            Dim film As XElement = films.FirstOrDefault(Function(f) f.@review = parts(2) AndAlso f.@hd IsNot Nothing)
            If film Is Nothing Then Return Nothing
            Return WebAnswer.Html("<html><body>" & String.Join(" ", film.@hd.Split(" "c).Select(Function(q) "<a href=""http://video.comingsoon.it/hd/" & film.@trailer & "_" & q & ".qtl"">" & q.ToLower() & "</a>")) & "</body></html>")
        End If
        If ask.Host = "video.comingsoon.it" AndAlso parts.Length = 2 AndAlso parts(0) = "hd" AndAlso
           films.Any(Function(f) f.@hd IsNot Nothing AndAlso f.@hd.Split(" "c).Any(Function(q) parts(1) = f.@trailer & "_" & q & ".mov")) Then Return WebAnswer.Movie(parts(1))
        Return Nothing
    End Function

    ''' <summary>
    ''' Per film found a trailer box and, with HD qualities, a "Trailer in HD" box; titles in sentence case, as the site writes them,
    ''' with a closing number 1 to 10 as a roman numeral ("Rocky 3" is "Rocky III").
    ''' </summary>
    Private Function Search(found As List(Of XElement)) As WebAnswer
        Dim html As New StringBuilder("<html><body><form></form>" & vbLf & "<!--DATA-->" & vbLf)
        Dim count As Integer = 0
        For Each f In found
            Dim title As String = f.@title
            Dim link As String = "/film/" & title.ToLower().Replace(" ", "-") & "/" & f.@review & "/video/?vid="
            title = title.Substring(0, 1) & title.Substring(1).ToLower()
            Dim number As Integer
            If Integer.TryParse(title.Substring(title.LastIndexOf(" "c) + 1), number) AndAlso number >= 1 AndAlso number <= 10 Then
                title = title.Substring(0, title.LastIndexOf(" "c) + 1) & Split("I II III IV V VI VII VIII IX X")(number - 1)
            End If
            html.Append("<div id=""BoxVideo""><a href=""" & link & "1""><img src=""t.jpg"" /></a><span class=""occhiellobox"">" & title & "</span><br />Trailer italiano</div>" & vbLf)
            count += 1
            If f.@hd IsNot Nothing Then
                html.Append("<div id=""BoxVideo""><a href=""" & link & "2""><img src=""t.jpg"" /></a><span class=""occhiellobox"">" & title & "</span><br />Trailer in HD</div>" & vbLf)
                count += 1
            End If
        Next
        Return WebAnswer.Html(html.ToString() & "<div id=""fine""></div>" & vbLf & "<table><tr><td align=""center"">trovati " & count & " video</td></tr></table></body></html>")
    End Function
End Module

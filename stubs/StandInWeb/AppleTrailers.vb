' Stand-in for Apple's trailer site: the quickfind search and the trailer pages on www.apple.com,
' and the movies on movies.apple.com (AppleTrailers). Films with an apple attribute are found; it
' lists the trailer sizes, e.g. "320 480 h720p" for film-tlr1_320.mov etc. With a reference
' attribute each size answers a small reference movie naming <reference>.mov in the same folder.
Module AppleTrailers
    Public Function Answer(ask As WebAsk) As WebAnswer
        Dim known = ask.Listings.<film>.Where(Function(f) f.@apple IsNot Nothing)
        If ask.Host = "movies.apple.com" Then
            Dim referring As XElement = known.FirstOrDefault(Function(f) f.@reference IsNot Nothing AndAlso f.@apple.Split(" "c).Any(Function(size) ask.Path = Movie(f, size)))
            If referring IsNot Nothing Then Return New WebAnswer With {.Body = Encoding.ASCII.GetBytes(referring.@reference & ".mov"), .ContentType = "video/quicktime"}
            If known.Any(Function(f) f.@reference IsNot Nothing AndAlso ask.Path = "/movies/standin/" & Key(f) & "/" & f.@reference & ".mov") Then Return WebAnswer.Movie(ask.Path.Substring(ask.Path.LastIndexOf("/"c) + 1))
            Return If(known.Any(Function(f) f.@apple.Split(" "c).Any(Function(size) ask.Path = Movie(f, size))), WebAnswer.Movie(ask.Path.Substring(ask.Path.LastIndexOf("/"c) + 1)), Nothing)
        End If
        If ask.IsAt("www.apple.com", "/trailers/home/scripts/quickfind.php") Then
            Dim records = From f In known Where f.@title.IndexOf(If(ask.Query("q"), "?"), StringComparison.OrdinalIgnoreCase) >= 0
                          Select "{""title"":""" & f.@title & """,""location"":""\/trailers\/standin\/" & Key(f) & "\/"",""trailers"":[{""type"":""Trailer""}]}"
            Return WebAnswer.Html("{""results"":[" & String.Join(",", records) & "]}")
        End If
        Dim film As XElement = known.FirstOrDefault(Function(f) ask.IsAt("www.apple.com", "/trailers/standin/" & Key(f) & "/"))
        If film Is Nothing Then Return Nothing
        Dim page As New StringBuilder("<html><head><title>" & film.@title & " - Movie Trailers</title></head><body><ul>" & vbLf)
        For Each size In film.@apple.Split(" "c)
            page.Append("<li><a href=""http://movies.apple.com" & Movie(film, size) & """>" & size & "</a></li>" & vbLf)
        Next
        Return WebAnswer.Html(page.ToString() & "</ul></body></html>")
    End Function

    Private Function Key(film As XElement) As String
        Return film.@title.ToLowerInvariant().Replace(" ", "")
    End Function

    Private Function Movie(film As XElement, size As String) As String
        Return "/movies/standin/" & Key(film) & "/" & Key(film) & "-tlr1_" & size & ".mov"
    End Function
End Module

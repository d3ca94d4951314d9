' Stand-in for www.movie-list.com and its movie host web.movie-list.com (MovieListTrailers): the
' now-playing and coming-soon listings, each film's page and the movies. Films with a movielist
' attribute are listed; it holds the page's quality labels (empty: one unlabelled link). With a
' reference attribute each link answers a small reference movie naming <reference>.mov in the same folder.
Module MovieList
    ReadOnly oFiles As New Dictionary(Of String, String) From {{"lo-res", "300k"}, {"med-res", "500k"}, {"hi-res", "h480"}, {"480p", "480p"}, {"720p", "720p"}, {"1080p", "1080p"}}

    Public Function Answer(ask As WebAsk) As WebAnswer
        Dim known = ask.Listings.<film>.Where(Function(f) f.@movielist IsNot Nothing)
        If ask.Host = "web.movie-list.com" Then
            Dim referring As XElement = known.FirstOrDefault(Function(f) f.@reference IsNot Nothing AndAlso Movies(f).Contains(ask.Path))
            If referring IsNot Nothing Then Return New WebAnswer With {.Body = Encoding.ASCII.GetBytes(referring.@reference & ".mov"), .ContentType = "video/quicktime"}
            If known.Any(Function(f) f.@reference IsNot Nothing AndAlso ask.Path = "/movie/" & Key(f) & "/" & f.@reference & ".mov") Then Return WebAnswer.Movie(ask.Path.Substring(ask.Path.LastIndexOf("/"c) + 1))
            Return If(known.Any(Function(f) Movies(f).Contains(ask.Path)), WebAnswer.Movie(ask.Path.Substring(ask.Path.LastIndexOf("/"c) + 1)), Nothing)
        End If
        If ask.Host <> "www.movie-list.com" Then Return Nothing
        If ask.IsAt("www.movie-list.com", "/comingsoon.php") OrElse ask.IsAt("www.movie-list.com", "/nowplaying2.php") OrElse ask.IsAt("www.movie-list.com", "/nowplaying3.php") Then
            Return WebAnswer.Html("<html><body><h1>Movie-List</h1><table></table></body></html>")
        End If
        If ask.IsAt("www.movie-list.com", "/nowplaying.php") Then
            Dim rows As New StringBuilder()
            For Each f In known
                rows.Append("<tr><td><a href=""/movie/" & Key(f) & "/" & Key(f) & ".html"">" & f.@title & "</a></td></tr>" & vbLf)
            Next
            Return WebAnswer.Html("<html><body><h1>Now Playing</h1><table>" & vbLf & rows.ToString() & "</table></body></html>")
        End If
        Dim film As XElement = known.FirstOrDefault(Function(f) ask.Path = "/movie/" & Key(f) & "/" & Key(f) & ".html")
        If film Is Nothing Then Return Nothing
        Dim labels As String() = film.@movielist.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim links = If(labels.Length = 0, {"<a href=""http://web.movie-list.com" & Movies(film)(0) & """>Play</a>"},
                       labels.Select(Function(l, i) "<a href=""http://web.movie-list.com" & Movies(film)(i) & """>(" & l & ")</a>"))
        Return WebAnswer.Html("<html><head><title>" & film.@title & "</title></head><body><table><tr>" & vbLf &
                              "<TD>Quicktime Trailer: " & String.Join(" | ", links) & "</TD></tr></table></body></html>")
    End Function

    Private Function Key(film As XElement) As String
        Return film.@title.ToLowerInvariant().Replace(" ", "")
    End Function

    ''' <summary>The paths of a film's movies, in the order of its labels.</summary>
    Private Function Movies(film As XElement) As String()
        Dim labels As String() = film.@movielist.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If labels.Length = 0 Then Return {"/movie/" & Key(film) & "/" & Key(film) & ".mov"}
        Return labels.Select(Function(l) "/movie/" & Key(film) & "/" & Key(film) & "-" & oFiles(l) & ".mov").ToArray()
    End Function
End Module

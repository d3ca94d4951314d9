' Stand-in for FilmAffinity's Spanish title search and trailer pages (www.filmaffinity.com/es) and
' for the YouTube video info and video those trailers point to (www.youtube.com, only the video
' ids made here) (FilmAffinityTrailers). Every film of listings.xml has a trailer; a search that
' finds one film lands on its page, as the site does, any other on the results page.
Module FilmAffinity
    Public Function Answer(ask As WebAsk) As WebAnswer
        Dim films As List(Of XElement) = ask.Listings.<film>.ToList()
        If ask.IsAt("www.youtube.com", "/get_video_info") OrElse ask.IsAt("www.youtube.com", "/get_video") Then
            Dim f As XElement = films.FirstOrDefault(Function(x) "FAv" & Id(films, x) = ask.Query("video_id"))
            If f Is Nothing Then Return Nothing
            If ask.Path = "/get_video_info" Then Return WebAnswer.Html("status=ok&token=TK" & Id(films, f) & "&title=" & Uri.EscapeDataString(f.@title))
            Return If(ask.Query("t") = "TK" & Id(films, f), WebAnswer.Movie(f.@title), Nothing)
        End If
        If ask.IsAt("www.filmaffinity.com", "/es/search.php") Then
            Dim found = films.Where(Function(x) x.@title.IndexOf(ask.Query("stext"), StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            If found.Count = 1 Then
                Return WebAnswer.Html("<html><body><h1 id=""main-title"">" & found(0).@title & "</h1><a href=""/es/evideos.php?movie_id=" & Id(films, found(0)) & """>Tráilers</a></body></html>")
            End If
            Return WebAnswer.Html("<html><body><div><span>Resultados por título</span></div>" & vbLf &
                                  String.Concat(found.Select(Function(x) "<div class=""mc-title""><a href=""/es/film" & Id(films, x) & ".html"">" & x.@title & "</a> (" & x.@year & ")</div>" & vbLf)) & "</body></html>")
        End If
        If ask.IsAt("www.filmaffinity.com", "/es/evideos.php") Then
            Dim f As XElement = films.FirstOrDefault(Function(x) Id(films, x) = ask.Query("movie_id"))
            If f Is Nothing Then Return Nothing
            Return WebAnswer.Html("<html><body><div class=""trailer""><b>Tr&aacute;iler (ESPA&Ntilde;OL)</b><object><embed src=""http://www.youtube.com/v/FAv" & Id(films, f) &
                                  "&amp;hl=es&amp;fs=1"" type=""application/x-shockwave-flash""></embed></object></div></body></html>")
        End If
        Return Nothing
    End Function

    ''' <summary>A film's FilmAffinity id, from its place in listings.xml.</summary>
    Private Function Id(films As List(Of XElement), film As XElement) As String
        Return CStr(100001 + films.IndexOf(film))
    End Function
End Module

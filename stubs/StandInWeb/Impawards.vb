' Stand-in for the Google custom search over www.impawards.com and the Impawards poster images
' (ImpaPosters). Films whose posters include impawards are found.
Module Impawards
    Public Function Answer(ask As WebAsk) As WebAnswer
        Dim known = ask.Listings.<film>.Where(Function(f) If(f.@posters, "").Split(" "c).Contains("impawards"))
        If ask.Host = "www.impawards.com" Then
            Return If(known.Any(Function(f) ask.Path = "/" & f.@year & "/posters/" & Name(f) & ".jpg"), WebAnswer.Jpeg(), Nothing)
        End If
        If Not ask.IsAt("www.google.com", "/cse") OrElse ask.Query("cx") <> "CSE_ID_PLACEHOLDER" Then Return Nothing
        Dim page As New StringBuilder("<html><head><title>Google Custom Search</title></head><body><div id=res>" & vbLf)
        For Each f In known.Where(Function(x) x.@title.IndexOf(If(ask.Query("q"), "?"), StringComparison.OrdinalIgnoreCase) >= 0)
            page.Append("<div class=g><h2 class=r><a href=""http://www.impawards.com/" & f.@year & "/" & Name(f) & ".html"" class=l><em>" & f.@title &
                        "</em> poster - Internet Movie Poster Awards Gallery</a></h2><div>" & f.@year & "</div></div>" & vbLf)
        Next
        Return WebAnswer.Html(page.ToString() & "</div></body></html>")
    End Function

    ''' <summary>The gallery's page and image name, e.g. "film_alpha".</summary>
    Private Function Name(film As XElement) As String
        Return film.@title.ToLowerInvariant().Replace(" ", "_")
    End Function
End Module

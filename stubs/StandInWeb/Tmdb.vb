' Stand-in for the TMDB API 2.0 at api.themoviedb.org and its image host images.themoviedb.org
' (TMDB, DownloadExtraDetailsTMDB and DownloadFanArt): Movie.search, Movie.getInfo, posters and
' backdrops. Films with a tmdb id are known; each has a backdrop. A film whose tmdbinfo is "empty"
' gets an empty Movie.getInfo answer.
Module Tmdb
    Public Function Answer(ask As WebAsk) As WebAnswer
        Dim known = ask.Listings.<film>.Where(Function(f) f.@tmdb IsNot Nothing)
        If ask.Host = "images.themoviedb.org" Then
            Dim image As XElement = known.FirstOrDefault(Function(f) ask.Path = "/backdrops/" & f.@tmdb & "/original.jpg" OrElse
                                                             (HasPoster(f) AndAlso ask.Path.StartsWith("/posters/" & f.@tmdb & "/")))
            ' Every poster size and the backdrop get the same JPEG in this stub, whereas the real
            ' image host serves a different picture for each film and size.
            Return If(image Is Nothing, Nothing, WebAnswer.Jpeg())
        End If
        If ask.Host <> "api.themoviedb.org" OrElse ask.Query("api_key") <> "YOUR_API_KEY" Then Return Nothing
        Dim movies As IEnumerable(Of XElement)
        If ask.IsAt("api.themoviedb.org", "/2.0/Movie.search") Then
            movies = From f In known Where f.@title.IndexOf(If(ask.Query("title"), "?"), StringComparison.OrdinalIgnoreCase) >= 0
                     Select <movie><title><%= f.@title %></title><type>movie</type><id><%= f.@tmdb %></id><release><%= f.@release %></release>
                                <%= From size In If(HasPoster(f), {"thumb", "mid", "cover"}, {})
                                    Select <poster size=<%= size %>><%= "http://images.themoviedb.org/posters/" & f.@tmdb & "/" & size & ".jpg" %></poster> %>
                                <backdrop size="original"><%= "http://images.themoviedb.org/backdrops/" & f.@tmdb & "/original.jpg" %></backdrop></movie>
        ElseIf ask.IsAt("api.themoviedb.org", "/2.0/Movie.getInfo") Then
            If known.Any(Function(f) f.@tmdb = ask.Query("id") AndAlso f.@tmdbinfo = "empty") Then Return WebAnswer.Xml("")
            movies = From f In known Where f.@tmdb = ask.Query("id")
                     Select <movie><title><%= f.@title %></title><id><%= f.@tmdb %></id><short_overview><%= f.Value %></short_overview>
                                <rating><%= f.@userrating %></rating><release><%= f.@release %></release><runtime><%= f.@runtime %></runtime></movie>
            If Not movies.Any() Then Return Nothing
        Else
            Return Nothing
        End If
        Dim results As XElement = <results><moviematches><%= movies %></moviematches></results>
        Return WebAnswer.Xml("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & results.ToString(SaveOptions.DisableFormatting))
    End Function

    Private Function HasPoster(film As XElement) As Boolean
        Return If(film.@posters, "").Split(" "c).Contains("tmdb")
    End Function
End Module

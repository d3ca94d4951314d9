Imports ixnerel

Public Class GeneralMediaTests
    ''' <summary>
    ''' Films in the order the Gent listing gives them; the trailer tests pair one expected value
    ''' with each, so the order matters.
    ''' </summary>
    Private ReadOnly asFilms As String() = {"Film Alpha", "Film Beta", "Film Gamma"}

    ''' <summary>The library as Belgium fills it (Gent: Film Alpha, Beta and Gamma), without the country's posters.</summary>
    Private Function Belgium() As MediaLibrary
        ' Showtimes gathers the listing with every media step off, so the library starts with no
        ' details, posters or trailers, and each test then runs GetGeneralMovieData under a config
        ' of its own.
        Return Showtimes("Belgium", "Gent", "Kinepolis Gent|Sphinx")
    End Function

    ''' <summary>A config with only the given general media settings on; its folder is the config's.</summary>
    Private Function MediaConfig(ParamArray settings As String()) As String
        ' Later settings win because NewConfig writes each one to its element in turn: with
        ' "PosterQuality=Low", MediaOff first sets the element to None and then Low replaces it.
        ' The config sits in a fresh temporary folder, and the tests look for posters, backdrops
        ' and trailers in that folder.
        Return NewConfig(Locations("Belgium", "Gent", "Kinepolis Gent|Sphinx"), MediaOff.Concat(settings).ToArray())
    End Function

    ''' <summary>
    ''' Returns one value per tag, in tag order, so a single Assert.Equal can check several fields
    ''' of a film.
    ''' </summary>
    Private Function Values(library As MediaLibrary, film As String, ParamArray tags As String()) As String()
        Return tags.Select(Function(t) library.GetMediaValue(film, t)).ToArray()
    End Function

    <Fact>
    Public Sub ImdbDetailsAndPosterDownload()
        ' IMDB details and low-quality posters are the only media steps on; the assertions below
        ' expect a poster for Film Alpha and none for Film Beta.
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("DownloadExtraDetails=True", "PosterQuality=Low")
        GetGeneralMovieData(Start(config), library)
        Assert.Equal({"Anna Regie", "Drama", "A lighthouse keeper finds a letter that was never sent.", "7.4/10", "Ben Acteur, Carla Speler", "112 min", "PG"},
                     Values(library, "Film Alpha", "Director", "Genre", "PlotSummary", "ImdbUserReview", "Actors", "Runtime", "Rating"))
        ' The expected path is built as a string, mixed separators included, so it must match the
        ' stored value character for character and not just name the same file.
        Assert.Equal(Path.GetDirectoryName(config) & "/posters\Film Alpha.jpg", library.GetMediaValue("Film Alpha", "image"))
        Assert.True(File.Exists(library.GetMediaValue("Film Alpha", "image")))
        Assert.Equal("", library.GetMediaValue("Film Beta", "image"))
    End Sub

    <Fact>
    Public Sub TmdbDetailsPosterAndBackdrop()
        ' With fan art on, a backdrop is expected in a backdrops folder beside posters, under the
        ' same file name as the poster.
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("DownloadExtraDetailsTMDB=True", "DownloadFanArt=True")
        GetGeneralMovieData(Start(config), library)
        ' The TMDB values keep their own forms: a rating with two decimals, an ISO release date
        ' and a runtime in bare minutes.
        Assert.Equal({"Two rival bakers share one oven for a week.", "6.10", "2025-11-05", "95"}, Values(library, "Film Beta", "PlotSummary", "ImdbUserReview", "ReleaseDate", "Runtime"))
        Dim folder As String = Path.GetDirectoryName(config)
        Assert.Equal({folder & "/posters\Film Beta.jpg", folder & "/backdrops\Film Beta.jpg"}, Values(library, "Film Beta", "image", "Backdrop"))
        Assert.True(File.Exists(folder & "/posters\Film Beta.jpg") AndAlso File.Exists(folder & "/backdrops\Film Beta.jpg"))
        Assert.Equal("", library.GetMediaValue("Film Gamma", "image"))
    End Sub

    <Fact>
    Public Sub ImpawardsPosterIsDownloaded()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("PosterQuality=High")
        GetGeneralMovieData(Start(config), library)
        Dim poster As String = Path.GetDirectoryName(config) & "/posters\Film Gamma.jpg"
        ' With High quality, Film Gamma gets a poster while Film Beta's image stays empty.
        Assert.Equal({"", poster}, {library.GetMediaValue("Film Beta", "image"), library.GetMediaValue("Film Gamma", "image")})
        Assert.True(File.Exists(poster))
    End Sub

    <Fact>
    Public Sub TrailersAreDownloadedAtTheQualityOrTheNextLower()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("TrailerQuality=Medium")
        GetGeneralMovieData(Start(config), library)
        Dim folder As String = Path.GetDirectoryName(config) & "/trailers\"
        ' Every film, including the one whose only link is unlabelled, is expected to get a .mov
        ' under trailers named after the film.
        Assert.Equal(asFilms.Select(Function(f) folder & f & ".mov"), asFilms.Select(Function(f) library.GetMediaValue(f, "location")))
        ' Apple's medium size; movie-list's lo-res, as Film Beta has no med-res; Film Gamma's one unlabelled link.
        Assert.Equal({"filmalpha-tlr1_480.mov", "filmbeta-300k.mov", "filmgamma.mov"}, asFilms.Select(Function(f) File.ReadAllText(folder & f & ".mov").Split(" "c)(0)))
    End Sub

    <Fact>
    Public Sub ReferenceMoviesLeadToTheMovieTheyName()
        Dim library As MediaLibrary = Showtimes("Belgium", "Leuven", "Cinema ZED"), config As String = MediaConfig("TrailerQuality=Medium")
        Dim log As LogFile = Start(config)
        ' Apple's link for Film Iota and movie-list's for Film Kappa answer a reference movie that holds just the name.
        Dim run As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() GetGeneralMovieData(log, library))
        ' The step runs on its own task so that a search that keeps following reference movies
        ' fails after 120 seconds instead of hanging the test run.
        Assert.True(run.Wait(120000), "the trailer search did not end")
        Dim folder As String = Path.GetDirectoryName(config) & "/trailers\"
        ' Each saved file must begin with the movie the reference named, which shows the reference
        ' was followed rather than saved itself.
        Assert.Equal({"filmiota-full.mov", "filmkappa-full.mov"}, {"Film Iota", "Film Kappa"}.Select(Function(f) File.ReadAllText(folder & f & ".mov").Split(" "c)(0)))
    End Sub

    <Fact>
    Public Sub StreamedTrailersKeepTheirLinks()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("TrailerQuality=StreamHigh")
        GetGeneralMovieData(Start(config), library)
        ' With a streaming quality, the location holds the remote link rather than a local path.
        Assert.Equal({"http://movies.apple.com/movies/standin/filmalpha/filmalpha-tlr1_640.mov", "http://web.movie-list.com/movie/filmbeta/filmbeta-h480.mov",
                      "http://web.movie-list.com/movie/filmgamma/filmgamma.mov"}, asFilms.Select(Function(f) library.GetMediaValue(f, "location")))
        ' Nothing is downloaded; GetFiles throws if the trailers folder is missing, so the test
        ' also needs that folder to exist after the step.
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(config) & "/trailers"))
    End Sub

    <Fact>
    Public Sub TrailerOnDiskIsFoundAndNotFetched()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("TrailerQuality=Medium")
        Dim trailer As String = Path.Combine(Path.GetDirectoryName(config), "trailers", "Film Alpha.mp4")
        Directory.CreateDirectory(Path.GetDirectoryName(trailer))
        ' A trailer already on disk, with a different extension from the .mov a download would
        ' get.
        File.WriteAllText(trailer, "on disk")
        GetGeneralMovieData(Start(config), library)
        ' GetFullPath normalises the stored path before it is compared with the Path.Combine
        ' result, and Trailer must read "Yes" for the found file.
        Assert.Equal({trailer, "Yes"}, {Path.GetFullPath(library.GetMediaValue("Film Alpha", "location")), library.GetMediaValue("Film Alpha", "Trailer")})
        Assert.False(File.Exists(Path.ChangeExtension(trailer, ".mov")))
    End Sub

    ''' <summary>Cinebel writes "Salt &amp;amp; Pepper"; the trailer on disk is "Salt &amp; Pepper.mov".</summary>
    <Fact>
    Public Sub TrailerOnDiskIsFoundForATitleWithAnAmpersand()
        Dim library As MediaLibrary = Showtimes("Belgium", "Brugge", "Cinema Lumiere"), config As String = MediaConfig("TrailerQuality=Medium")
        Dim trailer As String = Path.Combine(Path.GetDirectoryName(config), "trailers", "Salt & Pepper.mov")
        Directory.CreateDirectory(Path.GetDirectoryName(trailer))
        File.WriteAllText(trailer, "on disk")
        GetGeneralMovieData(Start(config), library)
        ' The library keys the film by the listing's title, which still holds "&amp;", while the
        ' file on disk has a plain "&", so the lookup must match across both forms.
        Assert.Equal({trailer, "Yes"}, {Path.GetFullPath(library.GetMediaValue("Salt &amp; Pepper", "location")), library.GetMediaValue("Salt &amp; Pepper", "Trailer")})
    End Sub

    ''' <summary>Film Theta's cast rows have no end tags: the IMDB step still ends and reads the fields after the cast.</summary>
    <Fact>
    Public Sub ImdbCastWithoutRowEndsDoesNotHang()
        Dim library As MediaLibrary = Showtimes("Belgium", "Brugge", "Cinema Lumiere"), log As LogFile = Start(MediaConfig("DownloadExtraDetails=True"))
        ' A 60-second limit on the task makes a parse that never ends fail the test instead of
        ' blocking the rest.
        Assert.True(Threading.Tasks.Task.Run(Sub() GetGeneralMovieData(log, library)).Wait(TimeSpan.FromSeconds(60)))
        Assert.Equal({"Jan Kader", "6.9/10", "101 min", "PG"}, Values(library, "Film Theta", "Director", "ImdbUserReview", "Runtime", "Rating"))
    End Sub

    ''' <summary>
    ''' Torino's Cinema Massimo (Italy gives the year): Film Delta (2026) is listed after Film Delta Returns (2025), Film Epsilon
    ''' (2026) after Film Epsilon Saga (no release) and a Film Epsilon of 2019, and Film Zeta's release is "n/d".
    ''' </summary>
    <Fact>
    Public Sub TmdbTakesTheCandidateOfTheFilmsYear()
        Dim library As MediaLibrary = Showtimes("Italy", "Torino", "Cinema Massimo"), config As String = MediaConfig("DownloadExtraDetailsTMDB=True")
        GetGeneralMovieData(Start(config), library)
        ' Ratings are compared in title order; picking a candidate other than the one from the
        ' film's year would give a different value for that title.
        Assert.Equal({"7.10", "7.70", "6.60"}, {"Il film Delta", "Il film Epsilon", "Il film Zeta"}.Select(Function(f) library.GetMediaValue(f, "ImdbUserReview")))
    End Sub

    ''' <summary>TMDB answers Film Eta's details with an empty body: the step gives up on them and keeps the fan art.</summary>
    <Fact>
    Public Sub TmdbEmptyAnswerEndsAfterThreeTries()
        Dim library As MediaLibrary = Showtimes("Italy", "Torino", "Cinema Lux"), config As String = MediaConfig("DownloadExtraDetailsTMDB=True", "DownloadFanArt=True")
        Dim log As LogFile = Start(config)
        Assert.True(Threading.Tasks.Task.Run(Sub() GetGeneralMovieData(log, library)).Wait(TimeSpan.FromSeconds(60)))
        ' ImdbUserReview stays empty because the details were given up, while the backdrop path
        ' shows fan art was still fetched.
        Assert.Equal({"", Path.GetDirectoryName(config) & "/backdrops\Film Eta.jpg"}, Values(library, "Il film Eta", "ImdbUserReview", "Backdrop"))
    End Sub

    <Fact>
    Public Sub RemoveOldMediaDeletesUnreferencedFilesAndSaves()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("PosterQuality=High")
        Dim log As LogFile = Start(config), folder As String = Path.GetDirectoryName(config)
        GetGeneralMovieData(log, library)
        ' A poster that no film in the library names, written after the step so the cleanup has
        ' something to delete.
        File.WriteAllText(folder & "/posters/Film Delta.jpg", "old")
        ' The cleanup is given the media tag that holds file paths and the folder to clear; the
        ' file there that no "image" value points to is the one expected to go.
        library.DeleteOldMediaFiles(log, "image", folder & "/posters\")
        library.SaveMediaLibraryXML(log, folder & "/movies.xml", folder & "/movies.xsd")
        Assert.Equal({"Film Alpha.jpg", "Film Gamma.jpg"}, Directory.GetFiles(folder & "/posters").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' The saved XML must hold Film Gamma's poster path as an image element, exactly as stored.
        Assert.Contains("<image>" & folder & "/posters\Film Gamma.jpg</image>", File.ReadAllText(folder & "/movies.xml"))
        Assert.True(File.Exists(folder & "/movies.xsd"))
    End Sub

    ''' <summary>
    ''' Apple's search page fetched as AppleTrailers does, through a one-answer proxy that sends the
    ''' stand-in's page chunked (no Content-Length) or an empty body with Content-Length 0.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub AppleSearchPageIsSavedWithoutALength(chunked As Boolean)
        Dim url As String = "http://www.apple.com/trailers/home/scripts/quickfind.php?q=Film%20Alpha"
        ' In the chunked case the real page is fetched first through the test proxy; otherwise the
        ' body is empty.
        Dim page As String = If(chunked, New Net.WebClient With {.Proxy = New Net.WebProxy(ProxyUrl)}.DownloadString(url), "")
        Assert.Equal(chunked, page.Contains("{""title"":""Film Alpha"""))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim serve As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream())
                    ' Skips the request headers up to the blank line that ends them; in Visual
                    ' Basic, Nothing compares equal to "", so the loop also ends if the client
                    ' closes the stream.
                    Do While reader.ReadLine() <> ""
                    Loop
                    ' A chunked body is the length in hex, the data, then a zero-size chunk and a
                    ' blank line: a 26-character page is sent as "1A", CRLF, the page, CRLF, "0",
                    ' CRLF, CRLF. The other case sends no body at all.
                    Dim answer As String = "HTTP/1.1 200 OK" & vbCrLf & If(chunked, "Transfer-Encoding: chunked", "Content-Length: 0") & vbCrLf & "Connection: close" & vbCrLf & vbCrLf &
                                           If(chunked, Hex(page.Length) & vbCrLf & page & vbCrLf & "0" & vbCrLf & vbCrLf, "")
                    Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(answer)
                    client.GetStream().Write(bytes, 0, bytes.Length)
                End Using
            End Sub)
        Dim saved As String = Path.Combine(Path.GetTempPath(), "AppleTrailers-" & Guid.NewGuid().ToString("N") & "-Index.tmp")
        ' The default proxy that Support set is kept so the Finally block can restore it for the
        ' tests that follow.
        Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        ' Pointing the default proxy at the listener makes the listener answer the request that
        ' the save sends.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
        Try
            Assert.True(SaveWebPageToFile_UserAgent(saved, url, "User-Agent: iTunes/7.0 (Windows)", True))
            ' The listener must have taken and answered the request within five seconds, which
            ' shows the save reached it.
            Assert.True(serve.Wait(5000))
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
            listener.Stop()
        End Try
        Assert.True(File.Exists(saved))
        ' The saved file must equal the page exactly: the whole chunked body, or an empty file
        ' when Content-Length is 0.
        Assert.Equal(page, File.ReadAllText(saved))
    End Sub
End Class

Imports ixnerel

Public Class GeneralMediaTests
    Private ReadOnly asFilms As String() = {"Film Alpha", "Film Beta", "Film Gamma"}

    ''' <summary>The library as Belgium fills it (Gent: Film Alpha, Beta and Gamma), without the country's posters.</summary>
    Private Function Belgium() As MediaLibrary
        Return Showtimes("Belgium", "Gent", "Kinepolis Gent|Sphinx")
    End Function

    ''' <summary>A config with only the given general media settings on; its folder is the config's.</summary>
    Private Function MediaConfig(ParamArray settings As String()) As String
        Return NewConfig(Locations("Belgium", "Gent", "Kinepolis Gent|Sphinx"), MediaOff.Concat(settings).ToArray())
    End Function

    Private Function Values(library As MediaLibrary, film As String, ParamArray tags As String()) As String()
        Return tags.Select(Function(t) library.GetMediaValue(film, t)).ToArray()
    End Function

    <Fact>
    Public Sub ImdbDetailsAndPosterDownload()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("DownloadExtraDetails=True", "PosterQuality=Low")
        GetGeneralMovieData(Start(config), library)
        Assert.Equal({"Anna Regie", "Drama", "A lighthouse keeper finds a letter that was never sent.", "7.4/10", "Ben Acteur, Carla Speler", "112 min", "PG"},
                     Values(library, "Film Alpha", "Director", "Genre", "PlotSummary", "ImdbUserReview", "Actors", "Runtime", "Rating"))
        Assert.Equal(Path.GetDirectoryName(config) & "/posters\Film Alpha.jpg", library.GetMediaValue("Film Alpha", "image"))
        Assert.True(File.Exists(library.GetMediaValue("Film Alpha", "image")))
        Assert.Equal("", library.GetMediaValue("Film Beta", "image"))
    End Sub

    <Fact>
    Public Sub TmdbDetailsPosterAndBackdrop()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("DownloadExtraDetailsTMDB=True", "DownloadFanArt=True")
        GetGeneralMovieData(Start(config), library)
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
        Assert.Equal({"", poster}, {library.GetMediaValue("Film Beta", "image"), library.GetMediaValue("Film Gamma", "image")})
        Assert.True(File.Exists(poster))
    End Sub

    <Fact>
    Public Sub TrailersAreDownloadedAtTheQualityOrTheNextLower()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("TrailerQuality=Medium")
        GetGeneralMovieData(Start(config), library)
        Dim folder As String = Path.GetDirectoryName(config) & "/trailers\"
        Assert.Equal(asFilms.Select(Function(f) folder & f & ".mov"), asFilms.Select(Function(f) library.GetMediaValue(f, "location")))
        ' Apple's medium size; movie-list's lo-res, as Film Beta has no med-res; Film Gamma's one unlabelled link.
        Assert.Equal({"filmalpha-tlr1_480.mov", "filmbeta-300k.mov", "filmgamma.mov"}, asFilms.Select(Function(f) File.ReadAllText(folder & f & ".mov").Split(" "c)(0)))
    End Sub

    <Fact>
    Public Sub ReferenceMoviesLeadToTheMovieTheyName()
        Dim library As MediaLibrary = Showtimes("Belgium", "Brugge", "Lumiere"), config As String = MediaConfig("TrailerQuality=Medium")
        Dim log As LogFile = Start(config)
        ' Apple's link for Film Delta and movie-list's for Film Epsilon answer a reference movie that holds just the name.
        Dim run As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() GetGeneralMovieData(log, library))
        Assert.True(run.Wait(120000), "the trailer search did not end")
        Dim folder As String = Path.GetDirectoryName(config) & "/trailers\"
        Assert.Equal({"filmdelta-full.mov", "filmepsilon-full.mov"}, {"Film Delta", "Film Epsilon"}.Select(Function(f) File.ReadAllText(folder & f & ".mov").Split(" "c)(0)))
    End Sub

    <Fact>
    Public Sub StreamedTrailersKeepTheirLinks()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("TrailerQuality=StreamHigh")
        GetGeneralMovieData(Start(config), library)
        Assert.Equal({"http://movies.apple.com/movies/standin/filmalpha/filmalpha-tlr1_640.mov", "http://web.movie-list.com/movie/filmbeta/filmbeta-h480.mov",
                      "http://web.movie-list.com/movie/filmgamma/filmgamma.mov"}, asFilms.Select(Function(f) library.GetMediaValue(f, "location")))
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(config) & "/trailers"))
    End Sub

    <Fact>
    Public Sub TrailerOnDiskIsFoundAndNotFetched()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("TrailerQuality=Medium")
        Dim trailer As String = Path.Combine(Path.GetDirectoryName(config), "trailers", "Film Alpha.mp4")
        Directory.CreateDirectory(Path.GetDirectoryName(trailer))
        File.WriteAllText(trailer, "on disk")
        GetGeneralMovieData(Start(config), library)
        Assert.Equal({trailer, "Yes"}, {Path.GetFullPath(library.GetMediaValue("Film Alpha", "location")), library.GetMediaValue("Film Alpha", "Trailer")})
        Assert.False(File.Exists(Path.ChangeExtension(trailer, ".mov")))
    End Sub

    <Fact>
    Public Sub RemoveOldMediaDeletesUnreferencedFilesAndSaves()
        Dim library As MediaLibrary = Belgium(), config As String = MediaConfig("PosterQuality=High")
        Dim log As LogFile = Start(config), folder As String = Path.GetDirectoryName(config)
        GetGeneralMovieData(log, library)
        File.WriteAllText(folder & "/posters/Film Delta.jpg", "old")
        library.DeleteOldMediaFiles(log, "image", folder & "/posters\")
        library.SaveMediaLibraryXML(log, folder & "/movies.xml", folder & "/movies.xsd")
        Assert.Equal({"Film Alpha.jpg", "Film Gamma.jpg"}, Directory.GetFiles(folder & "/posters").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Contains("<image>" & folder & "/posters\Film Gamma.jpg</image>", File.ReadAllText(folder & "/movies.xml"))
        Assert.True(File.Exists(folder & "/movies.xsd"))
    End Sub
End Class

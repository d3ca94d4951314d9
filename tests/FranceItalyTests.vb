''' <summary>
''' Covers the French and Italian listings: which cinemas a theater update keeps for Paris and
''' Bologna, and the showtime rows for one or two days. It also checks film details and poster
''' links, and which trailer each TrailerQuality gives, including the HD720 lookup on a separate
''' trailer site with a fallback to the country site's trailer.
''' </summary>
Public Class FranceItalyTests
    <Fact>
    Public Sub FranceUpdateTheatersReadsEveryResultPageAndLeavesOtherTownsOut()
        ' Pathé Boulogne is dropped although it is asked for, and MK2 Bibliothèque comes back as
        ' the second value.
        Assert.Equal({"Le Grand Rex|Gaumont Opéra", "MK2 Bibliothèque"}, UpdateCountry("France", "Paris", "Le Grand Rex|Gaumont Opéra|Pathé Boulogne"))
    End Sub

    <Fact>
    Public Sub ItalyUpdateTheatersKeepsTheCityTheatersOnly()
        ' Odeon stays active, Cinema Barberini is dropped, and Cinema Fulgor comes back as the
        ' second value.
        Assert.Equal({"Odeon", "Cinema Fulgor"}, UpdateCountry("Italy", "Bologna", "Odeon|Cinema Barberini"))
    End Sub

    <Fact>
    Public Sub FranceShowtimesDetailsPosterLinkAndTrailerDownload()
        Dim d0 As String = Day(0, "dd/MM/yyyy"), d1 As String = Day(1, "dd/MM/yyyy")
        ' Low poster and trailer quality give a poster link on the French image host and a trailer
        ' downloaded to a local file.
        Dim library = Showtimes("France", "Paris", "Gaumont Opéra|MK2 Bibliothèque", "NumberOfDays=2", "PosterQuality=Low", "TrailerQuality=Low")
        ' A film of the week's menu that has no showing on a day gets no row for it.
        Assert.Equal({"Gaumont Opéra|" & d0 & "|Le Film Alpha|11:00,14:30", "Gaumont Opéra|" & d0 & "|Le Film Bêta|20:00",
                      "Gaumont Opéra|" & d1 & "|Le Film Alpha|12:00,15:30", "MK2 Bibliothèque|" & d1 & "|Le Film Bêta|18:00"}, Rows(library))
        ' Runtime keeps the site's "1h 52min." text and CriticsGrade its "3/4" form, unlike
        ' Italy's "112 min" and "3,54/5".
        Assert.Equal({"Film Alpha", "Anna Regie", "Ben Acteur, Carla Speler", "1h 52min.", "Drama", "Pathé Distribution", "3/4",
                      "A lighthouse keeper finds a letter that was never sent.", "http://images.allocine.fr/medias/nmedia/18/1001/affiche.jpg", "Yes"},
                     {"Alias", "Director", "Actors", "Runtime", "Genre", "Distributor", "CriticsGrade", "PlotSummary", "image", "Trailer"}.Select(Function(t) library.GetMediaValue("Le Film Alpha", t)))
        Dim trailer As String = library.GetMediaValue("Le Film Alpha", "location")
        ' With Low trailer quality, location is a local path ending in the title plus .flv, and
        ' that file must exist.
        Assert.True(trailer.EndsWith("Le Film Alpha.flv") AndAlso File.Exists(trailer), trailer)
    End Sub

    <Fact>
    Public Sub ItalyShowtimesOfTodayWithDetailsAndTrailerLinks()
        ' The Italian date carries the weekday after " - ", picked by DayOfWeek from a list that
        ' starts on Sunday; on a Monday it ends " - Lunedi".
        Dim d0 As String = Day(0, "dd/MM/yyyy") & " - " & Split("Domenica Lunedi Martedi Mercoledi Giovedi Venerdi Sabato")(Today.DayOfWeek)
        ' Without NumberOfDays only today's rows are expected, and StreamLow leaves a web address
        ' in location instead of a downloaded file.
        Dim library = Showtimes("Italy", "Bologna", "Cinema Fulgor|Odeon", "PosterQuality=High", "TrailerQuality=StreamLow")
        Assert.Equal({"Cinema Fulgor|" & d0 & "|Il film Alpha|18:10 20:30 22:40", "Cinema Fulgor|" & d0 & "|Il film Beta|21:00", "Odeon|" & d0 & "|Il film Gamma|17:30 20:00"}, Rows(library))
        Assert.Equal({"Film Alpha", "Anna Regie", "Ben Acteur, Carla Speler", "17/05/2026", "Drama", "01 Distribution", "112 min", "3,54/5",
                      "A lighthouse keeper finds a letter that was never sent.", "http://www.mymovies.it/filmclub/2026/36342/locandina.jpg",
                      "http://trailer.mymovies.it/filmclub/filmalpha/trailer.flv", "Yes"},
                     {"Alias", "Director", "Actors", "ReleaseDate", "Genre", "Distributor", "Runtime", "CriticsGrade", "PlotSummary", "image", "location", "Trailer"}.Select(Function(t) library.GetMediaValue("Il film Alpha", t)))
    End Sub

    <Fact>
    Public Sub ItalyHD720TrailerComesFromTheTrailerSite()
        Dim library = Showtimes("Italy", "Bologna", "Cinema Fulgor", "TrailerQuality=HD720")
        ' HD720 replaces the country site's trailer with a 720P .mov from the separate trailer
        ' host when the film is found there.
        Assert.Equal("http://video.comingsoon.it/hd/filmalpha_720P.mov", library.GetMediaValue("Il film Alpha", "location"))
        ' A film without an HD trailer keeps the country site's trailer.
        Assert.Equal("http://trailer.mymovies.it/filmclub/filmbeta/trailer.flv", library.GetMediaValue("Il film Beta", "location"))
    End Sub

    <Fact>
    Public Sub ItalyHDTrailerTitlesEndingInANumber()
        ' Milano's Anteo shows the two films whose HD matches depend on the number at the end of
        ' the title.
        Dim library = Showtimes("Italy", "Milano", "Anteo", "TrailerQuality=HD720")
        ' The site writes "Il film Iota 3" as "Il film iota III", and the search for "Il film Kappa" lists "Il film kappa 0" first.
        Assert.Equal({"http://video.comingsoon.it/hd/filmiota_720P.mov", "http://video.comingsoon.it/hd/filmkappa_720P.mov"},
                     {"Il film Iota 3", "Il film Kappa"}.Select(Function(f) library.GetMediaValue(f, "location")))
    End Sub
End Class

Imports ixnerel

Public Class GoogleYahooTests
    <Fact>
    Public Sub UpdateTheatersUnitedKingdom()
        ' Active keeps the listed theater still offered, Empire Leicester Square drops out of both
        ' lists, and the city's other theaters come back as Inactive, joined by "|".
        Assert.Equal({"Vue West End", "Curzon Soho|Odeon Leicester Square"}, UpdateCountry("United Kingdom", "London W1", "Vue West End|Empire Leicester Square"))
    End Sub

    <Fact>
    Public Sub UpdateTheatersAustralia()
        Assert.Equal({"Dendy Newtown", "Event Cinemas George St|Palace Verona"}, UpdateCountry("Australia", "Sydney", "Dendy Newtown|Hoyts Broadway"))
    End Sub

    <Fact>
    Public Sub UpdateTheatersSingapore()
        ' Both listed theaters stay active here, so Inactive holds only the one theater not asked
        ' for.
        Assert.Equal({"Shaw Lido|Golden Village VivoCity", "Cathay Cineplex Orchard"}, UpdateCountry("Singapore", "Singapore", "Shaw Lido|Golden Village VivoCity"))
    End Sub

    <Fact>
    Public Sub UpdateTheatersSpain()
        ' Spain is searched by a postal code in place of a city name.
        Assert.Equal({"Cines Golem", "Cine Callao|Cine Paz"}, UpdateCountry("Spain", "28013", "Cines Golem"))
    End Sub

    <Fact>
    Public Sub ShowtimesUnitedStatesWithImdbIds()
        ' AMC Empire 25 is on the second page of results.
        Dim library As MediaLibrary = Showtimes("United States", "10001", "Regal Union Square|AMC Empire 25", "NumberOfDays=2")
        ' Rows come day by day, and within a day in the order of the active list, with times
        ' joined by spaces; Expected puts today's label in {0} and tomorrow's in {1}.
        Assert.Equal(Expected(AddressOf English, "Regal Union Square|{0}|Film Alpha|10:00am 1:00pm 4:00pm", "Regal Union Square|{0}|Film Beta|11:30am 7:45pm",
                              "AMC Empire 25|{0}|Film Alpha|12:15pm 9:30pm", "AMC Empire 25|{0}|Film Beta|3:00pm", "Regal Union Square|{1}|Film Alpha|2:00pm 8:00pm",
                              "Regal Union Square|{1}|Film Beta|5:15pm", "AMC Empire 25|{1}|Film Alpha|6:45pm", "AMC Empire 25|{1}|Film Beta|1:30pm 10:00pm"), Rows(library))
        ' Each film's IMDB id is kept as a media value.
        Assert.Equal({"tt0100001", "tt0100002"}, {library.GetMediaValue("Film Alpha", "IMDB"), library.GetMediaValue("Film Beta", "IMDB")})
    End Sub

    <Fact>
    Public Sub ShowtimesUnitedStatesWithRatings()
        Dim library As MediaLibrary = Showtimes("United States", "10001", "Regal Union Square", "NumberOfDays=1")
        Assert.Equal(Expected(AddressOf English, "Regal Union Square|{0}|Film Alpha|10:00am 1:00pm 4:00pm", "Regal Union Square|{0}|Film Beta|11:30am 7:45pm"), Rows(library))
        ' Ratings come along with the showtimes, one per film.
        Assert.Equal({"PG", "PG-13"}, {library.GetMediaValue("Film Alpha", "Rating"), library.GetMediaValue("Film Beta", "Rating")})
    End Sub

    <Fact>
    Public Sub ShowtimesAustraliaWithFilmDetails()
        Dim library As MediaLibrary = Showtimes("Australia", "Sydney", "Event Cinemas George St|Dendy Newtown", "NumberOfDays=2")
        ' Australian times are expected joined by ", ", unlike the space-joined United States
        ' rows.
        Assert.Equal(Expected(AddressOf English, "Event Cinemas George St|{0}|Film Alpha|10:00am, 1:00pm", "Event Cinemas George St|{0}|Film Beta|3:30pm, 8:00pm",
                              "Dendy Newtown|{0}|Film Alpha|2:00pm", "Dendy Newtown|{0}|Film Beta|7:30pm", "Event Cinemas George St|{1}|Film Alpha|11:00am",
                              "Event Cinemas George St|{1}|Film Beta|6:15pm", "Dendy Newtown|{1}|Film Alpha|4:45pm, 9:00pm", "Dendy Newtown|{1}|Film Beta|12:30pm"), Rows(library))
        ' Runtime keeps the "mins" form, and both grades stay as "n/5" strings.
        Assert.Equal({"112 mins", "Drama", "Roadshow", "3/5", "4/5"}, {"Runtime", "Genre", "Distributor", "CriticsGrade", "YahooUserGrade"}.Select(Function(t) library.GetMediaValue("Film Alpha", t)))
    End Sub

    <Fact>
    Public Sub ShowtimesSingaporeWithFilmDetails()
        Dim library As MediaLibrary = Showtimes("Singapore", "Singapore", "Golden Village VivoCity|Cathay Cineplex Orchard", "NumberOfDays=2")
        Assert.Equal(Expected(AddressOf English, "Golden Village VivoCity|{0}|Film Alpha|11:00am, 2:00pm", "Golden Village VivoCity|{0}|Film Beta|4:30pm",
                              "Cathay Cineplex Orchard|{0}|Film Alpha|12:45pm", "Cathay Cineplex Orchard|{0}|Film Beta|3:15pm, 8:45pm", "Golden Village VivoCity|{1}|Film Alpha|1:15pm, 7:00pm",
                              "Golden Village VivoCity|{1}|Film Beta|9:30pm", "Cathay Cineplex Orchard|{1}|Film Alpha|5:00pm", "Cathay Cineplex Orchard|{1}|Film Beta|10:15pm"), Rows(library))
        ' The Singapore details are checked on Film Beta, the second film at each theater.
        Assert.Equal({"Dirk Maker", "Cathay-Keris Films", "5/5"}, {"Director", "Distributor", "YahooUserGrade"}.Select(Function(t) library.GetMediaValue("Film Beta", t)))
    End Sub

    <Fact>
    Public Sub ShowtimesSpainWithRuntime()
        Dim library As MediaLibrary = Showtimes("Spain", "28013", "Cine Callao|Cines Golem", "NumberOfDays=2")
        ' The Spanish label puts the day before the month and ends in a short weekday.
        Assert.Equal(Expected(AddressOf Spanish, "Cine Callao|{0}|Film Alpha|16:00, 18:30", "Cine Callao|{0}|Film Beta|20:00, 22:30",
                              "Cines Golem|{0}|Film Alpha|18:00", "Cines Golem|{0}|Film Beta|16:30, 22:15", "Cine Callao|{1}|Film Alpha|17:00",
                              "Cine Callao|{1}|Film Beta|19:15, 21:45", "Cines Golem|{1}|Film Alpha|20:30", "Cines Golem|{1}|Film Beta|18:45"), Rows(library))
        Assert.Equal({"112 min.", "Warner Bros.", "4/5"}, {"Runtime", "Distributor", "CriticsGrade"}.Select(Function(t) library.GetMediaValue("Film Alpha", t)))
    End Sub

    <Fact>
    Public Sub SpainFilmWithoutLinkIsNotFetched()
        ' A fetch at an empty address would retry for 30 seconds.
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Dim library As MediaLibrary = Showtimes("Spain", "28013", "Cine Paz", "NumberOfDays=1")
        ' Fifteen seconds leaves room for the run itself but not for a thirty-second retry at an
        ' empty address.
        Assert.InRange(watch.Elapsed.TotalSeconds, 0, 15)
        ' The film without a link still appears with its showing.
        Assert.Equal(Expected(AddressOf Spanish, "Cine Paz|{0}|Film Gamma|21:00"), Rows(library))
    End Sub

    ''' <summary>A poster on another host than the one the class looks for: no poster, the rest of the page is read.</summary>
    <Fact>
    Public Sub SpainPosterOnAnotherHost()
        Dim library As MediaLibrary = Showtimes("Spain", "08001", "Cine Verdi", "NumberOfDays=1", "PosterQuality=Low")
        Assert.Equal(Expected(AddressOf Spanish, "Cine Verdi|{0}|Film Gamma|19:30"), Rows(library))
        ' The image stays empty while the director and distributor are still read.
        Assert.Equal({"", "Greta Beeld", "Vertigo Films"}, {"image", "Director", "Distributor"}.Select(Function(t) library.GetMediaValue("Film Gamma", t)))
    End Sub

    <Fact>
    Public Sub SpainTrailersFromFilmAffinity()
        Dim library As MediaLibrary = Showtimes("Spain", "28013", "Cine Callao", "NumberOfDays=1", "TrailerQuality=Low")
        For Each film In {"Film Alpha", "Film Beta"}
            ' Low quality saves a local .flv under trailers for each film and marks it with "Yes".
            Assert.EndsWith("trailers\" & film & ".flv", library.GetMediaValue(film, "location"))
            Assert.Equal("Yes", library.GetMediaValue(film, "Trailer"))
        Next
    End Sub

    ''' <summary>The rows with {0} and {1} replaced by the date labels of today and tomorrow.</summary>
    Private Function Expected(label As Func(Of Integer, String), ParamArray rows As String()) As String()
        ' Both labels are passed to every row, and a row that only uses {0} ignores the second:
        ' "A|{0}|F|1pm" with English becomes "A|", today's label, then "|F|1pm".
        Return rows.Select(Function(r) String.Format(r, label(0), label(1))).ToArray()
    End Function

    Private Function English(offset As Integer) As String
        ' DayOfWeek.ToString gives the English enum name, such as "Tuesday", whatever the culture,
        ' while "/" in the format is replaced by the current culture's date separator.
        Return Day(offset, "MM/dd/yyyy") & " - " & Date.Today.AddDays(offset).DayOfWeek.ToString()
    End Function

    Private Function Spanish(offset As Integer) As String
        ' The array is indexed by DayOfWeek, which counts from Sunday as 0, so a Tuesday takes
        ' index 2, "mar".
        Return Day(offset, "dd/MM/yyyy") & " - " & {"dom", "lun", "mar", "mie", "jue", "vie", "sab"}(Date.Today.AddDays(offset).DayOfWeek)
    End Function
End Class

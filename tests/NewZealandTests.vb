Public Class NewZealandTests
    <Fact>
    Public Sub UpdateTheatersKeepsListedActiveTheatersOnly()
        Assert.Equal({"Rialto Newmarket", "Event Queen Street"}, UpdateCountry("New Zealand", "Auckland", "Rialto Newmarket|Embassy"))
    End Sub

    <Fact>
    Public Sub ShowtimesPerDayWithFilmDetails()
        Dim library = Showtimes("New Zealand", "Auckland", "Event Queen Street|Rialto Newmarket", "NumberOfDays=2")
        Dim d0 As String = Day(0, "dd.MM.yyyy"), d1 As String = Day(1, "dd.MM.yyyy")
        Dim expected As String() = {"Event Queen Street|" & d0 & "|Film Alpha|10:30am 1:00pm 6:15pm", "Rialto Newmarket|" & d0 & "|Film Gamma|4:00pm",
                                    "Event Queen Street|" & d1 & "|Film Gamma|8:45pm", "Rialto Newmarket|" & d1 & "|Film Alpha|11:00am 7:30pm"}
        Assert.Equal(expected, Rows(library))
        Assert.Equal("4.5/5", library.GetMediaValue("Film Alpha", "CriticsGrade"))
        Assert.Equal("A lighthouse keeper finds a letter that was never sent.", library.GetMediaValue("Film Alpha", "PlotSummary"))
        Assert.Equal("1h 52m", library.GetMediaValue("Film Alpha", "Runtime"))
        Assert.Equal("http://www.flicks.co.nz/trailers/alpha.flv", library.GetMediaValue("Film Alpha", "location"))
    End Sub

    ''' <summary>A times cell that only links to the theater's sessions page, and a details line with an origin in place of a rating.</summary>
    <Fact>
    Public Sub LinkedSessionTimesAndOriginInPlaceOfRating()
        Dim library = Showtimes("New Zealand", "Christchurch", "Isaac Theatre", "NumberOfDays=1")
        Assert.Equal({"Isaac Theatre|" & Day(0, "dd.MM.yyyy") & "|Film Lambda|7:00pm 9:15pm"}, Rows(library))
        Assert.Equal("Documentary", library.GetMediaValue("Film Lambda", "Genre"))
        Assert.Equal("", library.GetMediaValue("Film Lambda", "Rating"))
    End Sub

    ''' <summary>The page's "today" table is today's only: a week ahead falls on the same weekday but has no showings there.</summary>
    <Fact>
    Public Sub SameWeekdayNextWeekIsNotToday()
        Assert.Equal({"Downtown Cinemas|" & Day(0, "dd.MM.yyyy") & "|Film Gamma|7:15pm"}, Rows(Showtimes("New Zealand", "Palmerston North", "Downtown Cinemas", "NumberOfDays=8")))
    End Sub
End Class

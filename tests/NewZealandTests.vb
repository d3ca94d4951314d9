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
End Class

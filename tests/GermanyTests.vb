''' <summary>
''' Checks the Germany source: updating Berlin keeps only the listed theater still offered and lists
''' the others as inactive, and two days of showtimes arrive with plot, cast, director, runtime and
''' remote poster and trailer links.
''' </summary>
Public Class GermanyTests
    <Fact>
    Public Sub UpdateTheatersKeepsListedActiveTheatersOnly()
        Assert.Equal({"Kino International", "Babylon|Filmpalast"}, UpdateCountry("Germany", "Berlin", "Kino International|Zoo Palast"))
    End Sub

    <Fact>
    Public Sub ShowtimesPerDayWithPlotCreditsPosterAndTrailer()
        Dim library = Showtimes("Germany", "Berlin", "Filmpalast|Kino International", "NumberOfDays=2", "PosterQuality=Low")
        Dim d0 As String = Label(0), d1 As String = Label(1)
        Dim expected As String() = {"Filmpalast|" & d0 & "|Film Alpha|14:00 | 17:30 | 20:15", "Filmpalast|" & d0 & "|Film Beta|16:00", "Kino International|" & d0 & "|Film Beta|19:30",
                                    "Filmpalast|" & d1 & "|Film Alpha|20:15", "Kino International|" & d1 & "|Film Beta|21:00"}
        ' Rows run day by day, and all of a film's times for one day sit in one row joined by " |
        ' ".
        Assert.Equal(expected, Rows(library))
        Assert.Equal("A lighthouse keeper finds a letter that was never sent.", library.GetMediaValue("Film Alpha", "PlotSummary"))
        Assert.Equal("Ben Acteur, Carla Speler", library.GetMediaValue("Film Alpha", "Actors"))
        Assert.Equal("Anna Regie", library.GetMediaValue("Film Alpha", "Director"))
        Assert.Equal("112 min.", library.GetMediaValue("Film Alpha", "Runtime"))
        ' The poster and trailer stay remote links even with PosterQuality=Low.
        Assert.Equal("http://www.kino.de/poster/1001.jpg", library.GetMediaValue("Film Alpha", "image"))
        Assert.Equal("http://www.kino.de/trailer/1001.flv", library.GetMediaValue("Film Alpha", "location"))
    End Sub

    ''' <summary>The site's date label: "15.12.2026 - Dienstag".</summary>
    Private Function Label(offset As Integer) As String
        ' The weekday comes from the de-DE culture, so the label does not depend on the machine's
        ' culture.
        Return Day(offset, "dd.MM.yyyy - ") & Date.Today.AddDays(offset).ToString("dddd", New Globalization.CultureInfo("de-DE"))
    End Function
End Class

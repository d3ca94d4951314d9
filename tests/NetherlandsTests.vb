Imports ixnerel

Public Class NetherlandsTests
    <Fact>
    Public Sub UpdateTheatersFindsTheLastCityOfTheSiteList()
        ' Amsterdam must be matched even as the last city in the site's list; Studio K leaves
        ' Active, and the city's other theater lands in Inactive.
        Assert.Equal({"Kriterion", "Pathe Tuschinski"}, UpdateCountry("Netherlands", "Amsterdam", "Kriterion|Studio K"))
    End Sub

    <Fact>
    Public Sub ShowtimesPerDayWithVersionNotes()
        Dim d0 As String = Day(0, "MM/dd/yyyy"), d1 As String = Day(1, "MM/dd/yyyy")
        Dim library As MediaLibrary = Showtimes("Netherlands", "Utrecht", "Louis Hartlooper Complex|Pathe Rembrandt", "NumberOfDays=2")
        Dim expected As String() = {"Louis Hartlooper Complex|" & d0 & "|Film Alpha|14:00,20:15|", "Louis Hartlooper Complex|" & d0 & "|Film Beta, NL|16:30|Nederlandse versie",
                                    "Pathe Rembrandt|" & d0 & "|Film Beta (OV)|19:00|Originele versie", "Louis Hartlooper Complex|" & d1 & "|Film Alpha|20:15|",
                                    "Pathe Rembrandt|" & d1 & "|Film Beta (OV)|21:30|Originele versie"}
        ' Unlike Support's Rows, this adds the Info column, which is empty for a film without a
        ' version note, so such a line ends in "|".
        Assert.Equal(expected, (From r As DataRow In library.GetLocationTableRows() Select String.Join("|", r("Name"), r("Date"), r("MediaName"), r("Times"), r("Info"))).ToArray())
        ' The NL version is stored under its own name, with an alias that points to the plain
        ' title.
        Assert.Equal("Film Beta", library.GetMediaValue("Film Beta, NL", "alias"))
    End Sub

    ''' <summary>
    ''' Eight days are asked for but only six showings come back, even with Rotterdam among the
    ''' cities although the site does not list it.
    ''' </summary>
    <Fact>
    Public Sub DaysPastTheSixthAreSkippedForAnUnknownCityToo()
        ' Utrecht's six showings of the week; Rotterdam is not in the site's city list.
        Assert.Equal(6, Rows(Showtimes("Netherlands", "Utrecht|Rotterdam", "Louis Hartlooper Complex|Pathe Rembrandt", "NumberOfDays=8")).Length)
    End Sub

    <Fact>
    Public Sub BiosAgendaPostersLandInThePosterFolder()
        Dim library As MediaLibrary = Showtimes("Netherlands", "Utrecht", "Louis Hartlooper Complex|Pathe Rembrandt", "PosterQuality=Low")
        Assert.Equal({"Film Alpha", "Film Beta, NL", "Film Beta (OV)"}, library.GetMediaNames())
        For Each name In library.GetMediaNames()
            Dim poster As String = library.GetMediaValue(name, "image")
            Assert.EndsWith("/posters\" & name & ".jpg", poster)
            ' Backslashes become slashes before the check so the path resolves where "\" is not a
            ' separator.
            Assert.True(File.Exists(poster.Replace("\", "/")), poster)
        Next
    End Sub
End Class

''' <summary>
''' Runs one city per country through the theater update and a one-day showtimes fetch. Each city's
''' name has a space or an accent, and the test expects exactly the named cinema with one showing.
''' </summary>
Public Class CityNameTests
    ''' <summary>The page writes the city as text; the classes keep a URL form of it for their requests.</summary>
    <Theory>
    <InlineData("Belgium", "La Louvière", "Stuart", "Film Gamma|20:30")>
    <InlineData("France", "Le Havre", "Gaumont Docks Vauban", "Le Film Bêta|17:45")>
    <InlineData("New Zealand", "Palmerston North", "Downtown Cinemas", "Film Gamma|7:15pm")>
    <InlineData("Norway", "Mo i Rana", "Fram Kino", "Nordlys|19:30")>
    <InlineData("South Africa", "Cape Town", "Canal Walk", "Film Alpha|14:30")>
    <InlineData("Croatia", "Slavonski Brod", "Kino Urania", "Dva pekara|20:15")>
    Public Sub CityWithSpaceOrAccentFindsItsTheaterAndShowtimes(country As String, city As String, theater As String, showing As String)
        ' With no active names given, the first value is empty and the city's only cinema is the
        ' second.
        Assert.Equal({"", theater}, UpdateCountry(country, city, ""))
        ' Each row is cut to cinema, film and times by dropping field 1, the date, so one
        ' expectation fits every country's date format.
        Dim found As String() = Rows(Showtimes(country, city, theater, "NumberOfDays=1")).Select(Function(r) r.Split("|"c)).Select(Function(p) p(0) & "|" & p(2) & "|" & p(3)).ToArray()
        Assert.Equal({theater & "|" & showing}, found)
    End Sub
End Class

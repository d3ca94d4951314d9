Imports ixnerel

Public Class SwedenTests
    <Fact>
    Public Sub UpdateTheatersThroughTheSoapService()
        ' The arrays are compared element by element, so both the order and the number of returned
        ' entries matter.
        Assert.Equal({"Zita", "Filmstaden Sergel|Grand"}, UpdateCountry("Sweden", "Stockholm", "Zita|Gamla Bion"))
    End Sub

    <Fact>
    Public Sub ShowtimesAndFilmDetailsForTwoDays()
        ' Both labels are built once, so that every expected row below uses the same day text that
        ' Label produces.
        Dim d0 As String = Label(0), d1 As String = Label(1)
        Dim library As MediaLibrary = Showtimes("Sweden", "Stockholm", "Filmstaden Sergel|Zita", "NumberOfDays=2")
        ' The expected rows are grouped by day first and then by theater, each row being
        ' theater|day label|title|comma-separated times.
        Assert.Equal({"Filmstaden Sergel|" & d0 & "|Filmen Alfa|18:30,21:00", "Filmstaden Sergel|" & d0 & "|Filmen Beta|16:00", "Zita|" & d0 & "|Filmen Beta|19:00",
                      "Filmstaden Sergel|" & d1 & "|Filmen Alfa|20:00", "Filmstaden Sergel|" & d1 & "|Filmen Beta|16:15", "Zita|" & d1 & "|Filmen Beta|17:30"}, Rows(library))
        ' The nine keys are looked up in this order and joined with "|", so one assertion checks
        ' every detail; for example, "Runtime" must give "112 min".
        Assert.Equal("Film Alpha|2026-03-05|Anna Regie|Drama|112 min|SF Studios|11 år|A lighthouse keeper finds a letter that was never sent.|Ben Acteur, Carla Speler",
                     String.Join("|", From t In {"Alias", "ReleaseDate", "Director", "Genre", "Runtime", "Distributor", "Rating", "PlotSummary", "Actors"} Select library.GetMediaValue("Filmen Alfa", t)))
    End Sub

    <Fact>
    Public Sub PostersAndTrailersFromSF()
        Dim library As MediaLibrary = Showtimes("Sweden", "Stockholm", "Zita", "NumberOfDays=1", "PosterQuality=Low", "TrailerQuality=Low")
        Dim trailer As String = library.GetMediaValue("Filmen Beta", "location")
        Assert.Equal("http://www.sf.se/sfmedia/external/mediafiles/bilder/filmer/23456/23456_105_150.jpg", library.GetMediaValue("Filmen Beta", "image"))
        Assert.EndsWith("trailers\Filmen Beta.flv", trailer)
        ' FileInfo.Length throws if the file is absent, so a trailer that was not downloaded fails
        ' here with an exception.
        Assert.True(New FileInfo(trailer).Length > 5000)
        Assert.Equal("Yes", library.GetMediaValue("Filmen Beta", "Trailer"))
    End Sub

    ''' <summary>"Filmen Alfa 2" comes first in the listing: "Filmen Alfa" keeps its own times and details.</summary>
    <Fact>
    Public Sub TitleThatStartsAnEarlierTitle()
        Dim library As MediaLibrary = Showtimes("Sweden", "Uppsala", "Fyrisbiografen", "NumberOfDays=1")
        Assert.Equal({"Fyrisbiografen|" & Label(0) & "|Filmen Alfa 2|20:00", "Fyrisbiografen|" & Label(0) & "|Filmen Alfa|18:00"}, Rows(library))
        ' The two aliases must differ, so a title whose name begins another title's name keeps its
        ' own details.
        Assert.Equal({"Film Alpha", "Nordlys"}, {library.GetMediaValue("Filmen Alfa", "Alias"), library.GetMediaValue("Filmen Alfa 2", "Alias")})
    End Sub

    Private Function Label(offset As Integer) As String
        ' DayOfWeek numbers Sunday as 0, which matches the array's first entry "Søndag"; an offset
        ' that lands on a Saturday gives index 6, "Lørdag".
        Return Day(offset, "dd.MM.yyyy") & " - " & {"Søndag", "Mandag", "Tirsdag", "Onsdag", "Torsdag", "Fredag", "Lørdag"}(Date.Today.AddDays(offset).DayOfWeek)
    End Function
End Class

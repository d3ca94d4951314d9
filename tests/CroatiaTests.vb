Imports ixnerel

Public Class CroatiaTests
    <Fact>
    Public Sub UpdateTheatersReadsTheLatin2CinemaList()
        ' Kino Zatvoreno is dropped, and the other two come back in the second value, with the š
        ' of Tuškanac intact from the Latin-2 cinema list.
        Assert.Equal({"Kino Europa", "CineStar Arena|Kino Tuškanac"}, UpdateCountry("Croatia", "Zagreb", "Kino Europa|Kino Zatvoreno"))
    End Sub

    <Fact>
    Public Sub ShowtimesAndFilmDetailsForTwoDays()
        Dim d0 As String = Label(0), d1 As String = Label(1)
        Dim library As MediaLibrary = Showtimes("Croatia", "Zagreb", "CineStar Arena|Kino Europa", "NumberOfDays=2")
        ' One film's times on one day can come back as a single string such as "16:00 20:30,
        ' 18:00"; dates are the labels built by Label.
        Assert.Equal({"CineStar Arena|" & d0 & "|Čuvar svjetionika|16:00 20:30, 18:00", "CineStar Arena|" & d0 & "|Dva pekara|16:45", "Kino Europa|" & d0 & "|Dva pekara|19:15",
                      "CineStar Arena|" & d1 & "|Čuvar svjetionika|19:00", "CineStar Arena|" & d1 & "|Dva pekara|16:45", "Kino Europa|" & d1 & "|Dva pekara|21:00"}, Rows(library))
        ' Details are stored under the Croatian title, Alias holds the other title, and
        ' ReleaseDate keeps the day.month.year form with dots.
        Assert.Equal("Film Alpha|tt0100001|A lighthouse keeper finds a letter that was never sent.|Drama, u boji|05.03.2026|Anna Regie|Ben Acteur, Carla Speler",
                     String.Join("|", From t In {"Alias", "IMDB", "PlotSummary", "Genre", "ReleaseDate", "Director", "Actors"} Select library.GetMediaValue("Čuvar svjetionika", t)))
    End Sub

    ''' <summary>Cinemas listed without " - City" keep their whole names.</summary>
    <Fact>
    Public Sub UpdateTheatersKeepsNamesWithoutADash()
        ' Kino Rijeka stays active, and Art Kino Rijeka comes back as the second value with its
        ' whole name.
        Assert.Equal({"Kino Rijeka", "Art Kino Rijeka"}, UpdateCountry("Croatia", "Rijeka", "Kino Rijeka"))
    End Sub

    ''' <summary>The film line "genre, u boji, year, N minuta" gives every genre part and the runtime.</summary>
    <Fact>
    Public Sub GenresAndRuntimeFromTheWholeFilmLine()
        Dim library As MediaLibrary = Showtimes("Croatia", "Zagreb", "CineStar Arena", "NumberOfDays=1")
        ' Genre keeps ", u boji", and Runtime is the minute count as bare digits.
        Assert.Equal({"Drama, u boji", "112", "Komedija, u boji", "95"},
                     {library.GetMediaValue("Čuvar svjetionika", "Genre"), library.GetMediaValue("Čuvar svjetionika", "Runtime"), library.GetMediaValue("Dva pekara", "Genre"), library.GetMediaValue("Dva pekara", "Runtime")})
    End Sub

    Private Function Label(offset As Integer) As String
        ' Builds the day label the Croatian page uses: DayOfWeek counts Sunday as 0, so if today
        ' is a Friday, Label(1) is tomorrow's dd.MM.yyyy date followed by " - Subota".
        Return Day(offset, "dd.MM.yyyy") & " - " & {"Nedjelja", "Ponedjeljak", "Utorak", "Srijeda", "Četvrtak", "Petak", "Subota"}(Date.Today.AddDays(offset).DayOfWeek)
    End Function
End Class

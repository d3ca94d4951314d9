Imports ixnerel

Public Class SouthAfricaTests
    <Fact>
    Public Sub UpdateTheatersListsTheAreasCinemasFromThePost()
        Assert.Equal({"Musgrave", "Gateway|Suncoast"}, UpdateCountry("South Africa", "Durban", "Musgrave|Ster Kinekor Gone"))
    End Sub

    ''' <summary>Each day POSTs for the cinema list: with the responses left open the third request stalls.</summary>
    <Fact>
    Public Sub ShowtimesAndFilmDetailsForTwoDays()
        Dim d0 As String = Label(0), d1 As String = Label(1)
        Dim library As MediaLibrary = Showtimes("South Africa", "Durban", "Gateway|Musgrave", "NumberOfDays=2")
        Assert.Equal({"Gateway|" & d0 & "|Film Alpha|12:00 15:00", "Gateway|" & d0 & "|Film Beta|18:30", "Musgrave|" & d0 & "|Film Beta|17:00",
                      "Gateway|" & d1 & "|Film Alpha|13:00", "Gateway|" & d1 & "|Film Beta|20:45", "Musgrave|" & d1 & "|Film Beta|19:30"}, Rows(library))
        Assert.Equal("Ben Acteur, Carla Speler|Anna Regie|112 mins|Drama|PG|05 Mar 2026",
                     String.Join("|", From t In {"Actors", "Director", "Runtime", "Genre", "Rating", "ReleaseDate"} Select library.GetMediaValue("Film Alpha", t)))
    End Sub

    ''' <summary>A cinema page that links its films by site path: the film page is fetched from the site's host.</summary>
    <Fact>
    Public Sub FilmDetailsThroughASitePathLink()
        Dim library As MediaLibrary = Showtimes("South Africa", "Johannesburg", "Rosebank", "NumberOfDays=1")
        Assert.Equal({"Rosebank|" & Label(0) & "|Film Gamma|19:45"}, Rows(library))
        Assert.Equal("Greta Beeld|128 mins|R", String.Join("|", From t In {"Director", "Runtime", "Rating"} Select library.GetMediaValue("Film Gamma", t)))
    End Sub

    Private Function Label(offset As Integer) As String
        Return Day(offset, "dd.MM.yyyy") & " - " & Date.Today.AddDays(offset).DayOfWeek.ToString().Substring(0, 3)
    End Function
End Class

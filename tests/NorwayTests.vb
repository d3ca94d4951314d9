''' <summary>
''' Checks the Norway source: updating Oslo keeps Saga active, moves Colosseum to Inactive and drops
''' the Bergen theater. Each day's rows carry only that day's showings, and a film's director and
''' runtime come from its own page even when one title begins another.
''' </summary>
Public Class NorwayTests
    <Fact>
    Public Sub UpdateTheatersDropsScreenNumbersAndOtherCities()
        Assert.Equal({"Saga", "Colosseum"}, UpdateCountry("Norway", "Oslo", "Saga|Bergen Kino"))
    End Sub

    <Fact>
    Public Sub EachDayHoldsOnlyItsOwnShowtimesAndDetailsComeThroughServerXmlHttp()
        Dim library = Showtimes("Norway", "Oslo", "Colosseum|Saga", "NumberOfDays=2")
        Dim d0 As String = Label(0), d1 As String = Label(1)
        Dim expected As String() = {"Colosseum|" & d0 & "|Film Alpha|18:00, 20:30", "Saga|" & d0 & "|Nordlys|19:00",
                                    "Colosseum|" & d1 & "|Film Alpha|21:15", "Colosseum|" & d1 & "|Nordlys|17:00"}
        Assert.Equal(expected, Rows(library))
        Assert.Equal("Ola Nordmann", library.GetMediaValue("Nordlys", "Director"))
        Assert.Equal("1 t 44 min", library.GetMediaValue("Nordlys", "Runtime"))
    End Sub

    ''' <summary>"Nordlys 2" is listed before "Nordlys" that day: each title keeps its own film page.</summary>
    <Fact>
    Public Sub TitleThatBeginsAnotherTitleGetsItsOwnDetails()
        Dim library = Showtimes("Norway", "Trondheim", "Nova", "NumberOfDays=3")
        ' Both titles show only on the third day, in listing order.
        Assert.Equal({"Nova|" & Label(2) & "|Nordlys 2|18:15", "Nova|" & Label(2) & "|Nordlys|20:45"}, Rows(library))
        Assert.Equal("Siri Fjell", library.GetMediaValue("Nordlys 2", "Director"))
        Assert.Equal("Ola Nordmann", library.GetMediaValue("Nordlys", "Director"))
    End Sub

    ''' <summary>The site's date label: "15.12.2026 - Tirsdag".</summary>
    Private Function Label(offset As Integer) As String
        ' The names are indexed by DayOfWeek, with Sunday as 0, so the array starts with Sunday's
        ' name.
        Return Day(offset, "dd.MM.yyyy - ") & {"Søndag", "Mandag", "Tirsdag", "Onsdag", "Torsdag", "Fredag", "Lørdag"}(Date.Today.AddDays(offset).DayOfWeek)
    End Function
End Class

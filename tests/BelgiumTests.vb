''' <summary>
''' Checks the Belgian listings for Gent and Hasselt. The theater update should keep only the listed
''' active cinemas. Showtimes should give one row per cinema, date, film and times, for today and
''' tomorrow.
''' </summary>
Public Class BelgiumTests
    <Fact>
    Public Sub UpdateTheatersKeepsListedActiveTheatersOnly()
        ' Of the two active names given, only Sphinx comes back first; Studio Skoop is dropped and
        ' Kinepolis Gent comes back as the second value.
        Assert.Equal({"Sphinx", "Kinepolis Gent"}, UpdateCountry("Belgium", "Gent", "Sphinx|Studio Skoop"))
    End Sub

    <Fact>
    Public Sub ShowtimesPerTheaterUpToTheCutoff()
        Dim d0 As String = Day(0, "MM/dd/yyyy"), d1 As String = Day(1, "MM/dd/yyyy")
        Dim expected As String() = {"Kinepolis Gent|" & d0 & "|Film Alpha|14:00 20:15", "Kinepolis Gent|" & d1 & "|Film Alpha|20:15",
                                    "Kinepolis Gent|" & d0 & "|Film Beta|16:30", "Sphinx|" & d0 & "|Film Gamma|19:00", "Sphinx|" & d1 & "|Film Beta|21:30"}
        ' Dates are month first, and Kinepolis Gent has two times for Film Alpha today but only
        ' one tomorrow.
        Assert.Equal(expected, Rows(Showtimes("Belgium", "Gent", "Kinepolis Gent|Sphinx", "NumberOfDays=2")))
    End Sub

    <Fact>
    Public Sub FilmWithAnEmptyTimesTableGetsNoShowings()
        ' Liberty's second film and Vendome's first have only yesterday's showing, so their times tables have no rows.
        Dim d0 As String = Day(0, "MM/dd/yyyy")
        Assert.Equal({"Liberty|" & d0 & "|Film Beta|20:00", "Vendome|" & d0 & "|Film Alpha|15:00"}, Rows(Showtimes("Belgium", "Hasselt", "Liberty|Vendome")))
    End Sub
End Class

' Stand-in for www.kamo.hr (Croatia): the list of all cinemas, each cinema's programme for a day
' (i_days=1 is today) and each film's page, all in ISO-8859-2 (KamoCroatiaTheaterList, KamoCroatia).
' A cinema whose name already ends with its city is listed without " - City".
Module Kamo
    Private Const HOST As String = "www.kamo.hr"
    Private ReadOnly asMonths As String() = {"siječanj", "veljača", "ožujak", "travanj", "svibanj", "lipanj", "srpanj", "kolovoz", "rujan", "listopad", "studeni", "prosinac"}

    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> HOST Then Return Nothing
        Dim country As XElement = ask.Country("Croatia")
        Dim latin2 As Encoding = Encoding.GetEncoding("iso-8859-2")
        If ask.IsAt(HOST, "/pls/ci/cinema.cinema") AndAlso ask.Query("i_cinema_id") = "-1" Then
            Dim rows As New StringBuilder()
            For Each t In country...<theater>
                rows.Append("<br /><span class=""btxt""><a href=""/pls/ci/cinema.cinema_program?i_cinema_id=" & t.@id & """>" & t.@name & If(t.@name.EndsWith(t.Parent.@name), "", " - " & t.Parent.@name) & "</a></span>" & vbLf)
            Next
            Return WebAnswer.Html("<html><body>" & vbLf & rows.ToString() & "</body></html>", latin2)
        End If
        Dim theater As XElement = country...<theater>.FirstOrDefault(Function(t) ask.IsAt(HOST, "/pls/ci/cinema.cinema_program") AndAlso ask.Query("i_cinema_id") = t.@id)
        Dim days As Integer
        If theater IsNot Nothing AndAlso Integer.TryParse(ask.Query("i_days"), days) Then
            Dim cells As New StringBuilder()
            For Each s In theater.<show>.Where(Function(x) CInt(x.@day) = days - 1)
                cells.Append("<td valign=""top"">     <span class=""txt"">" & s.@times & "</span><em><span class=""btxt""><a href=""/pls/ci/film.film?i_film_id=" & s.@film & """>" &
                             ReleaseOf(country, s.@film).@title & "</a></span></em></td>")
            Next
            Return WebAnswer.Html("<html><body><h1>" & theater.@name & "</h1>" & vbLf & "<table><tr>" & cells.ToString() & "</tr></table></body></html>", latin2)
        End If
        Dim release As XElement = country.<release>.FirstOrDefault(Function(r) ask.IsAt(HOST, "/pls/ci/film.film") AndAlso ask.Query("i_film_id") = r.@film)
        If release Is Nothing Then Return Nothing
        Dim film As XElement = ask.Film(release.@film)
        Dim premiere As Date = Date.Parse(release.@date)
        Return WebAnswer.Html("<html><body><span class=""btxt"">" & release.@title & "</span><br/><span class=""txt"">(" & film.@title & ")</span>" & vbLf &
                              "<span class=""btxt"">Linkovi: <a href=""http://www.kamo.hr/pls/ci/link.imdb?i_param=" & film.@imdb.Substring(2) & """>IMDb</a></span>" & vbLf &
                              "<div class=""separator""></div><span class=""txt"">""" & film.Value & """</span>" & vbLf &
                              "<span class=""txt""> <span class=""btxt"">" & release.@genre & "</span>, u boji, " & film.@year & ", " & film.@runtime & " minuta</span><br/>" & vbLf &
                              "<span class=""txt""><span class=""btxt"">Datum premijere: </span>" & premiere.Day & ". " & asMonths(premiere.Month - 1) & " " & premiere.Year & ".</span>" & vbLf &
                              "<span class=""txt"">redatelj:&nbsp;</span>" & film.@director & "<br/><p><b>uloge: </b>" & film.@actors.Replace(", ", "<br/>") & "</span></body></html>", latin2)
    End Function

    Private Function ReleaseOf(country As XElement, film As String) As XElement
        Return country.<release>.First(Function(r) r.@film = film)
    End Function
End Module

' Stand-in for www.channel24.co.za (South Africa): the area list, the AjaxPro call that lists an
' area's cinemas, each cinema's showtimes page and each film's review page (Channel24ZATheaterList,
' Channel24ZA). A theater with links="relative" links its films by site path.
Module Channel24
    Private Const HOST As String = "www.channel24.co.za"

    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> HOST Then Return Nothing
        Dim country As XElement = ask.Country("South Africa")
        If ask.IsAt(HOST, "/Content/Movies/Showtimes/") Then
            Dim areas As String = String.Concat(country.<city>.Select(Function(c) "<option value=""" & c.@id & """>" & c.@name & "</option>"))
            Return WebAnswer.Html("<html><body><select id=""area""><option value="""">Area...</option>" & vbLf & areas & "</select></body></html>")
        End If
        If ask.IsAt(HOST, "/ajaxpro/TwentyFour.Sites.Channel.Code.MovieCinemaManagerAjax,ChannelSite.ashx") Then
            Dim body As String = Encoding.ASCII.GetString(ask.Body)
            Dim area As XElement = country.<city>.FirstOrDefault(Function(c) body = "{""RegionId"":""" & c.@id & """}")
            If area Is Nothing OrElse Not ask.Headers.ContainsKey("X-AjaxPro-Method") OrElse ask.Headers("X-AjaxPro-Method") <> "GetListForRegion" Then Return Nothing
            Dim options As String = String.Concat(area.<theater>.Select(Function(t) "<option value='" & t.@id & "'>" & t.@name & "</option>"))
            Return WebAnswer.Html("{""value"":""" & options & """,""success"":true}", Encoding.ASCII)
        End If
        Dim theater As XElement = country...<theater>.FirstOrDefault(Function(t) ask.IsAt(HOST, "/Content/Movies/Showtimes") AndAlso ask.Query("CinemaId") = t.@id)
        If theater IsNot Nothing Then
            Dim page As New StringBuilder("<html><body>" & vbLf)
            For Each group In theater.<show>.GroupBy(Function(s) s.@film)
                Dim url As String = If(theater.@links = "relative", "", "http://" & HOST) & "/Content/Movies/" & group.Key
                page.Append("<div class=""movie""><a href=""" & url & """><img src=""/p.jpg"" /></a>    <h5><a href=""" & url & """>" & ask.Film(group.Key).@title &
                            "</a></h5><span class=""links""><a href=""" & url & "/Review"">Review</a></span><div class=""times"">")
                For Each s In group
                    page.Append("<div class=""day"">" & WebAsk.Day(s.@day).ToString("ddd d MMM", Globalization.CultureInfo.InvariantCulture) & "</div>" & s.@times & " ")
                Next
                page.Append("&nbsp;</div>            <div class=""clear""></div></div>" & vbLf)
            Next
            Return WebAnswer.Html(page.ToString() & "</body></html>")
        End If
        Dim release As XElement = country.<release>.FirstOrDefault(Function(r) ask.IsAt(HOST, "/Content/Movies/" & r.@film & "/Review"))
        If release Is Nothing Then Return Nothing
        Dim film As XElement = ask.Film(release.@film)
        Return WebAnswer.Html("<html><body><h1>" & film.@title & "</h1><div class=""reviews"">" & film.Value & "</div>" & vbLf &
                              "<dl><dt>Cast</dt><dd>" & film.@actors & "</dd><dt>Director</dt><dd>" & film.@director & "</dd><dt>Running Time</dt><dd>" & film.@runtime &
                              " mins</dd><dt>Genre</dt><dd>" & film.@genre & "</dd><dt>Age Restric.</dt><dd>" & film.@rating & "</dd><dt>Release Date</dt><dd>" &
                              Date.Parse(release.@date).ToString("dd MMM yyyy", Globalization.CultureInfo.InvariantCulture) & "</dd></dl></body></html>")
    End Function
End Module

' Stand-in for www.bioguiden.se (Sweden): the BioGuiden.asmx SOAP service (GetCities and
' GetTheatreList, called through ixnerel's BioguidenSvc client), a city's film list for a day and
' each film's page with its showtimes in that city (BioGuidenSwedenTheaterList, BioGuidenSweden).
Module Bioguiden
    Private Const HOST As String = "www.bioguiden.se"

    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> HOST Then Return Nothing
        Dim country As XElement = ask.Country("Sweden")
        If ask.IsAt(HOST, "/BioGuiden.asmx") AndAlso ask.Method = "POST" Then
            Dim action As String = If(ask.Headers.ContainsKey("SOAPAction"), ask.Headers("SOAPAction").Trim(""""c), "")
            Dim result As String
            If action = "http://tempuri.org/GetCities" Then
                result = "<GetCitiesResponse xmlns=""http://tempuri.org/""><GetCitiesResult>" &
                         String.Concat(country.<city>.Select(Function(c) "<CascadingDropDownNameValue><name>" & If(c.@label, c.@name) & "</name><value>" & c.@id &
                                                                           "</value><isDefaultValue>false</isDefaultValue></CascadingDropDownNameValue>")) & "</GetCitiesResult></GetCitiesResponse>"
            ElseIf action = "http://tempuri.org/GetTheatreList" Then
                result = "<GetTheatreListResponse xmlns=""http://tempuri.org/""><GetTheatreListResult>" &
                         String.Concat(country...<theater>.Select(Function(t) "<string>" & t.@name & " i " & t.Parent.@name & "</string>")) & "</GetTheatreListResult></GetTheatreListResponse>"
            Else
                Return Nothing
            End If
            Return WebAnswer.Xml("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & result & "</soap:Body></soap:Envelope>")
        End If
        Dim city As XElement = country.<city>.FirstOrDefault(Function(c) c.@id = ask.Query("cityid"))
        If city Is Nothing Then Return Nothing
        If ask.IsAt(HOST, "/biorummet.aspx") Then
            Dim d As Date
            If Not Date.TryParseExact(ask.Query("date"), "MM-dd-yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return Nothing
            Dim page As New StringBuilder("<html><body>" & vbLf)
            For Each id In city...<show>.Where(Function(s) WebAsk.Day(s.@day) = d).Select(Function(s) s.@film).Distinct()
                page.Append("<div class=""resultat clearfix""><h2><a href=""#"" class=""toggle"">" & Title(country, id) & "</a></h2><ul><li class=""fourth""><a href=""film.aspx?id=" &
                            id & "&cityid=" & city.@id & """>Mer om filmen</a></li></ul></div>" & vbLf)
            Next
            Return WebAnswer.Html(page.ToString() & "</body></html>")
        End If
        Dim release As XElement = country.<release>.FirstOrDefault(Function(r) ask.IsAt(HOST, "/film.aspx") AndAlso r.@film = ask.Query("id"))
        If release Is Nothing Then Return Nothing
        Dim film As XElement = ask.Film(release.@film)
        Dim times As New StringBuilder()
        For Each s In city...<show>.Where(Function(x) x.@film = film.@id)
            For Each t In s.@times.Split(" "c)
                times.Append("<li>" & WebAsk.Day(s.@day).ToString("yyyy-MM-dd") & " " & t & " " & s.Parent.@name & " <a href=""#"">Boka</a></li>")
            Next
        Next
        Return WebAnswer.Html("<html><body><h1>" & Title(country, film.@id) & "</h1><!-- begin imageGallery/Trailer --><!-- end imageGallery -->" & vbLf &
                              "<!-- begin oversikt --><h3>Filminformation</h3><p>" & film.Value & "</p>" & vbLf &
                              "<ul><li><strong>Originaltitel</strong> - " & film.@title & "</li><li><strong>Premiärdatum</strong> - " & release.@date & "</li><li><strong>Regi</strong> - " & film.@director &
                              "</li><li><strong>Genre</strong> - " & film.@genre & "</li><li><strong>Speltid</strong> - " & film.@runtime & " min</li><li><strong>Distributör</strong> - " & release.@distributor &
                              "</li><li><strong>Från</strong> " & release.@rating & "</li></ul>" & vbLf & "<p><strong>I rollerna:</strong><br />" & film.@actors & "</p>" & vbLf &
                              "<span id=""Forestallningar_MovieListUpdatePanel""><ul>" & times.ToString() & "</ul></span>" & vbLf & "<!-- end oversikt --></body></html>")
    End Function

    ''' <summary>The film's Swedish title.</summary>
    Private Function Title(country As XElement, film As String) As String
        Return country.<release>.First(Function(r) r.@film = film).@title
    End Function
End Module

' Stand-in for Google's showtimes pages (www.google.com, www.google.ca, www.google.co.uk /movies,
' for the United States, Canada and the United Kingdom): a location's theaters with their films,
' IMDB links and times for one day, a page at a time (GoogleNorthAmericaUKTheaterList,
' GoogleNorthAmericaUK). A country's "pagesize" attribute sets the theaters per page (else 10).
Module GoogleMovies
    Public Function Answer(ask As WebAsk) As WebAnswer
        Dim countries As New Dictionary(Of String, String) From {{"www.google.com", "United States"}, {"www.google.ca", "Canada"}, {"www.google.co.uk", "United Kingdom"}}
        If ask.Path <> "/movies" OrElse Not countries.ContainsKey(ask.Host) Then Return Nothing
        Dim country As XElement = ask.Country(countries(ask.Host))
        ' "near" is the location followed by the country: "10001 USA", "London W1 UK".
        Dim near As String = ask.Query("near")
        Dim place As String = near.Substring(0, Math.Max(near.LastIndexOf(" "c), 0))
        Dim day As Integer = CInt(ask.Query("date")), start As Integer = CInt(ask.Query("start"))
        Dim size As Integer = CInt(If(country.@pagesize, "10"))
        ' Only the theaters with showings on that day are listed.
        Dim theaters = (From c In country.<city> Where String.Equals(c.@name, place, StringComparison.OrdinalIgnoreCase)
                        From t In c.<theater> Where t.<show>.Any(Function(s) CInt(s.@day) = day) Select t).ToList()
        Dim page As New StringBuilder("<html><body><table>" & vbLf)
        For Each t In theaters.Skip((start \ 10) * size).Take(size)
            page.Append("<tr valign=top><td colspan=4><b dir=ltr>" & t.@name & "</b><br>" & t.@address & "</td></tr>" & vbLf & "<tr>")
            For Each s In t.<show>.Where(Function(x) CInt(x.@day) = day)
                Dim f As XElement = ask.Film(s.@film)
                Dim imdb As String = If(f.@imdb Is Nothing, "", " - <a href=""/url?q=http://www.imdb.com/title/" & f.@imdb & "/"">IMDb</a>")
                page.Append("<td><font><b dir=ltr>" & f.@title & "</b><br>" & CInt(f.@runtime) \ 60 & "hr " & CInt(f.@runtime) Mod 60 & "min - Rated " & f.@rating & imdb & "<br>" & s.@times & "</font></td>")
            Next
            page.Append("</tr><tr>" & vbLf)
        Next
        page.Append("</table>" & vbLf)
        If theaters.Count > (start \ 10 + 1) * size Then
            page.Append("<a href=""/movies?near=" & Uri.EscapeDataString(near) & "&date=" & day & "&start=" & start + 10 & """>Next</a>" & vbLf)
        End If
        Return WebAnswer.Html(page.ToString() & "</body></html>")
    End Function
End Module

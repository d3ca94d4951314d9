' Stand-in for www.cinebel.be (Belgium): the list of all theaters and each theater's page
' (CinebelBETheaterList, CinebelBE).
Module Cinebel
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> "www.cinebel.be" Then Return Nothing
        Dim country As XElement = ask.Country("Belgium")
        If ask.IsAt("www.cinebel.be", "/nl/film/alle-bioscopen/") Then
            Dim rows As New StringBuilder()
            For Each t In country...<theater>
                rows.Append("<tr><td class=""theatre""><a href=""/nl/bioscoop/" & t.@id & """>" & t.@name & "</a></td><td class=""city"">" & t.Parent.@name & "</td></tr>" & vbLf)
            Next
            Return WebAnswer.Html("<html><body><table>" & vbLf & rows.ToString() & "</table></body></html>")
        End If
        Dim theater As XElement = country...<theater>.FirstOrDefault(Function(t) ask.Path = "/nl/bioscoop/" & t.@id)
        If theater Is Nothing Then Return Nothing
        Dim page As New StringBuilder("<html><body><p id=""theatre_intro"" class=""top_Separation"">" & theater.@name & "</p>" & vbLf)
        For Each group In theater.<show>.GroupBy(Function(s) s.@film)
            Dim n As Integer = Array.IndexOf(country.Parent.<film>.Select(Function(f) f.@id).ToArray(), group.Key) + 101
            page.Append("<div id=""movieID_" & n & """><a id=""anchor" & n & """ name=""m" & n & """>" & ask.Film(group.Key).@title.Replace("&", "&amp;") & "</a>" & vbLf & "<table><tbody>" & vbLf)
            ' The site lists today onward: a film whose showings are past keeps its block, with no rows.
            For Each s In group.Where(Function(x) CInt(x.@day) >= 0)
                Dim d As Date = WebAsk.Day(s.@day)
                page.Append("<tr><td>" & d.ToString("ddd") & "</td><td>" & d.ToString("yyyy-MM-dd") & "</td><td>" & s.@info & "</td><td>" & s.@times & "</td></tr>" & vbLf)
            Next
            page.Append("</tbody></table></div>" & vbLf)
        Next
        Return WebAnswer.Html(page.ToString() & "</body></html>")
    End Function
End Module

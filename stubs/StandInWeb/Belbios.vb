' Stand-in for www.belbios.nl (the Netherlands): the city and cinema select page and each cinema's
' agenda for one weekday (BelbiosNLTheaterList, BelbiosNL).
Module Belbios
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> "www.belbios.nl" Then Return Nothing
        Dim country As XElement = ask.Country("Netherlands")
        Dim city As XElement = country.<city>.FirstOrDefault(Function(c) c.@id = ask.Query("city"))
        If ask.IsAt("www.belbios.nl", "/select.php") Then
            ' Options carry no </option> and nothing between them, as the class reads them.
            Dim page As New StringBuilder("<html><body><form name=""select"">" & vbLf & "<select name=""city""><option value=""-1"">Kies een stad")
            For Each c In country.<city>
                page.Append("<option value=""" & c.@id & """" & If(c Is city, " selected", "") & ">" & c.@name)
            Next
            page.Append("</select>" & vbLf & "<select name=""cinema""><option value=""-1"">Kies een bioscoop")
            If city IsNot Nothing Then
                For Each t In city.<theater>
                    page.Append("<option value=""" & t.@id & """>" & t.@name)
                Next
            End If
            Return WebAnswer.Html(page.ToString() & "</select>" & vbLf & "</form></body></html>")
        End If
        If Not ask.IsAt("www.belbios.nl", "/agenda.php") OrElse city Is Nothing Then Return Nothing
        Dim theater As XElement = city.<theater>.FirstOrDefault(Function(t) t.@id = ask.Query("cinema"))
        If theater Is Nothing Then Return Nothing
        ' The day parameter is a weekday, Monday = 0; the agenda shows the coming week from today.
        Dim offset As Integer = (CInt(Val(ask.Query("day"))) - (CInt(Date.Today.DayOfWeek) + 6) Mod 7 + 7) Mod 7
        Dim rows As New StringBuilder()
        Dim zaal As Integer = 0
        For Each s In theater.<show>.Where(Function(x) CInt(x.@day) = offset)
            zaal += 1
            rows.Append("<tr><td>" & zaal & "</td><td><a href=""film.php?id=" & s.@film & """>" & ask.Film(s.@film).@title & s.@version & "</a></td><td>" & s.@times.Replace(" ", "<br />") & "</td></tr>" & vbLf)
        Next
        Return WebAnswer.Html("<html><head><title>Agenda " & theater.@name & "</title></head><body>" & vbLf & "<table>" & vbLf &
                              "<tr><td>Zaal</td><td>Film</td><td>Tijden</td></tr>" & vbLf & rows.ToString() & "</table></body></html>")
    End Function
End Module

' Stand-in for www.kino.de (Germany), in ISO-8859-1: the city links, a city's theater select, a
' theater's program per day (a weekday's two letters for later days), and a film's page, credits
' page, trailer page, trailer XML, trailer file and poster (KinoGermanyTheaterList, KinoGermany).
Module Kino
    Private ReadOnly WeekDays As String() = {"so", "mo", "di", "mi", "do", "fr", "sa"}

    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> "www.kino.de" Then Return Nothing
        Dim country As XElement = ask.Country("Germany")
        If ask.IsAt("www.kino.de", "/kinoprogramm/") Then
            Return Page(String.Concat(country.<city>.Select(Function(c) "<a href=""/kinoprogramm/stadt/" & c.@id & "/"">" & c.@name & "</a>" & vbLf)))
        End If
        Dim city As XElement = country.<city>.FirstOrDefault(Function(c) ask.Path = "/kinoprogramm/stadt/" & c.@id & "/")
        If city IsNot Nothing Then
            Return Page("<select name=""kino""><option value="""">Bitte Kino wählen</option>" & vbLf &
                        String.Concat(city.<theater>.Select(Function(t) "<option value=""" & Code(t) & """>" & t.@name & "</option>")) & "</select>")
        End If
        For Each t In country...<theater>
            For d As Integer = 0 To 7
                If ask.Path = "/kinoprogramm/" & Code(t) & If(d = 0, "", WeekDays(WebAsk.Day(d).DayOfWeek) & "/") Then Return Program(ask, t, d)
            Next
        Next
        For Each f In ask.Listings.<film>
            Dim n As Integer = Number(f)
            Select Case ask.Path
                Case "/kinofilm/" & f.@id & "/" & n & ".html"
                    Return Page("<h1>" & f.@title & "</h1>" & vbLf & "<table><tr><td width=""120"" style=""padding-right: 3px;""><img src=""http://www.kino.de/poster/" & n & ".jpg"" /></td>" & vbLf &
                                "<td><span style=""line-height: 15px;"">" & f.Value & "</span></td></tr></table>" & vbLf &
                                "<table style=""border: none; width: 100%;"" cellpadding=""0"" cellspacing=""0""><tr><td><strong>" & f.@genre & "</strong><br />" & f.@year & " - " & f.@runtime & " min.</td></tr></table>")
                Case "/kinofilm/" & f.@id & "/credits/" & n & ".html"
                    Return Page("<table><tr><td colspan=""2"" class=""headlinewhite"">Cast<br /></td></tr>" & vbLf &
                                String.Concat(f.@actors.Split({", "}, StringSplitOptions.None).Select(Function(a) "<tr class=""row""><td>Darsteller</td><td>" & a & "</td></tr>" & vbLf)) &
                                "</table><br />" & vbLf & "<table><tr><td>Regie&nbsp;</td><td>" & f.@director & "</td></tr></table>")
                Case "/kinofilm/" & f.@id & "/trailer/" & n & ".html"
                    Return Page("<script>flashvars.initItemXML = ""http://www.kino.de/trailerxml/" & n & ".xml"";</script>")
                Case "/trailerxml/" & n & ".xml"
                    Return WebAnswer.Xml("<item><url>http://www.kino.de/trailer/" & n & ".flv</url></item>")
                Case "/trailer/" & n & ".flv"
                    Return WebAnswer.Movie(f.@title)
                Case "/poster/" & n & ".jpg"
                    Return WebAnswer.Jpeg()
            End Select
        Next
        Return Nothing
    End Function

    ''' <summary>A theater's program for one day: each film's linked title in its div, then its times.</summary>
    Private Function Program(ask As WebAsk, theater As XElement, day As Integer) As WebAnswer
        Dim html As New StringBuilder("<h1>" & theater.@name & "</h1>" & vbLf & "<div id=""tabProgram"">" & vbLf)
        For Each s In theater.<show>.Where(Function(x) CInt(x.@day) = day)
            Dim f As XElement = ask.Film(s.@film)
            html.Append("<div style=""float:left; width:344px; padding-top:5px;""><a href=""/kinofilm/" & f.@id & "/" & Number(f) & ".html"">" & f.@title & "</a></div>" & vbLf &
                        "<div class=""times"">" & s.@times.Replace(" ", " | ") & "</div>" & vbLf)
        Next
        Return Page(html.ToString() & "</div>" & vbLf & "<div id=""tabWay"">Anfahrt</div>")
    End Function

    Private Function Code(theater As XElement) As String
        Return theater.Parent.@id & "/" & theater.@id & "/"
    End Function

    Private Function Number(film As XElement) As Integer
        Return film.ElementsBeforeSelf("film").Count() + 1001
    End Function

    Private Function Page(body As String) As WebAnswer
        Return WebAnswer.Html("<html><body>" & vbLf & body & vbLf & "</body></html>", Encoding.GetEncoding(28591))
    End Function
End Module

' Stand-in for www.biosagenda.nl (posters for Belgium and the Netherlands): the film index, each
' film's page and its poster image (BiosAgendaPosters).
Module BiosAgenda
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> "www.biosagenda.nl" Then Return Nothing
        If ask.IsAt("www.biosagenda.nl", "/index.php") AndAlso ask.Query("action") = "filmindex" Then
            Dim index As New StringBuilder("<html><body><form name=""filmindex"" method=""get"" action=""index.php"">" & vbLf)
            For Each f In ask.Listings.<film>
                index.Append("<a href=""film.php?id=" & f.@id & """>" & f.@title & "</a><br>" & vbLf)
            Next
            Return WebAnswer.Html(index.ToString() & "</FORM></body></html>")
        End If
        Dim film As XElement = ask.Listings.<film>.FirstOrDefault(Function(f) f.@id = ask.Query("id"))
        If film Is Nothing Then Return Nothing
        If ask.IsAt("www.biosagenda.nl", "/film.php") Then
            Return WebAnswer.Html("<html><body><h1>" & film.@title & "</h1>" & vbLf & "<img src=""http://www.biosagenda.nl/film_image.php?id=" & film.@id & """ alt=""""></body></html>")
        End If
        If ask.IsAt("www.biosagenda.nl", "/film_image.php") Then Return WebAnswer.Jpeg()
        Return Nothing
    End Function
End Module

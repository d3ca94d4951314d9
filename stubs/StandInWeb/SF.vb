' Stand-in for www.sf.se and its trailer host qstream-down.qbrick.com (Sweden): the film list, the
' posters and the trailers (SFPostersTrailers; the posters are fetched later by
' MediaLibrary.DownloadLinks).
Module SF
    Public Function Answer(ask As WebAsk) As WebAnswer
        If ask.Host <> "www.sf.se" AndAlso ask.Host <> "qstream-down.qbrick.com" Then Return Nothing
        Dim releases As IEnumerable(Of XElement) = ask.Country("Sweden").<release>.Where(Function(r) r.@sf IsNot Nothing)
        If ask.IsAt("www.sf.se", "/filmer") Then
            Dim options As String = String.Concat(releases.Select(Function(r) "<option value=""" & r.@sf & """>" & r.@title & "</option>" & vbLf))
            Return WebAnswer.Html("<html><body><form><select name=""filmDirect"" id=""filmDirect""><option value="""">Välj film</option>" & vbLf & options & "</select></form></body></html>")
        End If
        If releases.Any(Function(r) ask.IsAt("www.sf.se", "/sfmedia/external/mediafiles/bilder/filmer/" & r.@sf & "/" & r.@sf & "_105_150.jpg")) Then Return WebAnswer.Jpeg()
        Dim release As XElement = releases.FirstOrDefault(Function(r) ask.IsAt("qstream-down.qbrick.com", "/00206/" & r.@sf & ".swf"))
        If release Is Nothing Then Return Nothing
        Return WebAnswer.Movie(release.@title)
    End Function
End Module

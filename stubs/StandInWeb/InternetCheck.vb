' Stand-in for the internet check page that ixnerel asks for before any site (Common.InternetConnectionDetected).
Module InternetCheck
    Public Function Answer(ask As WebAsk) As WebAnswer
        If Not ask.IsAt("www.google.com", "/webhp") Then Return Nothing
        Return WebAnswer.Html("<html><body>Search</body></html>")
    End Function
End Module

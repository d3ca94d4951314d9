Public Class MyMoviesItalyTheaterList
    Inherits MyMovies_Italy_Common_Declarations
    Implements IDisposable

    Private Const DATE_URL_FORMAT As String = "yyyy-MM-dd"

    Public Sub New(ByVal Country As String, _
                   ByVal PostalOrCityLocation As String, _
                   ByVal TargetDate As DateTime, _
                   ByVal TempFolderPath As String)
        sCountry = Country
        sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, False)
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        ' The constructor builds the list, so creating this object may download the city page. A
        ' cached file for the same city and date is reused.
        CreateTheaterList()
    End Sub

    Private Function NormalizeCity(ByVal city As String) As String
        'makes the city name ready for the URL by stripping it of any funny encodings
        Return Common.CleanUpHTMLURL(city).ToLower.Replace(" ", "").Replace("'", "")
    End Function

    Private Sub CreateTheaterList()

        ' Grab Cities page for the seleted city from disk or the web
        If Not Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & Common.CleanUpFileName(sPostalOrCityLocation) & THEATER_TEMP_EXT) Then
            'http://www.mymovies.it/cinema/bologna/
            Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & Common.CleanUpFileName(sPostalOrCityLocation) & THEATER_TEMP_EXT, "http://www.mymovies.it/cinema/" & NormalizeCity(sPostalOrCityLocation), True)
        End If


        ' Get cities to extract the city page url
        Dim sTheaterName
        Dim sTheatherSection As Object = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & Common.CleanUpFileName(sPostalOrCityLocation) & THEATER_TEMP_EXT)
        Dim sTheaterHTML
        ' Each pass moves past the next theater cell marker. When no marker is left, GetSubString
        ' gives N/A and the loop exits after that final pass.
        While True

            'before final
            sTheatherSection = Common.GetSubString(sTheatherSection, "; text-align:left; font-size:90%;"">", "")

            'Get theater name
            sTheaterHTML = Common.GetSubString(sTheatherSection, "", "</td>")

            'Get the link
            sTheaterName = Common.GetSubString(sTheaterHTML, """>", "<")

            sTheaterName = Common.StripAnyHTML(sTheaterName).Trim
            If sTheaterName <> "N/A" And sTheaterName <> "" Then
                ' A cell with this text links to films at other cinemas, so it is not a theater
                ' name.
                If sTheaterName.ToString.IndexOf("film in altri cinema") >= 0 Then
                    'skip this
                Else
                    ' Each theater name is added only once, even if it is listed twice on the
                    ' page.
                    If Not asTheaterList Is Nothing Then
                        If Common.ArraySearch(asTheaterList, sTheaterName) <> -1 Then
                            GoTo ContinueLoop
                        End If
                    End If
                    ' The array starts as Nothing and grows by one slot for each new name.
                    ReDim Preserve asTheaterList(Common.UpBound(asTheaterList, 1) + 1)
                    asTheaterList(Common.UpBound(asTheaterList, 1)) = sTheaterName

                End If
            End If
ContinueLoop:
            System.Threading.Thread.Sleep(5)
            If sTheatherSection = "N/A" Then
                Exit While
            End If
        End While
    End Sub

    Public Function GetTheaterList() As String()
        Return asTheaterList
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Common.DeleteFileSpec(sTempFolderPath & "MyMoviesIT-*.tmp")
    End Sub

End Class

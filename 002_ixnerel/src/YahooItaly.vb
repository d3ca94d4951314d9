''' <summary>
''' Fills a MediaLibrary with Italian cinema showtimes and movie details. The constructor builds a
''' YahooItalyTheaterList, which downloads or reuses a per-location, per-date cache file of all
''' cinema pages and gives back the theatre names. GetMovieData then reads that same cache file,
''' handles only theatres named in the valid list, adds one location entry per movie, and for each
''' title not yet in the library downloads its movie page and hands it to GetMoreMovieData. The
''' shared sTitle field carries the current title between those two methods, so it must be set
''' before GetMoreMovieData is called.
''' </summary>
Public Class YahooItaly
    Inherits Yahoo_Italy_Common_Declarations
    Implements IDisposable

    ''' <summary>
    ''' Day/month/year with zero padding; it forms the date part of each location label and the log
    ''' text.
    ''' </summary>
    Const DATE_VIEW_FORMAT As String = "dd/MM/yyyy"
    ''' <summary>
    ''' These strings are the tag keys registered in the MediaLibrary, and values are stored under
    ''' them, so renaming one changes the stored key.
    ''' </summary>
    Const MOVIE_TIMES As String = "Times"
    Const CRITICS_GRADE As String = "CriticsGrade"
    Const RATING As String = "Rating"
    Const STARRING As String = "Actors"
    Const DIRECTOR As String = "Director"
    Const RELEASE_DATE As String = "ReleaseDate"
    Const GENRE As String = "Genre"
    Const DISTRIBUTOR As String = "Distributor"
    Const PLOT_OUTLINE As String = "PlotSummary"

    Private oTheaterList As YahooItalyTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    ''' <summary>
    ''' Only theatres whose names are found here by ArraySearch get movies added; other cinemas in
    ''' the cache are skipped.
    ''' </summary>
    Private asValidTheaters() As String
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    ''' <summary>
    ''' Decides whether GetMoreMovieData looks for a poster at all.
    ''' </summary>
    Private sDownloadPosters As Boolean
    Private asMovieList() As String
    ''' <summary>
    ''' Cleaned title of the movie being handled; GetMovieData sets it and GetMoreMovieData reads it
    ''' as the media key.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String

    ''' <summary>
    ''' Construction already does network and file work, because creating the theatre list downloads
    ''' or reuses the cache file and parses it.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal Country As String, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sCountry = Country
        ' The cleaned location is part of the cache file name, so GetMovieData must build the path
        ' from the same cleaned form.
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation)
        asValidTheaters = ValidTheaters
        dTargetDate = TargetDate
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters

        'Create Theater List
        oLogFile.AddEntry(SOURCE_LABEL & " Downloading Theater List for " & _
            Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        oTheaterList = New YahooItalyTheaterList(sCountry, sPostalOrCityLocation, _
            dTargetDate, sTempFolderPath)
        ' The inherited asTheaterList now holds the theatre names in the order their headings
        ' appear in the cache file.
        asTheaterList = oTheaterList.GetTheaterList
        oLogFile.AddEntry(SOURCE_LABEL & " Downloaded.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Reads the cache file named THEATER_TEMP_NAME plus location plus yyyyMMdd date plus
    ''' THEATER_TEMP_EXT, which is the file the theatre list wrote, then walks theatres and their
    ''' movies.
    ''' </summary>
    Public Sub GetMovieData()
        Dim sWebPage As String
        Dim sMoviePagePath As String
        Dim sMovieTheaterHtml As String
        Dim sMovieName As String
        Dim sMovieLink As String
        Dim lTheater As Integer
        Dim lMovie As Integer

        'Set-up MediaLibrary Tags
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        ' Tags are registered before any value is stored under them.
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(CRITICS_GRADE)
        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)

        'Download Web Page
        sWebPage = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & oTheaterList.sPostalOrCityLocation & _
            Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        ' Line breaks are removed so that HTML markers split across lines still match.
        sWebPage = Replace(sWebPage, vbCr, "")
        sWebPage = Replace(sWebPage, vbLf, "")

        'loop thru each theater
        For lTheater = 0 To UpBound(asTheaterList, 1)
            'add theater switch
            sTheater = asTheaterList(lTheater)
            ' A result of -1 means the name is not in the valid list.
            If ArraySearch(asValidTheaters, sTheater) > -1 Then
                'Theater=Valid
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                'Isolate Movie List
                sMovieTheaterHtml = sWebPage
                ' Keeps the text after this theatre's heading; when another heading follows, the
                ' text is cut before it, so with pages joined as A then B the section for A stops
                ' where "del cinema <strong>B" begins.
                sMovieTheaterHtml = GetSubString(sMovieTheaterHtml, _
                    "del cinema <strong>" & sTheater, "")
                If InStr(sMovieTheaterHtml, "del cinema <strong>") > 0 Then
                    sMovieTheaterHtml = GetSubString(sMovieTheaterHtml, "", _
                        "del cinema <strong>")
                Else
                    ' The last theatre has no following heading, so its section is cut at a
                    ' closing table tag instead.
                    sMovieTheaterHtml = GetSubStringFirstLast(sMovieTheaterHtml, _
                        "", "</table")
                End If

                asMovieList = GetMovieList(sMovieTheaterHtml)

                'loop thru each movie
                For lMovie = 0 To UpBound(asMovieList, 1)
                    sMovieName = asMovieList(lMovie)
                    ' The cleaned title is the media key and also names the per-movie temp file.
                    sTitle = CleanUpHtmlText(sMovieName)
                    'Add Location/Values
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, _
                        DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    ' GetMovieTimes reads from the start of the remaining section, so it gets this
                    ' movie's times only because the section is advanced past each movie's block
                    ' at the end of the loop.
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, _
                        DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), _
                        sTitle, MOVIE_TIMES, GetMovieTimes(sMovieTheaterHtml))
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    'Add Media
                    If Not oMediaLibrary.MediaExists(sTitle) Then
                        oMediaLibrary.AddMedia(sTitle)

                        'Start Adding Media Values
                        sMovieLink = GetMovieLink(sMovieName, sMovieTheaterHtml)
                        If sMovieLink <> "N/A" AndAlso sMovieLink <> "" Then
                            ' The path ends in TEMP_FILE_EXT, so Dispose's "*-yu.tmp" wildcard
                            ' removes it; an existing page is reused instead of downloaded again.
                            sMoviePagePath = sTempFolderPath & CleanUpFileName(sTitle) & _
                                TEMP_FILE_EXT
                            If Not FileExists(sMoviePagePath) Then
                                SaveWebPageToFile(sMoviePagePath, sMovieLink, True)
                            End If
                            GetMoreMovieData(sMoviePagePath)
                        End If

                    End If

                    ' Drops this movie's block so the next iteration's times come from the next
                    ' movie; this depends on GetMovieList returning movies in the same order as
                    ' their blocks.
                    sMovieTheaterHtml = GetSubString(sMovieTheaterHtml, "</tr> </table> </div>", "")
                Next
            End If
        Next

        ' Deletes every temp file starting with "YahooIT-", which includes the theatre cache; the
        ' per-movie pages stay until Dispose.
        oTheaterList.Dispose()
        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Each pass skips to the text after the next movie table marker, takes the text up to the next
    ''' "&lt;p&gt;", strips tags and trims it. The loop ends when this result is "N/A", the value
    ''' the code checks for a failed search. The list starts as Nothing, so with no marker at all
    ''' Nothing is returned.
    ''' </summary>
    Private Function GetMovieList(ByVal moviehtml As String) As String()
        Dim movielist() As String = Nothing
        Dim sTemp As Object

        'Get List
        Do
            moviehtml = GetSubString(moviehtml, "class=""cintbl"">", "")
            sTemp = moviehtml
            sTemp = GetSubString(sTemp, "", "<p>")
            sTemp = StripAnyHTML(sTemp)
            sTemp = Trim(sTemp)
            If sTemp <> "N/A" Then
                ReDim Preserve movielist(UpBound(movielist, 1) + 1)
                movielist(UpBound(movielist, 1)) = Trim(sTemp)
            End If
        Loop While sTemp <> "N/A"

        Return movielist
    End Function

    ''' <summary>
    ''' Skips two "&lt;table " openings and takes that table's contents. For example
    ''' "&lt;td&gt;20:30&lt;/td&gt;&lt;td&gt;22:40&lt;/td&gt;" becomes "&lt;td&gt;20:30,
    ''' &lt;td&gt;22:40, ", the cut before the last ", " gives "&lt;td&gt;20:30, &lt;td&gt;22:40",
    ''' and stripping tags gives "20:30, 22:40". When any step fails, "" is returned.
    ''' </summary>
    Private Function GetMovieTimes(ByVal moviehtml As String) As String
        Dim sSeparator As Object
        Dim sTimes As String

        sTimes = moviehtml
        sTimes = GetSubString(sTimes, "<table ", "")
        sTimes = GetSubString(sTimes, "<table ", "")
        sTimes = GetSubString(sTimes, ">", "</table>")
        sSeparator = ", "
        sTimes = Replace(sTimes, "</td>", sSeparator)
        sTimes = GetSubStringFirstLast(sTimes, "", sSeparator)
        sTimes = StripAnyHTML(sTimes)
        sTimes = Trim(sTimes)

        If sTimes <> "N/A" Then
            Return sTimes
        End If

        Return ""
    End Function

    ''' <summary>
    ''' For example, with the text '&lt;a href="/film/x"&gt;Titolo' the part before '"&gt;Titolo' is
    ''' '&lt;a href="/film/x', the part after its last quote is "/film/x", and the site host is put
    ''' in front of it.
    ''' </summary>
    Private Function GetMovieLink(ByVal stitle As String, ByVal moviehtml As String) _
        As String
        Dim sLink As Object

        sLink = moviehtml
        sLink = GetSubString(sLink, "", """>" & stitle)
        sLink = GetSubStringLastFirst(sLink, """", "")
        If sLink = "N/A" Then
            Return ""
        Else
            Return "http://it.movies.yahoo.com" & sLink
        End If
    End Function

    ''' <summary>
    ''' Each field is searched from the full page again, so one missing label does not affect the
    ''' others; a field whose label is not found is simply not stored.
    ''' </summary>
    Private Sub GetMoreMovieData(ByVal filepath As String)
        Dim sPage As Object
        Dim sSearchString As Object

        'setup variables
        sPage = ReadTextFile(filepath)
        sPage = Replace(sPage, vbCr, "")
        sPage = Replace(sPage, vbLf, "")

        'Get Poster
        If sDownloadPosters Then
            ' A poster already saved as jpg, then gif, is reused by path; otherwise a URL is taken
            ' from the page.
            If FileExists(sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg") Then
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & _
                    CleanUpFileName(sTitle) & ".jpg")
            ElseIf FileExists(sPosterFolderPath & CleanUpFileName(sTitle) & ".gif") Then
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & _
                    CleanUpFileName(sTitle) & ".gif")
            Else
                'Get Poster Link
                sSearchString = sPage
                sSearchString = GetSubString(sSearchString, "", ".jpg")
                If sSearchString <> "N/A" Then
                    sSearchString = sSearchString & ".jpg"
                Else
                    sSearchString = sPage
                    sSearchString = GetSubString(sSearchString, "", ".gif")
                    If sSearchString <> "N/A" Then
                        sSearchString = sSearchString & ".gif"
                    End If
                End If
                sSearchString = GetSubStringLastFirst(sSearchString, "http://", "")
                If sSearchString <> "N/A" Then
                    sSearchString = "http://" & sSearchString
                    oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sSearchString)
                End If
            End If
        End If

        'critics grade
        sSearchString = sPage
        ' Takes the text between the critics label and 'stars"', then the part after its last
        ' double quote, and stores it trimmed with "/5" added, so "3.5" becomes "3.5/5".
        sSearchString = GetSubString(sSearchString, "<em>La Critica", "stars""")
        sSearchString = GetSubStringLastFirst(sSearchString, """", "")
        If sSearchString <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, Trim(sSearchString) & "/5")
        End If


        'starring
        sSearchString = sPage
        sSearchString = GetSubString(sSearchString, ">Cast</dt>", "</dd>")
        If sSearchString <> "N/A" Then
            sSearchString = StripAnyHTML(sSearchString)
            sSearchString = CleanUpHtmlText(sSearchString)
            sSearchString = CleanUpHtmlText(sSearchString)
            oMediaLibrary.AddMediaValue(sTitle, STARRING, Trim(sSearchString))
        End If

        'director
        sSearchString = sPage
        sSearchString = GetSubString(sSearchString, ">Regia</dt>", "</dd>")
        If sSearchString <> "N/A" Then
            sSearchString = StripAnyHTML(sSearchString)
            sSearchString = CleanUpHtmlText(sSearchString)
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Trim(sSearchString))
        End If

        'release date
        sSearchString = sPage
        sSearchString = GetSubString(sSearchString, ">Data di uscita</dt>", "</dd>")
        If sSearchString <> "N/A" Then
            sSearchString = StripAnyHTML(sSearchString)
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Trim(sSearchString))
        End If

        'genres
        sSearchString = sPage
        ' The singular genre label is tried first and the plural one only when it is missing.
        sSearchString = GetSubString(sSearchString, ">Genere</dt>", "</dd>")
        If sSearchString <> "N/A" Then
            sSearchString = StripAnyHTML(sSearchString)
            sSearchString = CleanUpHtmlText(sSearchString)
            oMediaLibrary.AddMediaValue(sTitle, GENRE, Trim(sSearchString))
        Else
            'try again plural
            sSearchString = sPage
            sSearchString = GetSubString(sSearchString, ">Generi</dt>", "</dd>")
            If sSearchString <> "N/A" Then
                sSearchString = StripAnyHTML(sSearchString)
                sSearchString = CleanUpHtmlText(sSearchString)
                oMediaLibrary.AddMediaValue(sTitle, GENRE, Trim(sSearchString))
            End If
        End If


        'distributor
        sSearchString = sPage
        sSearchString = GetSubString(sSearchString, ">Distribuito da</dt>", "</dd>")
        If sSearchString <> "N/A" Then
            sSearchString = StripAnyHTML(sSearchString)
            sSearchString = CleanUpHtmlText(sSearchString)
            oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Trim(sSearchString))
        End If

        'plot
        sSearchString = sPage
        ' The plot is the text from the first "Sinossi" to the next "</p>".
        sSearchString = GetSubString(sSearchString, "Sinossi", "</p>")
        If sSearchString <> "N/A" Then
            sSearchString = StripAnyHTML(sSearchString)
            sSearchString = CleanUpHtmlText(sSearchString)
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, Trim(sSearchString))
        End If

    End Sub

    ''' <summary>
    ''' The "*-yu.tmp" wildcard also matches the theatre list's working download, whose name ends in
    ''' the same suffix.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Removes the per-movie pages, and through the theatre list's own Dispose its cache file,
        ' also when GetMovieData did not run to the end.
        DeleteFileSpec(sTempFolderPath & "*-yu.tmp")
        oTheaterList.Dispose()
    End Sub

End Class

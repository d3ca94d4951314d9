''' <summary>
''' Collects showtimes per theater and details per film for one city and date into a MediaLibrary,
''' reading each web page from a temp-folder cache file or downloading it first. The constructor
''' stores its parameters and builds a MyMoviesItalyTheaterList, which fetches the city page and
''' yields the theater names. GetMovieData must be called afterwards. It registers the tags, walks
''' the allowed theaters, finds each theater's page, and extracts titles and times from it. For
''' films not yet in the library, it reads their review page through GetMoreMovieData. sTitle is a
''' field shared by GetMovieData and GetMoreMovieData, so the latter works on whichever title the
''' loop set last.
''' </summary>
Public Class MyMoviesItaly
    Inherits MyMovies_Italy_Common_Declarations
    Implements IDisposable

    ' Date
    Private Const DATE_VIEW_FORMAT As String = "dd/MM/yyyy"

    'Theater media tags
    Private Const MOVIE_TIMES As String = "Times"
    
    'Media tags
    Private Const CRITICS_GRADE As String = "CriticsGrade"
    Private Const STARRING As String = "Actors"
    Private Const DIRECTOR As String = "Director"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const GENRE As String = "Genre"
    Private Const DISTRIBUTOR As String = "Distributor"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const DURATION As String = "Runtime"
    Private Const TRAILER_TAG As String = "location"
    Private Const TRAILER_AVAILABLE As String = "Trailer"

    ' Media Quality
    Private Const QUALITY_NONE As String = "None"
    Private Const QUALITY_LOW As String = "Low"
    Private Const QUALITY_HIGH As String = "High"

    ''' <summary>
    ''' Created in the constructor and disposed at the end of GetMovieData; its Dispose deletes temp
    ''' files matching "MyMoviesIT-*.tmp".
    ''' </summary>
    Private oTheaterList As MyMoviesItalyTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    ''' <summary>
    ''' Only theaters that Common.ArraySearch finds in this array are processed; the others in the
    ''' downloaded list are skipped.
    ''' </summary>
    Private asValidTheaters() As String

    '************ PARAMETERS PASSED IN ***************
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    Private sPosterQuality As String
    ''' <summary>
    ''' True downloads trailers into sTrailerFolderPath; False stores only the remote trailer
    ''' address.
    ''' </summary>
    Private sDownloadFile As Boolean

    ''' <summary>
    ''' An empty path turns off all trailer handling in GetMoreMovieData.
    ''' </summary>
    Private sTrailerFolderPath As String

    Private asMovieList() As String
    ''' <summary>
    ''' Title of the film being processed, set in the GetMovieData loop and read by
    ''' GetMoreMovieData.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String

    ''' <summary>
    ''' Does network and disk work straight away, because creating the theater list may download the
    ''' city page.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, _
                   ByRef newLogFile As LogFile, _
                   ByVal Country As String, _
                   ByVal PostalOrCityLocation As String, _
                   ByVal ValidTheaters() As String, _
                   ByVal TargetDate As Date, _
                   ByVal PosterImageTag As String, _
                   ByVal TempFolderPath As String, _
                   ByVal PosterFolderPath As String, _
                   ByVal PosterQuality As String, _
                   ByVal TrailerFolderPath As String, _
                   ByVal DownloadFile As Boolean)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sCountry = Country
        sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, False)
        asValidTheaters = ValidTheaters
        dTargetDate = TargetDate
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sPosterQuality = PosterQuality
        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadFile

        oLogFile.AddEntry("[MyMoviesIT] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        oTheaterList = New MyMoviesItalyTheaterList(sCountry, sPostalOrCityLocation, dTargetDate, sTempFolderPath)
        ' asTheaterList is an inherited field; GetMovieData iterates it later.
        asTheaterList = oTheaterList.GetTheaterList
        oLogFile.AddEntry("[MyMoviesIT] Downloaded.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Relies on the constructor having run, since it reads the city page file that the theater
    ''' list cached under the same folder, date and location name.
    ''' </summary>
    Public Sub GetMovieData()

        ' Add movie location tags
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)

        ' Add media tags
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(CRITICS_GRADE)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DIRECTOR)

        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(TRAILER_TAG)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)


        ' Get Master page for the seleted city from disk or the web
        Dim sTheatherSetion As String = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & Common.CleanUpFileName(sPostalOrCityLocation) & THEATER_TEMP_EXT)
        ' Line breaks are removed so that GetTheaterLink can match its marker even when the markup
        ' is split across lines.
        sTheatherSetion = Replace(sTheatherSetion, vbCr, "")
        sTheatherSetion = Replace(sTheatherSetion, vbLf, "")
        Dim i As Integer, movie As Integer, sCityHTML As String, sMovie As String, sMovieHTML As String, sMovieLink As String
        Dim sTheaterLink As String

        For i = 0 To Common.UpBound(asTheaterList, 1)

            sTheater = asTheaterList(i)

            ' Is it a valid theater?
            If Common.ArraySearch(asValidTheaters, sTheater) > -1 Then

                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                'Getting HTML
                ' Get the city link

                'http://www.mymovies.it/cinema/bologna/            
                sTheaterLink = GetTheaterLink(Common.CleanUpHTMLURL(sPostalOrCityLocation), sTheater, sTheatherSetion)
                ' Without its link the theater has no page to read.
                If sTheaterLink = "" Then Continue For

                ' Grab City page for from disk or the web
                If Not Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & sTheaterLink & TEMP_FILE_EXT) Then
                    'http://www.mymovies.it/cinema/bologna/fg/
                    Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & sTheaterLink & TEMP_FILE_EXT, "http://www.mymovies.it/cinema/" & Common.CleanUpHTMLURL(sPostalOrCityLocation).ToLower & "/" & sTheaterLink, True)
                End If

                ' The theater page is cached per date and theater link, and is downloaded only
                ' when that file is missing.
                sCityHTML = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & sTheaterLink & TEMP_FILE_EXT)

                'get list of movies
                asMovieList = GetMovieList(sCityHTML)

                ' asMovieList holds unique titles from this theater page; each title gets a
                ' location entry here.
                For movie = 0 To Common.UpBound(asMovieList, 1)
                    sMovie = asMovieList(movie)
                    ' The cleaned title is the key for the library entry, the cache file name and
                    ' the search for the title's block in sCityHTML.
                    sTitle = Common.CleanUpHtmlText(sMovie)
                    'get movie time/location html code
                    sMovieHTML = Common.GetSubString(sCityHTML, sTitle & "</a></h2></td>", "<div class=""linkgrigio"" style=""height:17px; letter-spacing:1px;")


                    ' Add location and movie value
                    oMediaLibrary.AddLocation(sTheater, _
                                     Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), _
                                     sTitle)
                    ' The date label is dd/MM/yyyy, then " - ", then DaysOfWeek indexed by
                    ' DayOfWeek (Sunday = 0). The same label is used in both calls so the value
                    ' lands on the location just added.
                    oMediaLibrary.AddLocationValue(sTheater, _
                                      Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), _
                                      sTitle, _
                                      MOVIE_TIMES, _
                                      GetMovieTimes(sMovieHTML, sTitle))

                    oLogFile.AddEntry(vbTab & """" & sTitle & """")
                    ' Details are fetched once per title; when a film shows at several theaters,
                    ' later theaters only add location and times.
                    If Not oMediaLibrary.MediaExists(sTitle) Then

                        'get movie link
                        If Not Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT) Then
                            ' This can be empty when the block has no review link; then nothing is
                            ' downloaded and no details are read.
                            sMovieLink = GetMovieLink(sTitle, sMovieHTML)
                            'http://www.mymovies.it/dizionario/recensione.asp?id=36342
                            If sMovieLink <> "" Then Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT, sMovieLink, False)
                        End If

                        ' Overwrites the showtime block, which is no longer needed, with the
                        ' review page read from cache.
                        sMovieHTML = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT)

                        ' The entry is added first, and GetMoreMovieData then attaches values to
                        ' it under sTitle.
                        oMediaLibrary.AddMedia(sTitle)

                        'getting more movie data
                        GetMoreMovieData(sMovieHTML)

                    End If

                    System.Threading.Thread.Sleep(10)
                Next

            End If
        Next

        ' Removes the theater list's temp files once every theater has been read.
        oTheaterList.Dispose()

        oLogFile.AddEntry("[MyMoviesIT] Completed.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Repeatedly cuts the page after the next "&lt;td&gt;&lt;h2&gt;" and takes the tag-stripped
    ''' text up to "&lt;/h2&gt;&lt;/td&gt;". Repeats are dropped, so headings A, B, A give {A, B}.
    ''' The loop stops once the extracted title is "N/A", which the code treats as not found. It
    ''' returns Nothing when no title was found.
    ''' </summary>
    Private Function GetMovieList(ByVal moviehtml As String) As String()
        Dim asMovieList() As String = Nothing
        Dim sMovie
        While True
            ' Advancing past each heading makes the next pass find the following one.
            moviehtml = Common.GetSubString(moviehtml, "<td><h2>", "")
            sMovie = moviehtml
            sMovie = Common.GetSubString(sMovie, "", "</h2></td>")
            sMovie = Common.StripAnyHTML(sMovie)
            sMovie = Trim(sMovie)

            If sMovie <> "N/A" Then
                If Not asMovieList Is Nothing Then
                    If Common.ArraySearch(asMovieList, sMovie) <> -1 Then
                        GoTo ContinueLoop
                    End If
                End If
                ' Add to array
                ReDim Preserve asMovieList(Common.UpBound(asMovieList, 1) + 1)
                asMovieList(Common.UpBound(asMovieList, 1)) = Trim(sMovie)
            End If
ContinueLoop:
            System.Threading.Thread.Sleep(10)
            If sMovie = "N/A" Then
                Exit While
            End If
        End While

        Return asMovieList
    End Function

    ''' <summary>
    ''' Starts after the 3px separator row. Each cell following the style marker yields its
    ''' tag-stripped text up to "&lt;/td&gt;", split on spaces. All pieces are pooled, sorted as
    ''' strings and joined with single spaces, so cells "20:30 22:30" and "18:00" give "18:00 20:30
    ''' 22:30". It returns "" when no times were found.
    ''' </summary>
    Private Function GetMovieTimes(ByVal moviehtml As String, ByVal sTitle As String) As String
        Dim asTempSplit() As String, asTempTime() As String
        GetMovieTimes = ""
        asTempTime = Nothing
        Dim after = "; text-align:left; font-size:90%;"">"

        moviehtml = Common.GetSubString(moviehtml, "<td colspan=""3""><div style=""height:3px;""></div></td>", "")

        Dim timetext As String
        ' Each pass consumes one marker, so the loop ends when none is left.
        While InStr(moviehtml, after) > 0
            moviehtml = Common.GetSubString(moviehtml, after, "")
            ' Cells that begin with a span are skipped and add no times.
            If Not moviehtml.Trim.StartsWith("<span") Then
                timetext = Common.GetSubString(moviehtml, "", "</td>")
                timetext = Common.StripAnyHTML(timetext).Replace(vbCrLf, "")
                timetext = Trim(timetext)
                If timetext <> "" Then
                    asTempSplit = timetext.Split(" "c)
                    Dim j As Integer
                    For j = 0 To asTempSplit.GetUpperBound(0)
                        ReDim Preserve asTempTime(Common.UpBound(asTempTime, 1) + 1)
                        asTempTime(Common.UpBound(asTempTime, 1)) = asTempSplit(j)
                    Next
                End If
            End If
        End While

        If Not asTempTime Is Nothing Then
            ' The sort is textual rather than by clock time, so "21:00" sorts before "9:00"
            ' because '2' comes before '9'.
            Array.Sort(asTempTime)
            Dim j As Integer
            For j = 0 To asTempTime.GetUpperBound(0)
                GetMovieTimes = GetMovieTimes & asTempTime(j) & " "
            Next
            GetMovieTimes = Trim(GetMovieTimes)
        End If

        If GetMovieTimes = "" Then
            GetMovieTimes = ""
        Else
            GetMovieTimes = GetMovieTimes
        End If
    End Function

    ''' <summary>
    ''' Takes the id that follows the review-page prefix up to the next quote in the block and
    ''' rebuilds the full address. It returns "" when the prefix is absent.
    ''' </summary>
    Private Function GetMovieLink(ByVal stitle As String, ByVal moviehtml As String) As String
        'Searches moviehtml for the link for stitle 

        GetMovieLink = moviehtml
        GetMovieLink = Common.GetSubString(GetMovieLink, "http://www.mymovies.it/dizionario/recensione.asp?id=", """")

        ' "N/A" means the prefix was not found in the block.
        If GetMovieLink = "N/A" Then Return ""

        Return "http://www.mymovies.it/dizionario/recensione.asp?id=" & GetMovieLink

    End Function

    ''' <summary>
    ''' Looks for the exact, case-sensitive text "/\"&gt;" + name + "&lt;font" in the city page. The
    ''' link is the path segment between that slash and the previous one. For
    ''' "…/x/fg/\"&gt;Name&lt;font", namepos is the slash after "fg", the previous slash plus one is
    ''' the start of "fg", and the length namepos − slashpos = 2 gives "fg".
    ''' </summary>
    Private Function GetTheaterLink(ByVal city As String, _
                                ByVal theather As String, _
                                ByVal cityhtml As String) As String

        'searches the webpage with the city in it for the url to the webpage for the theather page.
        'This has to be done due to bizarre html code.
        Dim namepos As Integer
        GetTheaterLink = ""
        Dim slashpos As Integer
        namepos = cityhtml.IndexOf("/"">" & theather & "<font")
        ' A match at position 0 is rejected along with -1, since there would be no earlier slash
        ' to find.
        If namepos > 0 Then
            slashpos = cityhtml.LastIndexOf("/", namepos - 1) + 1
            If slashpos > 0 Then
                GetTheaterLink = cityhtml.Substring(slashpos, namepos - slashpos)
            End If
        End If

        If GetTheaterLink = "" Then
            Return ""
        Else
            Return GetTheaterLink
        End If
    End Function

    ''' <summary>
    ''' Removes CRLF pairs, trims, drops one trailing period and trims again, so " 120 min. "
    ''' becomes "120 min" and "Drama.." becomes "Drama.".
    ''' </summary>
    Private Function Normalize(ByVal text As String) As String
        'Trims ends, removes trailing periods.

        'Removed linefeeds (sRating)
        Normalize = Trim(text.Replace(vbCrLf, ""))
        If Normalize.EndsWith(".") Then _
        Normalize = Normalize.Substring(0, Normalize.Length - 1)
        Normalize = Normalize.Trim

    End Function

    ''' <summary>
    ''' Parses the review page for the film named by the sTitle field. Each lookup compares against
    ''' "N/A" before storing a value, except the credits fields inside the header block.
    ''' </summary>
    Private Sub GetMoreMovieData(ByVal htmltext As String)

        Dim sValue As String
        Dim sTemp As String

        ' Add Poster
        If sPosterQuality <> QUALITY_NONE Then
            'We already have it
            If Common.FileExists(sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg") Then
                'Has not changed so don't bother downloading
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg")
            Else
                sValue = htmltext
                sValue = Common.GetSubString(sValue, "<a title=""Locandina", "</a>")
                If sValue <> "N/A" Then
                    sValue = Common.GetSubString(sValue, " src=""", """")
                    If sValue <> "N/A" Then
                        'only add if we have a value
                        If sPosterQuality = QUALITY_HIGH Then
                            'http://www.mymovies.it/mediDatabase/characters/locandine/1214.jpg ->
                            'http://www.mymovies.it/mediDatabase/characters/locandine/1214_locandina.jpg 
                            'May need to remove last 7 characters first
                            'imm.jpg -> .jpg
                            If sValue.EndsWith("imm.jpg") Then
                                'Replace end with
                                sValue = sValue.Substring(0, sValue.Length - 7) & "locandina.jpg"
                            End If

                        End If
                        oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sValue)
                    End If
                End If
            End If
        End If


        'Ratings entry (required)
        'ratings
        sValue = htmltext
        ' The text between the markers becomes the grade out of five, so "3,5 " is stored as
        ' "3,5/5".
        sValue = Common.GetSubString(sValue, "<i>mymonetro</i> ", "stelle")
        If sValue <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, Trim(sValue) & "/5")
        End If

        'original name
        sValue = htmltext  '<div style="margin:0px" class="linkblu">
        ' The header block between these two divs supplies the alias, director, cast, release
        ' date, genre, distributor and runtime; all of them are skipped when it is missing.
        sValue = Common.GetSubString(sValue, "<div style=""margin:0px"" class=""linkblu"">", "<div style=""margin:0px 3px 0px 5px; text-align:right;"">")
        If sValue <> "N/A" Then
            'original name (alias)
            sTemp = Common.GetSubString(sValue, "Titolo originale ", "</em>")
            sTemp = Common.StripAnyHTML(sTemp)
            If sTemp <> "N/A" Then
                oMediaLibrary.AddMediaAlias(sTitle, sTemp)
            End If

            'director
            sTemp = Common.GetSubString(sValue, "Un film di", "Con")
            sTemp = Common.StripAnyHTML(sTemp)
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Normalize(sTemp))

            'starring
            sTemp = Common.GetSubString(sValue, "Con ", "continua&raquo;")
            sTemp = Common.StripAnyHTML(sTemp)
            oMediaLibrary.AddMediaValue(sTitle, STARRING, Normalize(sTemp))

            'Released
            sTemp = Common.GetSubString(sValue, "data uscita", "</div")
            sTemp = Common.StripAnyHTML(sTemp)
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Normalize(sTemp))

            'genre
            sTemp = Common.GetSubString(sValue, "<br />", ",")
            ' When the original-title line comes first, it also starts after "<br />", so the
            ' genre is taken from after its closing "</em>.".
            If sTemp.trim.StartsWith("Titolo originale") Then
                'skip the title (has <br /> too)
                sTemp = Common.GetSubString(sTemp, "</em>.", "")
            End If
            sTemp = Common.StripAnyHTML(sTemp)
            oMediaLibrary.AddMediaValue(sTitle, GENRE, Normalize(sTemp))

            'distributor 
            sTemp = Common.GetSubString(sValue, "- ", "data uscita")
            sTemp = Common.GetSubString(sTemp, "- ", "")
            sTemp = Common.StripAnyHTML(sTemp)
            oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Normalize(sTemp))

            'duration
            sTemp = Common.GetSubString(sValue, "durata ", ".")
            sTemp = Common.StripAnyHTML(sTemp)
            oMediaLibrary.AddMediaValue(sTitle, DURATION, Normalize(sTemp))

        End If

        ' Add Plot Outline
        sValue = htmltext
        ' The plot is the first justified paragraph, stripped of tags and HTML entities.
        sValue = Common.GetSubString(sValue, "<p style=""text-align:justify;"">", "</p>")
        If sValue <> "N/A" Then
            sValue = Common.StripAnyHTML(sValue)
            sValue = Common.CleanUpHtmlText(sValue)
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, Trim(sValue))
        End If

        ' Add Trailer
        If sTrailerFolderPath <> "" Then
            ' Add trailer

            sValue = htmltext
            '<script type="text/javascript" src="http://www.mymovies.it/v7/ajax/videotrailer_centrale.asp?codicefilm=heartbreak-kid&amp;t=iHhfkI"></script>

            'http://trailer.mymovies.it/filmclub/139511/trailer.flv
            sValue = Common.GetSubString(sValue, "http://www.mymovies.it/v7/ajax/videotrailer_centrale.asp?codicefilm=", "&amp")
            sValue = Common.StripAnyHTML(sValue).Trim
            If sValue <> "N/A" Then
                sValue = "http://trailer.mymovies.it/filmclub/" & sValue & "/trailer.flv"

                If sDownloadFile Then

                    ' The download is skipped when the file already exists. Availability is then
                    ' decided by whether the file exists, so a failed download records "No".
                    If Not Common.FileExists(sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv") Then

                        Common.SaveWebBinaryToFile(sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv", sValue)

                    End If

                    If Common.FileExists(sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv") Then
                        oMediaLibrary.AddMediaValue(sTitle, TRAILER_TAG, sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv")
                        oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
                    Else
                        oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "No")
                    End If

                Else

                    oMediaLibrary.AddMediaValue(sTitle, TRAILER_TAG, Trim(sValue))
                    oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes temp files in the temp folder that match "*-li.tmp".
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Common.DeleteFileSpec(sTempFolderPath & "*-li.tmp")
    End Sub

End Class

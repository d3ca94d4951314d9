''' <summary>
''' Scrapes one city's theater listings, records per-day showtimes as locations, and stores film
''' details as media values.
''' </summary>
Public Class MSNFR : Inherits MSN_FR_Common_Declarations : Implements IDisposable

    'Provides page scraping for MSN's French city-based movie listings

    '** MOVIETIMES.COM TAGS ***
    Private Const DATE_VIEW_FORMAT As String = "MM/dd/yyyy"
    ''' <summary>
    ''' These strings are the tag names registered in the media library, and they must stay the same
    ''' between runs to match stored values.
    ''' </summary>
    Private Const MOVIE_TIMES As String = "Times"
    Private Const MOVIE_INFO As String = "Info"
    Private Const STARRING As String = "Actors"
    Private Const RATING As String = "Rating"
    Private Const DIRECTOR As String = "Director"
    Private Const DISTRIBUTOR As String = "Distributor"
    Private Const DURATION As String = "Runtime"
    Private Const GENRE As String = "Genre"
    Private Const MOVIEALIAS As String = "alias"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const LOWRES_IMAGE As String = "LowResImage"
    'This is a media tag that we're master of; AIMovieMeta will create a high-res version and update this tag
    Private Const POSTER_IMAGE_TAG As String = "image"

    '*************************************************
    ' * * * * * * * * * * * * * * * * * * * * * * * * 
    ' *              PRIVATE DECLARATIONS
    ' * * * * * * * * * * * * * * * * * * * * * * * * 


    'A pointer to the the medialibrary
    Private oMediaLibrary As MediaLibrary

    'A pointer to the LogFile
    Private oLogFile As LogFile

    'A list of valid theaters
    Private asValidTheaters() As String

    'The master movielist
    Private asMovieList() As String

    'Temp variables for passing between functions
    Private sTitle As String
    Private sTheater As String


    '*************************************************
    ' * * * * * * * * * * * * * * * * * * * * * * * * 
    ' *              PUBLIC DECLARATIONS
    ' * * * * * * * * * * * * * * * * * * * * * * * * 

    'The constructor
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, _
                   ByRef newLogFile As LogFile, _
                   ByVal PostalOrCityLocation As String, _
                   ByVal ValidTheaters() As String, _
                   ByVal TempFolderPath As String, _
                   ByVal NumDays As String)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation)
        sNumDays = NumDays
        asValidTheaters = ValidTheaters
        sTempFolderPath = TempFolderPath
    End Sub

    'GetMovieData - Global function that gets the theater list, then calls
    'the function to get the movie times for all the movies in the screens
    Public Sub GetMovieData()
        Dim dCutoffDate As Date
        Dim sTempFile As String
        Dim sTheaterHtmlContent As String
        Dim iScreenCount As Long
        Dim iScreenNumber As Long
        Dim vPercentComplete As Object
        Dim sCurrentTheaterName As String
        Dim theaterlink As String

        'First, add the tags for the locations AND the movies
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddLocationTag(MOVIE_INFO)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
        oMediaLibrary.AddMediaTag(MOVIEALIAS)
        oMediaLibrary.AddMediaTag(POSTER_IMAGE_TAG)
        oMediaLibrary.AddMediaTag(LOWRES_IMAGE)

        'get the list of theaters for this query
        oLogFile.AddEntry("[MsnFR] Creating theater list for """ & sPostalOrCityLocation & """ (" & sNumDays & " days)...")
        ' This is the last day of the requested window. Example: NumDays "3" gives two days from
        ' now.
        dCutoffDate = DateAdd(DateInterval.Day, Val(sNumDays) - 1, Now)

        'This is a lot of data, keep this in a file
        sTempFile = sTempFolderPath & CleanUpFileName(sPostalOrCityLocation) & TEMP_FILE_EXT

        ' Only the first page of search results is requested, so theaters listed beyond it are
        ' never seen.
        theaterlink = "http://allocine.msn.fr/recherche/default.html?motcle=" & sPostalOrCityLocation & "&rub=3&page=1"

        ' The theater list is downloaded only if no cached copy exists. Otherwise the file on disk
        ' is used as is.
        If Not FileExists(sTempFile) Then
            Call SaveWebPageToFile(sTempFile, theaterlink, True)
        End If

        'Load that into a the page variable
        sTheaterHtmlContent = ReadTextFile(sTempFile)
        ' An empty page ends the run without the completion log entries.
        If sTheaterHtmlContent = "" Then Exit Sub

        'Count how many theaters we have - So we can show a percentage of progress
        Dim sTheaterLinkToken As String
        sTheaterLinkToken = "seance/salle_gen_csalle="
        iScreenCount = CountStrings(sTheaterHtmlContent, sTheaterLinkToken)
        oLogFile.AddEntry("[MsnFR] # theaters = " & iScreenCount)

        'Now, GetSubString out the data we need for the list of movies
        iScreenNumber = 0
        ' The check here and the check before advancing ensure the token is present on every pass,
        ' so each pass finds a theater link.
        If InStr(sTheaterHtmlContent, sTheaterLinkToken) > 0 Then
            Do
                sTheaterHtmlContent = GetSubString(sTheaterHtmlContent, sTheaterLinkToken, "")
                If sTheaterHtmlContent <> "N/A" Then
                    theaterlink = sTheaterLinkToken & GetSubString(sTheaterHtmlContent, "", """")
                    theaterlink = "http://allocine.msn.fr/" & theaterlink
                End If
                sCurrentTheaterName = GetSubString(sTheaterHtmlContent, ">", "</a")

                sCurrentTheaterName = StripAnyHTML(sCurrentTheaterName)

                'verify if it is a valid theater - if it is, call GetMovieTimes
                If ArraySearch(asValidTheaters, sCurrentTheaterName) > -1 Then
                    ' iScreenNumber counts from zero, hence the count minus one as the upper
                    ' bound.
                    vPercentComplete = PercentComplete(iScreenNumber, iScreenCount - 1, 0, 0)
                    oLogFile.AddEntry("[MsnFR] Downloading movie list for """ & sCurrentTheaterName & """...")
                    GetMovieTimes(sCurrentTheaterName, theaterlink, dCutoffDate, vPercentComplete)
                Else
                    oLogFile.AddEntry("[MsnFR] Skipping """ & sCurrentTheaterName & """...")
                End If

                ' Move past this anchor so the next pass finds the next theater.
                sTheaterHtmlContent = GetSubString(sTheaterHtmlContent, "</a", "")
                If InStr(sTheaterHtmlContent, sTheaterLinkToken) = 0 Then Exit Do
                iScreenNumber = iScreenNumber + 1
            Loop
        End If

        oLogFile.AddEntry("[MsnFR] Completed.")
        oLogFile.AddEntry("")
    End Sub

    'GetMovieTimes - Gets the movie times for the passed theater
    Public Sub GetMovieTimes(ByVal theater As String, ByVal url As String, ByVal cutoff As Date, ByVal perccomp As Long)
        Dim asTimes() As String
        Dim Infos() As String
        Dim sTempFile As String
        Dim dShowDate As Date
        Dim lTextPos As Long
        Dim sTheaterContent As String
        Dim MovieLink As String
        Dim MovieLinkToken As String
        Dim Poster As String
        Dim Synopsis As String
        Dim MovieTitle As String
        Dim timesBlock As String
        Dim movieTimesBlockBegin As String
        Dim informationBlock As String
        Dim sMovieAlias As String
        Dim sDirector As String
        Dim sActors As String
        Dim sGenre As String
        Dim sLength As String
        Dim sRating As String

        ' The file name combines city and theater, so theater pages neither overwrite each other
        ' nor the city list.
        sTempFile = sTempFolderPath & CleanUpFileName(sPostalOrCityLocation) & "-" & CleanUpFileName(theater) & TEMP_FILE_EXT
        'Grab the content for the theater
        If Not FileExists(sTempFile) Then
            Call SaveWebPageToFile(sTempFile, url, False)
        End If
        sTheaterContent = ReadTextFile(sTempFile)
        If sTheaterContent = "" Then Exit Sub

        'Now we have the theater content, analyse it
        MovieLinkToken = "href=""/film/fichefilm_gen_cfilm="
        movieTimesBlockBegin = "<a name="

        Do
            'loop through each movie block
            lTextPos = InStr(sTheaterContent, MovieLinkToken)
            If lTextPos = 0 Then Exit Do
            ' The block now starts at this film's link, so later searches cannot match an earlier
            ' film.
            sTheaterContent = Mid(sTheaterContent, lTextPos)

            'get the movie times Block
            informationBlock = GetSubString(sTheaterContent, "", movieTimesBlockBegin)
            ' The last film has no following anchor, so it takes the rest of the page.
            If informationBlock = "N/A" Then informationBlock = sTheaterContent
            ' Once no later anchor exists, the remaining text no longer holds a film link, and the
            ' loop ends at the check above.
            sTheaterContent = GetSubString(sTheaterContent, movieTimesBlockBegin, "")

            'find the movie name
            MovieTitle = StripAnyHTML(GetSubString(informationBlock, ">", "</a"))
            oLogFile.AddEntry("" & vbTab & """" & MovieTitle & """" & "...")

            'get the link
            MovieLink = GetSubString(informationBlock, "href=""", """ ")
            ' The times markup lies between the first two "<div"s. The "<" is restored so the
            ' fragment begins with a tag again.
            timesBlock = "<" & Trim(GetSubString(informationBlock, "<div", "<div"))
            GetTimes(timesBlock, asTimes, Infos)

            'get the URL of the poster
            Poster = GetSubString(informationBlock, MovieLink, "")
            Poster = GetSubString(Poster, MovieLink, "")
            Poster = GetSubString(Poster, "src=""", """")

            'add the movie times to the medialibrary
            For lTextPos = 0 To UpBound(asTimes, 1)
                If asTimes(lTextPos) <> "" Then
                    dShowDate = DateAdd(DateInterval.Day, lTextPos, Now)
                    oMediaLibrary.AddLocation(theater, Format(dShowDate, DATE_VIEW_FORMAT), MovieTitle)
                    oMediaLibrary.AddLocationValue(theater, Format(dShowDate, DATE_VIEW_FORMAT), MovieTitle, MOVIE_TIMES, asTimes(lTextPos))
                    oMediaLibrary.AddLocationValue(theater, Format(dShowDate, DATE_VIEW_FORMAT), MovieTitle, MOVIE_INFO, Infos(lTextPos))
                End If
            Next lTextPos

            'Add the movie to the library
            If Not oMediaLibrary.MediaExists(MovieTitle) Then
                oMediaLibrary.AddMedia(MovieTitle)

                'Get and save the other information for this movie
                Call GetMovieInfo(MovieTitle, MovieLink, sMovieAlias, sDirector, sActors, sGenre, sLength, sRating, Synopsis)

                'Save the metadata to the library
                oMediaLibrary.AddMediaValue(MovieTitle, PLOT_OUTLINE, Synopsis)
                ' "N/A" means no poster src was found in the block.
                If Poster <> "N/A" Then
                    oMediaLibrary.AddMediaValue(MovieTitle, LOWRES_IMAGE, Poster)
                End If
                If sMovieAlias <> "" Then
                    oMediaLibrary.AddMediaValue(MovieTitle, MOVIEALIAS, sMovieAlias)
                End If
                If sGenre <> "" Then
                    oMediaLibrary.AddMediaValue(MovieTitle, GENRE, sGenre)
                End If
                If sDirector <> "" Then
                    oMediaLibrary.AddMediaValue(MovieTitle, DIRECTOR, sDirector)
                End If
                If sActors <> "" Then
                    oMediaLibrary.AddMediaValue(MovieTitle, STARRING, sActors)
                End If
                If sLength <> "" Then
                    oMediaLibrary.AddMediaValue(MovieTitle, DURATION, sLength)
                End If
                If sRating <> "" Then
                    oMediaLibrary.AddMediaValue(MovieTitle, RATING, sRating)
                End If
            End If
        Loop
    End Sub

    'GetMissingPosters - Called after the movie meta is so all movies will have the
    '    lowres image in our posterimage tag, or it will have been deleted. This
    '    function goes through the AIMOVIEMETA from, finds the lowres images, and
    '    if they don"t have posters, it adds them.
    Public Sub GetMissingPosters()
        Dim i As Object, asMovies As Object

        oLogFile.AddEntry("[MsnFR] Getting missing posters ...")

        'Go through every movie in the medialibrary, and if we don"t have a poster for it yet,
        'get the lorrespond poster. Skip the movies that are missing posters, but actions.com
        'probably doesnt have posters for, like TV shows, etc.
        asMovies = oMediaLibrary.GetMediaNames
        For i = 0 To UpBound(asMovies, 1)
            ' The low-res image is copied only where no poster is set, so existing posters are
            ' never replaced.
            If oMediaLibrary.GetMediaValue(asMovies(i), POSTER_IMAGE_TAG) = "" Then
                If oMediaLibrary.GetMediaValue(asMovies(i), LOWRES_IMAGE) <> "" Then
                    oLogFile.AddEntry("" & vbTab & """" & asMovies(i) & """")
                    oMediaLibrary.AddMediaValue(asMovies(i), POSTER_IMAGE_TAG, oMediaLibrary.GetMediaValue(asMovies(i), LOWRES_IMAGE))
                End If '... If oMediaLibrary.GetMediaValue(asMovies(I), LOWRES_IMAGE) <> "" Then
            End If 'If oMediaLibrary.GetMediaValue(asMovies(I), POSTER_IMAGE_TAG) = "" Then
        Next i

        oLogFile.AddEntry("")
    End Sub

    'GetMovieInfo - This function gets the info for the movie given. 
    Public Sub GetMovieInfo(ByVal title As String, ByVal movieurl As String, ByRef moviealias As String, ByRef director As String, ByRef actors As String, ByRef genre As String, ByRef length As String, ByRef rating As String, ByRef desc As String)
        Dim movieurl_temp As Object
        moviealias = ""
        genre = ""
        length = ""
        actors = ""
        director = ""
        desc = ""

        Dim moviepagetext As Object

        movieurl_temp = "http://allocine.msn.fr" & movieurl

        Dim sTempMovieFile As Object

        ' The cache file is keyed by title only, so every theater showing the film shares one
        ' download.
        sTempMovieFile = sTempFolderPath & CleanUpFileName(title) & TEMP_FILE_EXT
        ' A cached page from an earlier pass is reused rather than fetched again.
        If Not FileExists(sTempMovieFile) Then
            Call SaveWebPageToFile(sTempMovieFile, movieurl_temp, False)
        End If
        moviepagetext = ReadTextFile(sTempMovieFile)

        genre = GetSubString(moviepagetext, "<td valign=""top""><img", "<div style")
        ' Genre is the last h4 inside the header block.
        genre = GetSubStringLastLast(genre, "<h4>", "</h4>")
        genre = Trim(genre)
        If genre = "N/A" Then genre = ""

        length = GetSubString(moviepagetext, "<b>Durée :</b>", "</h4>")
        length = StripAnyHTML(length)
        length = Trim(length)
        If length = "N/A" Then length = ""

        actors = GetSubString(moviepagetext, "<b>Avec </b>", "</h4>")
        actors = StripAnyHTML(actors)
        actors = Replace(actors, "...", "")
        actors = Trim(actors)
        If actors = "N/A" Then actors = ""

        director = GetSubString(moviepagetext, "<b>Réalisé par </b>", "</h4>")
        director = StripAnyHTML(director)
        director = Replace(director, "&nbsp;", " ")
        director = Trim(director)
        If director = "N/A" Then director = ""


        rating = GetSubString(moviepagetext, "<b>Avis de la presse</b>", "</table>")
        ' The press rating is taken from an image name. Example: "etoile_3_" gives "3 etoile". If
        ' no image is found, rating is empty.
        rating = GetSubString(rating, "etoile_", "_")
        If rating <> "N/A" Then
            rating = rating & " etoile"
        Else
            rating = ""
        End If

        desc = GetSubString(moviepagetext, "<b>Synopsis</b>", "</h4>")
        desc = StripAnyHTML(desc)
        desc = Replace(desc, "&nbsp;", " ")
        desc = Replace(desc, vbCrLf, "")
        desc = Trim(desc)

    End Sub

    'GetTimes - Gets a list of times. examples:
    '    * 14:30 17:45 20:45
    '    Gets the random junk around movie times and leaves only the movie times space-seperated
    Public Sub GetTimes(ByVal times As String, ByRef timesOK() As String, ByRef infos() As String)
        ' One slot per requested day, where slot i is today plus i days. Example: sNumDays "3"
        ' gives slots 0..2. The String is converted implicitly, so a non-numeric value fails here.
        ReDim timesOK(sNumDays - 1)
        ReDim infos(sNumDays - 1)
        Dim days As Object
        Dim CurrentDay As Object
        Dim thisdaytimes As Object
        Dim Info As Object
        Dim CutoffOfWeek As Object
        Dim CutoffDayIndex As Object
        Dim i As Object
        Dim temp2 As Object
        Dim timesarray As Object
        Dim SearchDayIndex As Object
        Dim TempCurrentDay As Object
        Dim tempindex As Object
        Dim src As Object
        src = times

        'format for next part ..
        src = Replace(src, "<br />", "*")
        src = StripAnyHTML(src)
        src = Replace(src, "&nbsp;", "") 'handle trailing space for first item
        ' Dropping a leading separator keeps the first segment from being empty.
        If Left(src, 1) = "*" Then
            src = Mid(src, 2)
        End If
        src = Trim(Replace(src, vbCrLf, ""))
        src = Replace(src, vbTab, "")
        ' A leading version line (text between "en" and ":") sets Info for all days. That first
        ' segment is then dropped.
        If Left(src, 2) = "en" Then
            Info = GetSubString(src, "en", ":")
            If Info = "N/A" Then
                Info = ""
            Else
                src = Trim(GetSubString(src, "*", ""))
            End If
        End If

        'loop through and extract, remove token, and parse out sessions and times
        'Day
        'comma for multiples
        'for "sauf" field:
        '    remove sauf from list
        '    find out which number it is
        '    go throuhg each day in the series, and if it is not that day of the week,
        '        add it to the movies shown that day
        Do
            ' Take one "*" segment at a time. The last segment empties src, which ends the loop.
            tempindex = InStr(src, "*")
            If tempindex = 0 Then
                temp2 = src
                src = ""
            Else
                temp2 = Left(src, tempindex - 1)
                src = Mid(src, tempindex + 1)
            End If

            ' Each segment is "days : times". Example: "Mer, Jeu : 14:30 | 20:45" gives days "Mer,
            ' Jeu" and times "14:30  20:45".
            CurrentDay = Trim(GetSubString(temp2, "", ":"))
            thisdaytimes = Trim(Replace(GetSubString(temp2, ":", ""), "|", ""))
            days = Split(CurrentDay, ",")

            For Each TempCurrentDay In days
                SearchDayIndex = -1
                Select Case Trim(LCase(TempCurrentDay))
                    Case "dim"
                        SearchDayIndex = 1
                    Case "lun"
                        SearchDayIndex = 2
                    Case "mar"
                        SearchDayIndex = 3
                    Case "mer"
                        SearchDayIndex = 4
                    Case "jeu"
                        SearchDayIndex = 5
                    Case "ven"
                        SearchDayIndex = 6
                    Case "sam"
                        SearchDayIndex = 7
                    Case "tous les jours"
                        SearchDayIndex = 99
                    Case "en vo"
                        SearchDayIndex = -1
                        Info = "VO"
                    Case "en vf"
                        SearchDayIndex = -1
                        Info = "VF"
                    ' A segment with no ":" yields "N/A" as its day text, and that segment is
                    ' ignored.
                    Case LCase("N/A")
                        SearchDayIndex = -1
                    Case Else
                        If InStr(TempCurrentDay, "sauf") > 0 Then
                            SearchDayIndex = 999
                            CutoffOfWeek = Trim(LCase(GetSubString(TempCurrentDay, "sauf", "")))
                            CutoffDayIndex = -1
                            Select Case CutoffOfWeek
                                Case "dim"
                                    CutoffDayIndex = 1
                                Case "lun"
                                    CutoffDayIndex = 2
                                Case "mar"
                                    CutoffDayIndex = 3
                                Case "mer"
                                    CutoffDayIndex = 4
                                Case "jeu"
                                    CutoffDayIndex = 5
                                Case "ven"
                                    CutoffDayIndex = 6
                                Case "sam"
                                    CutoffDayIndex = 7
                            End Select

                        Else
                            oLogFile.AddEntry("WARNING: unrecognized time string: " & TempCurrentDay & " $ " & thisdaytimes)
                        End If
                End Select

                If SearchDayIndex >= 0 Then
                    For i = 0 To UpBound(timesOK, 1)
                        ' Weekday with FirstDayOfWeek.Sunday gives 1 for Sunday through 7 for
                        ' Saturday, matching the dim..sam codes above. 99 adds the times to every
                        ' slot. 999 adds them to every slot except the excluded weekday. If the
                        ' "sauf" day is unrecognised, CutoffDayIndex stays -1, so no slot is
                        ' excluded.
                        If ((SearchDayIndex = 99) Or (Weekday(DateAdd(DateInterval.Day, i, Now), FirstDayOfWeek.Sunday) = SearchDayIndex)) Or ((SearchDayIndex = 999) And (Weekday(DateAdd(DateInterval.Day, i, Now), FirstDayOfWeek.Sunday) <> CutoffDayIndex)) Then
                            timesOK(i) = timesOK(i) & thisdaytimes & " "
                            ' Each matching entry overwrites the version label for that slot, so
                            ' the last matching segment's Info wins.
                            infos(i) = Info
                        End If
                    Next i
                End If
            Next TempCurrentDay
            If src = "" Then Exit Do
        Loop

        For i = 0 To UpBound(timesOK, 1)
            temp2 = timesOK(i)
            'Midnight is listed as 00:00. change it to 24:00 so it sorts correctly
            temp2 = Replace(temp2, ",", " ")
            temp2 = Replace(temp2, "00:00", "24:00")
            ' The string always ends in a space, so Split yields empty entries. These sort to the
            ' front and the Trim below removes them. Example: "14:30,00:00 " becomes "14:30 24:00
            ' ", then ["","14:30","24:00"], then "14:30 24:00".
            timesarray = Split(temp2, " ")
            Array.Sort(timesarray)
            timesOK(i) = ""
            For tempindex = 0 To UpBound(timesarray, 1)
                timesOK(i) = timesOK(i) & timesarray(tempindex) & " "
            Next tempindex
            timesOK(i) = Trim(timesOK(i))
        Next i
    End Sub


    'CountStrings - Returns the number of occurances of the substring in bigstring 
    Public Function CountStrings(ByVal bigstring As String, ByVal substring As String) As Long
        Dim temp As Integer
        temp = 1
        Do
            ' Matches do not overlap, because the search resumes after each match. Example: "aaaa"
            ' with "aa" counts 2.
            temp = InStr(temp, bigstring, substring, CompareMethod.Binary)
            If temp = 0 Then
                Exit Do
            End If
            temp = temp + Len(substring)
            CountStrings = CountStrings + 1
        Loop
    End Function

    'Deletes all the textfiles created
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only files matching this pattern in the temp folder are deleted.
        DeleteFileSpec(sTempFolderPath & "*-msnfr.tmp")
    End Sub

End Class
